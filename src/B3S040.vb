' Adds a branch selector to document forms whose main table has a U_BPLId field and whose layout
' has the LBPLId and BPLId items. When the form is created, it checks whether the company uses
' multiple branches. If it does not, it hides the label and the combo. If it does, it fills the
' combo with enabled branches, lets the user edit it only in Add and Find mode, and in Add mode
' writes the current branch into the header and calls B3_OnBranchChanged on the form. The
' mode-change handler repeats that default step each time the form enters Add mode. GetBPLId
' supplies the branch by reading a title value from form "169" and looking the name up in OBPL.
Imports boUIExt
Imports boUIExt.Extensions
Imports Ti.Utils

Public Class B3S040
	Inherits FormExt


#Region "事件"


	Private Sub B3S040_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
		If BeforeAction = False Then
			If Not MyForm.BusinessObject Is Nothing AndAlso MyForm.BusinessObject.ObjectType <> BoObjectType.NONE Then
				'单据主表为分支表
				If GetDBDataSource(MyForm.BusinessObject.MainTable).Fields.Exists("U_BPLId") Then
					If MyForm.Items.Exists("LBPLId") AndAlso MyForm.Items.Exists("BPLId") Then

						'(Sql) 查询多分支
						Dim loDt As DataTable = GetDataTable("B3_SqlS040")
						Dim loCbx As ComboBox = GetItemSpecific("BPLId")
						Dim loDbds As DBDataSource = GetDBDataSource(MyForm.BusinessObject.MainTable)

						Dim lsSql As String

						' The query returns a row only when the company flag MltpBrnchs is 'Y', so
						' an empty result means a single-branch company and both controls are
						' hidden.
						lsSql = "select 'A' from OADM t10 where t10.MltpBrnchs = 'Y'"
						loDt.ExecuteQuery(lsSql)
						If loDt.IsEmpty Then
							If MyForm.Items.Exists("LBPLId") AndAlso MyForm.Items.Exists("BPLId") Then
								GetItem("LBPLId").Visible = False
								loCbx.Item.Visible = False
							End If
						Else
							If MyForm.Items.Exists("LBPLId") = False OrElse MyForm.Items.Exists("BPLId") = False Then
								SetError("B30001", "分支Item: LBPLId和BPLId 不存在，请先添加！", Nothing)
							End If

							'获取选定分支
							Dim BPLId As Integer
							BPLId = GetBPLId()

							' GetBPLId yields 0 when no enabled branch matches the name taken from
							' the title.
							If BPLId = 0 Then
								SetError("B30001", "未选择默认分支！", Nothing)
							End If
							GetItem("LBPLId").Visible = True
							loCbx.Item.Visible = True
							' The mode values are flags combined by addition, so the combo is
							' editable in Add and Find and read-only in OK and View.
							loCbx.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
							loCbx.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_View, BoModeVisualBehavior.mvb_False)


							'加载多分支
							loCbx.ValidValues.Clear(False)
							' Only branches with Disabled = 'N' are offered, with BPLId as the
							' value and BPLName as the description.
							lsSql = "select t10.BPLId, t10.BPLName from OBPL t10 where t10.Disabled = 'N'"
							loDt.ExecuteQuery(lsSql)
							If Not loDt.IsEmpty Then
								For i As Integer = 0 To loDt.Rows.Count - 1
									loCbx.ValidValues.Add(loDt.GetValue("BPLId", i), loDt.GetValue("BPLName", i))
								Next
							End If

							' The default is written to header row 0 only in Add mode, so an
							' opened document keeps its stored branch.
							If MyForm.Mode = BoFormMode.fm_ADD_MODE Then
								loDbds.SetValue("U_BPLId", 0, BPLId.ToString)
								MyForm.InvokeMethod("B3_OnBranchChanged", BPLId)
							End If
						End If


					End If
				End If
			End If
		End If
	End Sub

	Private Sub B3S040_On_Form_ModeChange(BeforeAction As Boolean, Mode As BoFormMode, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_ModeChange
		If BeforeAction = False Then
			If Mode = BoFormMode.fm_ADD_MODE Then
				If Not MyForm.BusinessObject.ObjectType = BoObjectType.NONE Then
					'单据主表为分支表
					If GetDBDataSource(MyForm.BusinessObject.MainTable).Fields.Exists("U_BPLId") Then
						If MyForm.Items.Exists("LBPLId") AndAlso MyForm.Items.Exists("BPLId") Then
							' The combo is visible only if the create handler found a multi-branch
							' company, so single-branch companies skip this step.
							If GetItem("BPLId").Visible = True Then
								Dim loDbds As DBDataSource = GetDBDataSource(MyForm.BusinessObject.MainTable)
								Dim BPLId As Integer

								''获取当前分支
								BPLId = GetBPLId()

								' Unlike the create handler, a zero branch here is skipped
								' silently instead of reported.
								If BPLId > 0 Then
									loDbds.SetValue("U_BPLId", 0, BPLId.ToString)
									MyForm.InvokeMethod("B3_OnBranchChanged", BPLId)
								End If
							End If
						End If
					End If
				End If
			End If
		End If
	End Sub
#End Region  '事件结束


#Region "函数"

	Private Function GetBPLId() As Integer
		Dim loDt As DataTable = GetDataTable("B3_SqlS040")
		'获取选中分支'例：需求制单 - [分支 新加坡分公司] 角色对象组 创建角色
		Dim lsTitle As String = boUIExt.Application.Current.Forms.GetForm("169", 1).DataSources.UserDataSources.Item("SYS_91").ValueEx
		Dim lsBPLName As String
		If lsTitle.Contains("分支") Then
			' The name is everything after the keyword, minus one more character; for "X 分支 ABC",
			' Len 8 and InStr 3 give 8-3-2=3, so "ABC". If neither keyword occurs, InStr is 0 and
			' only the first six characters are dropped. Math.Max stops a negative length on short
			' titles.
			lsBPLName = Strings.Right(lsTitle, Math.Max(0, Len(lsTitle) - InStr(lsTitle, "分支") - 2))
		Else
			lsBPLName = Strings.Right(lsTitle, Math.Max(0, Len(lsTitle) - InStr(lsTitle, "Branch") - 6))
		End If
		If Not String.IsNullOrEmpty(lsBPLName) Then
			lsBPLName = lsBPLName.Trim()
		End If

		Dim lsSql As String
		' Single quotes are doubled so the name can sit inside the SQL literal, and only enabled
		' branches match.
		lsSql = "select t10.BPLId, t10.BPLName from OBPL t10 where t10.BPLName='" & Replace(lsBPLName, "'", "''") & "' and t10.Disabled = 'N'"
		loDt.ExecuteQuery(lsSql)
		Dim BPLId As Integer
		If Not loDt.IsEmpty Then
			' If several branches share the name, the first row wins, and a value that does not
			' parse leaves 0.
			Integer.TryParse(loDt.GetValue("BPLId", 0), BPLId)
		Else
			BPLId = 0
		End If
		Return BPLId
	End Function

#End Region  '函数结束


End Class
