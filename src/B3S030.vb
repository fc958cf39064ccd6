' Keeps a per-form registry of B3070.ItemLocation descriptors and uses it to check, open selection
' windows for, and auto-fill batch and bin rows that belong to a document matrix. Registrations
' arrive through InvokeMethod. Each descriptor is stored by RegKey, and its key is indexed under
' the father form's UID. Item events, the quantity check, refresh and auto allocation then look up
' MyForm.UniqueID in that index to find the descriptors that apply, so a form must be registered
' before any of them does anything. CheckBatchAndBinQty removes stale batch and bin rows and sends
' XML to a stored procedure, while AutoAllocBatch and AutoAllocBin fill the stores greedily from
' queried stock.
Imports A0010
Imports Ti.Utils

Partial Public Class B3S030
	Inherits boUIExt.FormExt
	''' <summary>
	''' Registered descriptors keyed by RegKey. Re-registering a key replaces the stored object, so
	''' each key maps to exactly one ItemLocation.
	''' </summary>
	Private ioListRegedItemLocation As SortedList(Of String, B3070.ItemLocation)
	''' <summary>
	''' Maps a father form UID to its RegKeys in registration order, without duplicates. Every
	''' lookup through this map indexes ioListRegedItemLocation directly, so each listed key has to
	''' be present there.
	''' </summary>
	Private ioListFormRegedKeyMapping As SortedList(Of String, List(Of String))
	Public Sub New()
		' Both lists start empty rather than Nothing, so ContainsKey lookups made before any
		' registration simply find nothing.
		ioListRegedItemLocation = New SortedList(Of String, B3070.ItemLocation)
		ioListFormRegedKeyMapping = New SortedList(Of String, List(Of String))
	End Sub

	''' <summary>
	''' Dispatches named calls made on this form. No branch assigns Result, and an unknown
	''' MethodName falls through without error.
	''' </summary>
	Private Sub B3S030_On_InvokeMethod(ByVal MethodName As String, ByVal Params() As Object, ByRef Result As Object) Handles Me.On_InvokeMethod
		Select Case MethodName
			Case "B3_RegForBatchOrBin"					'注册考虑到批次/库位的凭证
				' Exactly one parameter is accepted, and it must be either an ItemLocation object
				' or its XML string form. A null Params, a wrong count or any other type throws.
				If Params Is Nothing OrElse Params.Count <> 1 OrElse ((Not TypeOf (Params(0)) Is B3070.ItemLocation) AndAlso (Not TypeOf (Params(0)) Is String)) Then
					Throw New Exception("Invoke Method：RegForBatchOrBin, 参数错误!")
				Else
					Dim loItemLocation As B3070.ItemLocation
					If TypeOf (Params(0)) Is String Then
						' The string form is deserialised with XmlUtils; a Nothing result is
						' reported with the same parameter error.
						loItemLocation = XmlUtils.Deserialize(Of B3070.ItemLocation)(Params(0))
						If loItemLocation Is Nothing Then
							Throw New Exception("Invoke Method：RegForBatchOrBin, 参数错误!")
						End If
					Else
						loItemLocation = Params(0)
					End If
					' Runs before either list is touched, so an exception raised here leaves the
					' registry unchanged.
					CheckRegInfo(loItemLocation)							'检查注册的信息
					' Removing and then adding replaces an existing entry, because SortedList.Add
					' throws on a key that is already present.
					If ioListRegedItemLocation.ContainsKey(loItemLocation.RegKey) Then
						ioListRegedItemLocation.Remove(loItemLocation.RegKey)
					End If
					ioListRegedItemLocation.Add(loItemLocation.RegKey, loItemLocation)
					' The key is appended to the father form's list only once, so registering the
					' same RegKey twice for one form does not make the later loops visit it twice.
					If ioListFormRegedKeyMapping.ContainsKey(loItemLocation.FatherFormUid) Then
						If Not ioListFormRegedKeyMapping(loItemLocation.FatherFormUid).Contains(loItemLocation.RegKey) Then
							ioListFormRegedKeyMapping(loItemLocation.FatherFormUid).Add(loItemLocation.RegKey)
						End If
					Else
						ioListFormRegedKeyMapping.Add(loItemLocation.FatherFormUid, New List(Of String) From {loItemLocation.RegKey})
					End If
				End If
			Case "B3_ModifyCheckButtonUid"				'修改检查按钮uid,因为modal等于false的窗口没有cancel按钮，
				Dim lsRegKey As String
				Dim lsCheckButtonUid As String
				' Both parameters are required; they are converted to String by implicit
				' conversion.
				If Params IsNot Nothing AndAlso Params.Count = 2 Then
					lsRegKey = Params(0)
					lsCheckButtonUid = Params(1)
				Else
					Throw New Exception("Invoke Method：B3_ModifyCheckButtonUid, 参数错误!")
				End If
				' Only an already-registered RegKey can be redirected, and the new button item has
				' to exist on this form.
				If String.IsNullOrEmpty(lsRegKey) OrElse (Not ioListRegedItemLocation.ContainsKey(lsRegKey)) Then
					Throw New Exception("Invoke Method：B3_ModifyCheckButtonUid, RegKey未注册!")
				End If
				If String.IsNullOrEmpty(lsCheckButtonUid) OrElse (Not MyForm.Items.Exists(lsCheckButtonUid)) Then
					Throw New Exception("Invoke Method：B3_ModifyCheckButtonUid, CheckButtonUid不存在!")
				End If
				' Later click events compare against this field on the stored object, so the new
				' button takes effect from the next event onward.
				ioListRegedItemLocation(lsRegKey).CheckButtonUid = lsCheckButtonUid
			Case "B3_AutoAllocBatchAndBin"				'自动分配批次库位
				' Runs AutoAllocBatch for each key registered for this form, in list order, and
				' throws when the form has no registration.
				If ioListFormRegedKeyMapping.ContainsKey(MyForm.UniqueID) Then
					Dim lsKey As String
					For Each lsKey In ioListFormRegedKeyMapping(MyForm.UniqueID)
						AutoAllocBatch(ioListRegedItemLocation(lsKey))
					Next
				Else
					Throw New Exception("当前窗口未注册批次库位信息，不能执行自动分配!")
				End If
			Case "B3_RefreshBinAlloc"
				' With no single parameter the key stays empty, and RefreshBinAlloc then refreshes
				' every registration of this form.
				Dim lsRegKey As String = String.Empty

				If Params IsNot Nothing AndAlso Params.Count = 1 Then
					lsRegKey = Params(0)
				End If
				RefreshBinAlloc(lsRegKey)
		End Select
	End Sub

	Private Sub B3S030_On_Item_Event(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Item_Event
		' Each registered descriptor of the current form is tested against the event.
		' CheckBatchAndBinQty itself checks every registration of the form, not only the one whose
		' button was clicked.
		If ioListFormRegedKeyMapping.ContainsKey(MyForm.UniqueID) Then
			Dim loItemLocation As B3070.ItemLocation
			For Each lsKey As String In ioListFormRegedKeyMapping(MyForm.UniqueID)
				loItemLocation = ioListRegedItemLocation(lsKey)
				' For clicks, only the before-action phase runs the check, and any exception
				' thrown by the check leaves this handler.
				If pVal.EventType = boUIExt.BoEventTypes.et_CLICK AndAlso (pVal.ItemUID = loItemLocation.CheckButtonUid) Then
					 '点击确定按钮之前做检查
					If pVal.BeforeAction Then
						' When the check button is item "1", the check runs only in add or update
						' mode and only while that item is enabled. For any other button, only
						' that button's enabled state decides.
						If pVal.ItemUID = "1" AndAlso (MyForm.Mode = boUIExt.BoFormMode.fm_ADD_MODE OrElse MyForm.Mode = boUIExt.BoFormMode.fm_UPDATE_MODE) _
									AndAlso MyForm.Items.Item("1").Enabled = True  Then                              '这种情况，检查
							CheckBatchAndBinQty()
						ElseIf (pVal.ItemUID <> "1") AndAlso MyForm.Items.Item(loItemLocation.CheckButtonUid).Enabled = True Then   '这种情况，检查
							CheckBatchAndBinQty()
						End If
					End If
				ElseIf pVal.EventType = boUIExt.BoEventTypes.et_DOUBLE_CLICK AndAlso (pVal.ItemUID = loItemLocation.MatrixUid) Then
					' Double-clicks and key presses count only when they land on the registered
					' matrix. The handlers then pick the batch or the bin window by column.
					Handle_Mtx_On_DoubleClick(pVal, BubbleEvent, loItemLocation)
				ElseIf pVal.EventType = boUIExt.BoEventTypes.et_KEY_DOWN AndAlso (pVal.ItemUID = loItemLocation.MatrixUid) Then
					Handle_Mtx_On_KeyDown(pVal, BubbleEvent, loItemLocation)
				End If
			Next
		End If
	End Sub

	Private Sub OpenSnBSelectForm(ByRef loItemLocation As B3070.ItemLocation, ByVal lsLocCode As String, ByVal lsItemCode As String, ByVal liRow As Integer)
		' A non-empty item code that is not batch-managed is sent to the bin window with batch row
		' 0. An empty item code skips that test and takes the batch window branch.
		If (Not String.IsNullOrEmpty(lsItemCode)) AndAlso (Not Methods.IsItemManBatchNum(lsItemCode)) Then '物料不是批次管理的
			OpenBinSelectForm(loItemLocation, lsLocCode, lsItemCode, liRow, 0)
		Else 	'不考虑序列，打开标题为序列号的批次库位窗体
			Dim loFCP As boUIExt.FormCreationParams
			Dim loForm As boUIExt.Form
			loFCP = MyApplication.CreateObject(boUIExt.BoCreatableObjectType.cot_FormCreationParams)
			' Only the five op types listed pick a batch form type. Any other FormOpType returns
			' without opening anything.
			Select Case loItemLocation.FormOpType
				Case B3070.B3_FormOpType.MATR_BTCH_BIN					'库存分布表,物料管批次库位
					loFCP.FormType() = "B3S031"
				Case B3070.B3_FormOpType.MATR_SN_BTCH_BIN               '库存分布表,物料管序列号批次和库位
					loFCP.FormType() = "B3S031"
				Case B3070.B3_FormOpType.NewBtchBin                     '新批次（如退货），批次选择窗口可创建批次
					loFCP.FormType() = "B3S031"
				Case B3070.B3_FormOpType.INV_GOODS_RECP_MATR_BTCH_BIN	'入库,物料管批次库位
					loFCP.FormType() = "B3S032"
				Case B3070.B3_FormOpType.INV_GOODS_RECP_MATR_SN_BTCH_BIN	'入库,物料管序列号批次库位
					loFCP.FormType() = "B3S032"
				Case Else
					Exit Sub
			End Select
			loFCP.Modal = True
			' The same descriptor object is handed to the new form under the name ItemLocation
			' with modifiable permission.
			loFCP.Params.Add("ItemLocation", loItemLocation, boUIExt.BoParamPermission.bpp_Modifiable)
			loForm = MyApplication.Forms.AddEx(loFCP)
			' B3_AutoSelectRowMtx10 is invoked on the new form, with no parameters, straight after
			' it is added.
			loForm.InvokeMethod("B3_AutoSelectRowMtx10", Nothing)	 '若有记录一行自动选中
		End If
	End Sub
	
	Private Sub OpenBinSelectForm(ByRef loItemLocation As B3070.ItemLocation, ByVal lsLocCode As String, ByVal lsItemCode As String, ByVal liRow As Integer, ByVal liBatchRow As Integer)
		Dim loFCP As boUIExt.FormCreationParams
		Dim loForm As boUIExt.Form
		' Throws a UIException naming the warehouse when a warehouse code is given and its bins
		' are not activated. An empty code skips this test.
		If (Not String.IsNullOrEmpty(lsLocCode)) AndAlso (Not Methods.IsLocBinActivate(lsLocCode)) Then '仓库没有使用库位
			Throw New boUIExt.UIException("B3", "B3S010001", "仓库" + lsLocCode + " 使用没有启用库位！", Nothing)
		End If
		
		' For these four op types a batch-managed item goes to the batch window instead. The empty
		' UIException then ends this method so that a bin window is not opened as well. Because
		' IsItemManBatchNum is tested in opposite senses here and in OpenSnBSelectForm, the two
		' methods do not bounce a call back and forth, as long as it gives the same answer both
		' times.
		If (loItemLocation.FormOpType = B3070.B3_FormOpType.INV_GOODS_RECP_MATR_BTCH_BIN OrElse loItemLocation.FormOpType = B3070.B3_FormOpType.MATR_BTCH_BIN _
					OrElse loItemLocation.FormOpType = B3070.B3_FormOpType.MATR_SN_BTCH_BIN OrElse loItemLocation.FormOpType = B3070.B3_FormOpType.INV_GOODS_RECP_MATR_SN_BTCH_BIN) Then
			If (Not String.IsNullOrEmpty(lsItemCode)) AndAlso Methods.IsItemManBatchNum(lsItemCode) Then '物料是批次管理的
				OpenSnBSelectForm(loItemLocation, lsLocCode, lsItemCode, liRow)
				Throw New boUIExt.UIException("")		 	'抛出此异常，避免两个窗体同时弹出
			End If
		End If
		loFCP = MyApplication.CreateObject(boUIExt.BoCreatableObjectType.cot_FormCreationParams)
		' Chooses the bin form type by op type. EditBin, NewBin and IB are accepted here, although
		' OpenSnBSelectForm does not list them.
		Select Case loItemLocation.FormOpType
			Case B3070.B3_FormOpType.MATR_SN_BTCH_BIN                               '库存分布表,物料管序列号批次和库位
				loFCP.FormType() = "B3S033"
			Case B3070.B3_FormOpType.INV_RECP_FROM_PRDC_ENTRY_BTCH_BIN              '生产订单生产入库
				loFCP.FormType() = "B3S033"
			Case B3070.B3_FormOpType.INV_GOODS_RECP_MATR_BTCH_BIN                   '入库,物料管批次库位
				loFCP.FormType() = "B3S034"
			Case B3070.B3_FormOpType.MATR_BTCH_BIN                                  '库存分布表,物料管批次库位
				loFCP.FormType() = "B3S034"
			Case B3070.B3_FormOpType.INV_GOODS_RECP_MATR_SN_BTCH_BIN                '入库,物料管序列号批次库位
				loFCP.FormType() = "B3S034"
			Case B3070.B3_FormOpType.SALES_DELIV_MATR_BTCH_BIN                      '销售交货,物料管批次和库位
				loFCP.FormType() = "B3S034"
			Case B3070.B3_FormOpType.EditBin                                        '批次选择窗口的已选批次（库存中的批次）
				loFCP.FormType() = "B3S033"
			Case B3070.B3_FormOpType.NewBin, B3070.B3_FormOpType.IB                 '新建批次的库位分配
				loFCP.FormType() = "B3S034"
		End Select
		' The bin form is opened modal and receives the same descriptor under the name
		' ItemLocation, like the batch form.
		loFCP.Modal = True
		loFCP.Params.Add("ItemLocation", loItemLocation, boUIExt.BoParamPermission.bpp_Modifiable)
		loForm = MyApplication.Forms.AddEx(loFCP)
		loForm.InvokeMethod("B3_AutoSelectRowMtx10", Nothing)  '若有记录一行自动选中

	End Sub

	''' <summary>
	''' Asks the document form itself through its B3_NeedBatchOrBin method, passing the RegKey. Only
	''' a Boolean result is honoured, so Nothing or any other type, such as the string "True",
	''' yields False.
	''' </summary>
	Private Function NeedBatchOrBin(ByRef loForm As boUIExt.Form, ByVal lsRegKey As String) As Boolean
		Dim lbNeed As Boolean = False
		Dim loResult As Object = loForm.InvokeMethod("B3_NeedBatchOrBin", {lsRegKey})
		If loResult IsNot Nothing AndAlso lbNeed.GetType Is loResult.GetType Then
			lbNeed = CBool(loResult)
		End If
		Return lbNeed
		
	End Function

	''' <summary>
	''' For each registration of the form that has QtyCheck set and for which NeedBatchOrBin answers
	''' True, this method collects valid matrix lines, removes batch and bin rows that no longer
	''' match them, and sends three XML lists to B3_BtchBin_CheckSelectedBtchBinQty. Error codes 1,
	''' 2 and 3 from that procedure open a selection window for the offending row and throw to stop
	''' the caller.
	''' </summary>
	Private Sub CheckBatchAndBinQty()
		Dim loDt_SQL As boUIExt.DataTable = GetDataTable("B3_Sql")
		Dim liErrCode As Integer
		Dim lsSql As String
		Dim tempLineId, tempRow As Integer
		Dim tempItemLine, tempBinEntry As Integer
		Dim tempQty As Decimal
		Dim lsItemCode As String
		Dim lsItemVer As String
		Dim lsLocCode As String
		Dim lsFromLocCode As String
		Dim lsMsg As String
		Dim lsDistNumber As String
		Dim lsObjType As String
		Dim lsBinCode As String
		Dim tempDistLoc As List(Of String)
		
		Dim tempRowLine As SortedList(Of Integer, Integer)
		Dim tempActLoc As List(Of String)
		Dim tempMtx10 As boUIExt.Matrix
		Dim dbdsBatch As boUIExt.DBDataSource
		Dim dbdsBin As boUIExt.DBDataSource
		Dim dtBatch As boUIExt.DataTable
		Dim dtBin As boUIExt.DataTable
		Dim sBinFormat As String
		Dim sBatchFormat As String
		Dim sBinActFormat As String
		Dim sBinMtrx10 As String
		Dim sBatchMtrx10 As String
		Dim sBinActMtrx10 As String
		Dim tempNumPerMsr As Decimal
		Dim tempKey, tempBatchKey, tempBinKey, tempActKey As String
		' A form with no registration is not checked at all.
		If ioListFormRegedKeyMapping.ContainsKey(MyForm.UniqueID) Then
			For Each lsRegKey As String In ioListFormRegedKeyMapping(MyForm.UniqueID)
				Dim loItemLocation As B3070.ItemLocation
				loItemLocation = ioListRegedItemLocation(lsRegKey)
				'不检查
				If loItemLocation.QtyCheck = False Then
					Continue For
				End If
				tempMtx10 = GetItemSpecific(loItemLocation.MatrixUid)
				' Each store is either a DBDataSource or a DataTable. The unused one is set to
				' Nothing, and the DbDtMethods helpers receive both and work on the one that is
				' set.
				If loItemLocation.BatchLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then
					dbdsBatch = GetDBDataSource(loItemLocation.BatchLocation.DbdsBatchUid)
					dtBatch = Nothing
				Else
					dbdsBatch = Nothing
					dtBatch = GetDataTable(loItemLocation.BatchLocation.DtBatchUid)
				End If
				If loItemLocation.BinLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then
					dbdsBin = GetDBDataSource(loItemLocation.BinLocation.DbdsBinUid)
					dtBin = Nothing
				Else
					dbdsBin = Nothing
					dtBin = GetDataTable(loItemLocation.BinLocation.DtBinUid)
				End If
				' These are rebuilt for each registration. tempRowLine maps a document line id to
				' its visual row, tempDistLoc holds the keys of valid matrix lines, and tempActLoc
				' holds the keys, including batch number, of the batch rows that survive.
				tempRowLine = New SortedList(Of Integer, Integer)
				tempActLoc = New List(Of String)
				tempDistLoc = New List(Of String)
				If NeedBatchOrBin(MyForm, loItemLocation.RegKey) Then
					' Pushes pending matrix edits into the matrix's data source before the rows
					' are read.
					tempMtx10.FlushToDataSource()
					' XML row templates. Each formatted row ends with a newline, and the rows are
					' concatenated into one string per list for the stored procedure.
					sBinFormat = "<Row><LineId>{0}</LineId><ItemCode>{1}</ItemCode><ItemVer>{2}</ItemVer><LocCode>{3}</LocCode><FrmLocCode>{4}</FrmLocCode><Quantity>{5}</Quantity></Row>" + ControlChars.NewLine
					sBatchFormat = "<Row><ItemLine>{0}</ItemLine><DistNumber>{1}</DistNumber><Quantity>{2}</Quantity></Row>" + ControlChars.NewLine
					sBinActFormat = "<Row><ItemLine>{0}</ItemLine><DistNumber>{1}</DistNumber><BinEntry>{2}</BinEntry><BinCode>{3}</BinCode><Quantity>{4}</Quantity></Row>" + ControlChars.NewLine    '用于计算的
                       sBinMtrx10 = String.Empty
                       sBatchMtrx10 = String.Empty
                       sBinActMtrx10 = String.Empty

                       For tempLineId = 1 To tempMtx10.VisualRowCount
						' TryParse sets its output to 0 when parsing fails. An unparsable line id
						' therefore becomes 0 and is rejected below when the row has an item and a
						' positive quantity.
						Integer.TryParse(tempMtx10.GetValue(loItemLocation.LineIdColUid, tempLineId), tempItemLine)
						Decimal.TryParse(tempMtx10.GetValue(loItemLocation.QuantityColUid, tempLineId), tempQty)
						lsItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, tempLineId)
						lsItemVer = tempMtx10.GetValue(loItemLocation.ItemVerColUid, tempLineId)
						' An empty item version is normalised to "0" so that it lines up with the
						' keys and XML built elsewhere.
						lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
						lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, tempLineId)
						' The source warehouse is read only when the descriptor names a column for
						' it and the matrix actually has that column; otherwise an empty value is
						' sent.
						If (Not String.IsNullOrEmpty(loItemLocation.FromLocCodeColUid)) AndAlso tempMtx10.Columns.Exists(loItemLocation.FromLocCodeColUid) Then			'注：不是所有矩阵有源仓库（目标仓库）
							lsFromLocCode = tempMtx10.GetValue(loItemLocation.FromLocCodeColUid, tempLineId)
						Else
							lsFromLocCode = ""
						End If

						' The quantity is scaled by the units-per-measure column when one is
						' configured. For example, 3 with a factor of 12 becomes 36, while a
						' factor of 0 or an unparsable factor leaves 3 unchanged.
						If Not String.IsNullOrEmpty(loItemLocation.NumPerMsrColUid) Then
							Decimal.TryParse(tempMtx10.GetValue(loItemLocation.NumPerMsrColUid, tempLineId), tempNumPerMsr)
							tempQty = tempQty * IIf(tempNumPerMsr = 0, 1, tempNumPerMsr)
						End If

						' Rows with no item code or with a quantity of 0 or less are ignored
						' entirely. They get no XML and no key, so their batch and bin rows are
						' removed in the passes below.
						If String.IsNullOrEmpty(lsItemCode) = False Then					 	'检查仓库必须填写值
							If tempQty > 0 Then
								If tempItemLine = 0 Then
									Throw New boUIExt.UIException("B3", "B3S030", "行号存在非法值, 行号必须从1开始！", Nothing)
								End If
								' Line ids must be unique among the counted rows, because
								' tempRowLine later maps an error's LineId back to one visual row.
								If tempRowLine.ContainsKey(tempItemLine) Then						'检测行号不能重复出现
									Throw New boUIExt.UIException("B3", "B3S030", "行号存在重复值！", Nothing)
								Else
									If tempQty > 0 Then
										sBinMtrx10 += String.Format(sBinFormat, tempItemLine.ToString, lsItemCode, lsItemVer, lsLocCode, lsFromLocCode, tempQty.ToString)
										' The key carries item, version and warehouse only when
										' the batch store has an item code column. Otherwise it is
										' the line id followed by three empty fields, for example
										' "5,,,", which is the form the batch pass builds without
										' that column.
										If Not String.IsNullOrEmpty(loItemLocation.BatchLocation.ItemCodeColUid) Then
											tempKey = String.Format("{0},{1},{2},{3}", tempItemLine.ToString, lsItemCode, lsItemVer, lsLocCode)
										Else
											tempKey = String.Format("{0},{1},{2},{3}", tempItemLine.ToString, "", "", "")
										End If
										
										tempDistLoc.Add(tempKey)
										' Records the visual row for this line id so that an error
										' returned by the procedure can select and open the right
										' row.
										tempRowLine.Add(tempItemLine, tempLineId)
									End If
								End If
							End If
						End If
					Next
                       '处理批次
                       For tempLineId = DbDtMethods.GetSize(dbdsBatch, dtBatch) - 1 To 0 Step -1
						' The batch store is walked from last to first, so removing a record does
						' not shift the rows still to be visited. The batch row's item line is
						' parsed into tempBinEntry and used as the line id in both keys.
						Integer.TryParse(DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.ItemLineColUid, tempLineId), tempBinEntry)
						Decimal.TryParse(DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.QuantityColUid, tempLineId), tempQty)
						lsDistNumber = DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.DistNumberColUid, tempLineId)
						If String.IsNullOrEmpty(loItemLocation.BatchLocation.ItemCodeColUid) = False Then
							lsItemCode = DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.ItemCodeColUid, tempLineId)
							lsItemVer = DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.ItemVerColUid, tempLineId)
							' For this op type the warehouse is taken from the matrix row with the
							' same line id, found by a linear search. It stays empty when no row
							' matches.
							If loItemLocation.FormOpType = B3070.B3_FormOpType.INV_GOODS_RECP_MATR_SN_BTCH_BIN Then
								lsLocCode = String.Empty
								For i = 1 To tempMtx10.VisualRowCount
									If tempBinEntry.ToString = tempMtx10.GetValue(loItemLocation.LineIdColUid, i) Then
										lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, i)
										Exit For
									End If
								Next
							Else
								lsLocCode = DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.LocCodeColUid, tempLineId)
							End If
						Else
							lsItemCode = String.Empty
							lsItemVer = String.Empty
							lsLocCode = String.Empty
						End If
						' tempBatchKey is compared with the matrix line keys, and tempActKey
						' additionally carries the batch number so the bin pass can tell which
						' batches survived.
						tempBatchKey = String.Format("{0},{1},{2},{3}", tempBinEntry.ToString, lsItemCode, lsItemVer, lsLocCode)         '构建key
						tempActKey = String.Format("{0},{1},{2},{3},{4}", tempBinEntry.ToString, lsItemCode, lsItemVer, lsLocCode, lsDistNumber)         '构建key
						' A batch row is removed when its quantity is not positive or when its
						' line, item, version and warehouse no longer match a counted matrix line.
						' The surviving rows are serialised and remembered in tempActLoc.
						If tempQty <= 0 OrElse (Not tempDistLoc.Contains(tempBatchKey)) Then
							DbDtMethods.RemoveRecord(dbdsBatch, dtBatch, tempLineId)
						Else
							tempActLoc.Add(tempActKey)
							sBatchMtrx10 += String.Format(sBatchFormat, tempBinEntry.ToString, lsDistNumber, tempQty.ToString)
						End If
					Next
                       '处理库位
                       For tempLineId = DbDtMethods.GetSize(dbdsBin, dtBin) - 1 To 0 Step -1
						' The bin store is also walked backwards, for the same reason. It has to
						' run after the batch pass, because it relies on tempActLoc being
						' complete.
						Integer.TryParse(DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemLineColUid, tempLineId), tempItemLine)
						Integer.TryParse(DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.BinEntryUid, tempLineId), tempBinEntry)
						Decimal.TryParse(DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.QuantityColUid, tempLineId), tempQty)
						lsDistNumber = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.DistNumberColUid, tempLineId)
						lsObjType = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ObjTypeColUid, tempLineId)
						lsBinCode = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.BinCodeUid, tempLineId)
						If String.IsNullOrEmpty(loItemLocation.BinLocation.ItemCodeColUid) = False Then
							lsItemCode = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemCodeColUid, tempLineId)
							lsItemVer = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemVerColUid, tempLineId)
							' Same warehouse lookup by line id as in the batch pass, so bin keys
							' and batch keys are built the same way for this op type.
							If loItemLocation.FormOpType = B3070.B3_FormOpType.INV_GOODS_RECP_MATR_SN_BTCH_BIN Then
								lsLocCode = String.Empty
								For i = 1 To tempMtx10.VisualRowCount
									If tempItemLine.ToString = tempMtx10.GetValue(loItemLocation.LineIdColUid, i) Then
										lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, i)
										Exit For
									End If
								Next
							Else
								lsLocCode = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.LocCodeColUid, tempLineId)
							End If
						Else
							lsItemCode = String.Empty
							lsItemVer = String.Empty
							lsLocCode = String.Empty
						End If
						tempBinKey = String.Format("{0},{1},{2},{3}", tempItemLine.ToString, lsItemCode, lsItemVer, lsLocCode)      '构建key，检测库位是否被删除
						tempActKey = String.Format("{0},{1},{2},{3},{4}", tempItemLine.ToString, lsItemCode, lsItemVer, lsLocCode, lsDistNumber)      '构建key，检查库位是否被修改
						If (tempQty <= 0) OrElse (Not tempDistLoc.Contains(tempBinKey)) OrElse (lsObjType = B3070.B3_SnBObjType.Batch AndAlso (Not tempActLoc.Contains(tempActKey))) Then
							DbDtMethods.RemoveRecord(dbdsBin, dtBin, tempLineId)
						Else
							sBinActMtrx10 += String.Format(sBinActFormat, tempItemLine, lsDistNumber, tempBinEntry, lsBinCode, tempQty)
						End If
					Next
					'查询有改变的SN和BinAlloc
					lsSql = String.Format("exec B3_BtchBin_CheckSelectedBtchBinQty '{0}', '{1}', '{2}'", Replace(sBinMtrx10, "'", "''"), Replace(sBatchMtrx10, "'", "''"), Replace(sBinActMtrx10, "'", "''"))
					' All three XML strings are passed as quoted arguments with their single
					' quotes doubled. The first result row supplies Error, Error_Message and
					' LineId.
					loDt_SQL.ExecuteQuery(lsSql)
					If loDt_SQL.Rows.Count > 0 Then
						' An unparsable Error value gives 0, which is treated as no error.
						Integer.TryParse(loDt_SQL.GetValue("Error", 0), liErrCode)
						' Any positive code shows its message as a warning. Codes other than 1, 2
						' and 3 only warn and do not stop the caller.
						If liErrCode > 0 Then
							lsMsg = loDt_SQL.GetValue("Error_Message", 0)
							SetStatusBarMessage("B3S030", lsMsg, Nothing, boUIExt.BoMessageTime.bmt_Short, boUIExt.BoStatusBarMessageType.smt_Warning)
						End If
					End If
					Select Case liErrCode
						Case 1      '批次不足，弹出batch minus窗口（物料控制批次的）
							Integer.TryParse(loDt_SQL.GetValue("LineId", 0), tempLineId)
							' The returned LineId must be one of the line ids sent. Otherwise
							' indexing tempRowLine throws KeyNotFoundException.
							tempRow = tempRowLine(tempLineId)
							lsItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, tempRow)
							lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, tempRow)
							' The offending row is selected only when it is not already selected
							' and the matrix item is visible.
							If (tempMtx10.IsRowSelected(tempRow) = False) AndAlso tempMtx10.Item.Visible Then
								tempMtx10.SelectRow(tempRow, True, False)
							End If
							OpenSnBSelectForm(loItemLocation, lsLocCode, lsItemCode, tempRow)
							' This exception ends the loop over the remaining registrations and
							' propagates out of the click handler after the window has been
							' opened.
							Throw New boUIExt.UIException("")           '抛出错误 弹出库位选择窗体
						Case 2, 3   '库位不足，弹出库位窗体
							Integer.TryParse(loDt_SQL.GetValue("LineId", 0), tempLineId)
							tempRow = tempRowLine(tempLineId)
							If (tempMtx10.IsRowSelected(tempRow) = False) AndAlso tempMtx10.Item.Visible Then
								tempMtx10.SelectRow(tempRow, True, False)
							End If
							lsItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, tempRow)
							lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, tempRow)
							' OpenBinSelectForm may itself redirect a batch-managed item to the
							' batch window and throw first.
							OpenBinSelectForm(loItemLocation, lsLocCode, lsItemCode, tempRow, 0)
							Throw New boUIExt.UIException("")           '抛出错误 弹出库位选择窗体
					End Select
				End If
			Next
		End If
	End Sub

	Private Sub Handle_Mtx_On_DoubleClick(ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean, ByRef loItemLocation As B3070.ItemLocation)
		Dim lsLocCode As String
		Dim lsItemCode As String
		' Works after the action, and only on rows above 0. The quantity column leads to the batch
		' window and the bin allocation column to the bin window; any other column does nothing.
		If pVal.BeforeAction = False AndAlso pVal.Row > 0 Then
			Dim tempMtx10 As boUIExt.Matrix = GetItemSpecific(loItemLocation.MatrixUid)
			lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, pVal.Row)
			lsItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, pVal.Row)
			If pVal.ColUID = loItemLocation.QuantityColUid Then  '数量列，弹出批次窗口
				OpenSnBSelectForm(loItemLocation, lsLocCode, lsItemCode, pVal.Row)
				' Thrown even though a window was opened, so the double-click handling stops here.
				Throw New boUIExt.UIException("")           '抛出错误 弹出库位选择窗体
			ElseIf pVal.ColUID = loItemLocation.BinAllocColUid Then   '库位数量列，弹出库位窗口
				OpenBinSelectForm(loItemLocation, lsLocCode, lsItemCode, pVal.Row, 0)
				Throw New boUIExt.UIException("")           '抛出错误 弹出库位选择窗体
			End If
		End If
	End Sub

	Private Sub Handle_Mtx_On_KeyDown(ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean, ByRef loItemLocation As B3070.ItemLocation)
		Dim lsLocCode As String
		Dim lsItemCode As String
		' Reacts only in the before-action phase, on rows above 0, when character code 9 is
		' pressed with Ctrl held. The column routing is the same as for a double-click.
		If pVal.BeforeAction AndAlso (pVal.Row > 0) AndAlso pVal.CharPressed = 9 AndAlso pVal.Modifiers = boUIExt.BoModifiersType.mt_CTRL Then
			Dim tempMtx10 As boUIExt.Matrix = GetItemSpecific(loItemLocation.MatrixUid)
			lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, pVal.Row)
			lsItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, pVal.Row)
			If pVal.ColUID = loItemLocation.QuantityColUid Then  '数量列，弹出批次窗口
				OpenSnBSelectForm(loItemLocation, lsLocCode, lsItemCode, pVal.Row)
				Throw New boUIExt.UIException("")           '抛出错误 弹出库位选择窗体
			ElseIf pVal.ColUID = loItemLocation.BinAllocColUid Then   '库位数量列，弹出库位窗口
				OpenBinSelectForm(loItemLocation, lsLocCode, lsItemCode, pVal.Row, 0)
				Throw New boUIExt.UIException("")           '抛出错误 弹出库位选择窗体
			End If
		End If
	End Sub

	''' <summary>
	''' For each visual row, rebuilds that row's bin records and then recomputes the whole bin
	''' allocation column. The full bin store is therefore rescanned once per row.
	''' </summary>
	Private Sub AllocBinForNonSnBItems(ByRef loItemLocation As B3070.ItemLocation)
		Dim tempMtx10 As boUIExt.Matrix = GetItemSpecific(loItemLocation.MatrixUid)
		For tempRow = 1 To tempMtx10.VisualRowCount
			AllocBinForNonSnBItems(loItemLocation, tempRow)
			UpdateDocBinAllocField(loItemLocation)
		Next
	End Sub

	Private Sub AllocBinForNonSnBItems(ByVal loItemLocation As B3070.ItemLocation, ByVal liRow As Integer)
		' A row index of 0 or less does nothing.
		If liRow > 0 Then
			Dim tempRowId As Integer = 0                   '行id
			Dim lsSql_SqlBin As String        '查询
			Dim lsItemCode As String
			Dim lsItemVer As String
			Dim lsLocCode As String
			Dim lsBsType As String
			Dim liBsEntry As Integer
			Dim liBsLine As Integer
			Dim tempMtx10 As boUIExt.Matrix = GetItemSpecific(loItemLocation.MatrixUid)
			Dim ldQty As Decimal                '数量
			Dim loDt_SqlBin As boUIExt.DataTable '库位分配表
			Dim dbdsBin As boUIExt.DBDataSource
			Dim dtBin As boUIExt.DataTable
			Dim dbdsBatch As boUIExt.DBDataSource
			Dim dtBatch As boUIExt.DataTable
			Dim iNewRow As Integer
			Dim tempNumPerMsr As Decimal
			loDt_SqlBin = GetDataTable("B3_Sql")
			' Resolves which concrete batch and bin stores this registration uses, in the same way
			' as CheckBatchAndBinQty.
			If loItemLocation.BatchLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then
				dbdsBatch = GetDBDataSource(loItemLocation.BatchLocation.DbdsBatchUid)
				dtBatch = Nothing
			Else
				dbdsBatch = Nothing
				dtBatch = GetDataTable(loItemLocation.BatchLocation.DtBatchUid)
			End If
			If loItemLocation.BinLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then
				dbdsBin = GetDBDataSource(loItemLocation.BinLocation.DbdsBinUid)
				dtBin = Nothing
			Else
				dbdsBin = Nothing
				dtBin = GetDataTable(loItemLocation.BinLocation.DtBinUid)
			End If
			lsItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, liRow)
			lsItemVer = tempMtx10.GetValue(loItemLocation.ItemVerColUid, liRow)
			lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
			lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, liRow)
			' Base document values are read when either a fixed BsType or a BsType column is
			' configured, and the fixed BsType wins. Without a BsLine column the base line is 0.
			If String.IsNullOrEmpty(loItemLocation.BsType) = False OrElse String.IsNullOrEmpty(loItemLocation.BsTypeColUid) = False Then            '有bs列
				If String.IsNullOrEmpty(loItemLocation.BsType) Then
					lsBsType = tempMtx10.GetValue(loItemLocation.BsTypeColUid, liRow)
				Else
					lsBsType = loItemLocation.BsType
				End If
				Integer.TryParse(tempMtx10.GetValue(loItemLocation.BsEntryColUid, liRow), liBsEntry)
				If String.IsNullOrEmpty(loItemLocation.BsLineColUid) = False Then
					Integer.TryParse(tempMtx10.GetValue(loItemLocation.BsLineColUid, liRow), liBsLine)
				Else
					liBsLine = 0
				End If
			Else                         '没有bs列
				lsBsType = String.Empty
				liBsEntry = 0
				liBsLine = 0
			End If

			' An unparsable line id gives 0. That 0 is then used to pick the bin records to remove
			' and is written into any new ones.
			Integer.TryParse(tempMtx10.GetValue(loItemLocation.LineIdColUid, liRow), tempRowId)
			' A bin store holding a single row with an empty bin code is cleared outright.
			' Otherwise only the records whose item line equals this row's line id are removed,
			' through a filter such as "[col]=3" built from ItemLineColUid.
			If DbDtMethods.GetSize(dbdsBin, dtBin) = 1 AndAlso String.IsNullOrEmpty(DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.BinCodeUid, 0)) Then 'dtbin只有一行，bincode为空
				DbDtMethods.Clear(dbdsBin, dtBin)
			Else
				DbDtMethods.RemoveRecords(dbdsBin, dtBin, "[" + loItemLocation.BinLocation.ItemLineColUid + "]=" + tempRowId.ToString)
			End If
			' New bin records are created only for items that are not batch-managed and that are
			' stored in a bin-activated warehouse. Other rows just lose their old bin records.
			If (Not Methods.IsItemManBatchNum(lsItemCode)) AndAlso Methods.IsLocBinActivate(lsLocCode) Then           '物料不管批次&仓库使用库位
				Decimal.TryParse(tempMtx10.GetValue(loItemLocation.QuantityColUid, liRow), ldQty)
				If String.IsNullOrEmpty(loItemLocation.NumPerMsrColUid) = False Then
					Decimal.TryParse(tempMtx10.GetValue(loItemLocation.NumPerMsrColUid, liRow), tempNumPerMsr)
					ldQty = ldQty * IIf(tempNumPerMsr = 0, 1, tempNumPerMsr)
				End If
                   ' The procedure receives item, version, warehouse, an empty fourth argument,
                   ' the converted quantity, base type, base entry and base line, with quotes
                   ' doubled in the text arguments.
                   lsSql_SqlBin = String.Format("exec B3_BtchBin_AllocBin '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}'", Replace(lsItemCode, "'", "''"), Replace(lsItemVer, "'", "''"), Replace(lsLocCode, "'", "''"), "", ldQty.ToString, Replace(lsBsType, "'", "''"), liBsEntry.ToString, liBsLine.ToString)
                   loDt_SqlBin.ExecuteQuery(lsSql_SqlBin)                 '查询分配库位信息
				If (loDt_SqlBin.IsEmpty = False) Then                       '有库位信息
					' One bin record is appended per returned row. Offset selects the result row,
					' so the GetValue calls without a row index read it.
					For i = 0 To loDt_SqlBin.Rows.Count - 1                                     '按库位行数添加行
						loDt_SqlBin.Rows.Offset = i
						DbDtMethods.InsertRecord(dbdsBin, dtBin, DbDtMethods.GetSize(dbdsBin, dtBin), True)
						' The new record is the last one, so its index is the size minus one after
						' the insert.
						iNewRow = DbDtMethods.GetSize(dbdsBin, dtBin) - 1
						' Type None and an empty batch number mark these as non-batch bin rows.
						' The batch-survival test in CheckBatchAndBinQty then does not apply to
						' them.
						DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ObjTypeColUid, iNewRow, B3070.B3_SnBObjType.None)
						DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemLineColUid, iNewRow, tempRowId.ToString)
						DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.BinEntryUid, iNewRow, loDt_SqlBin.GetValue("BinEntry"))
						DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.BinCodeUid, iNewRow, loDt_SqlBin.GetValue("BinCode"))
						' Every appended record is given the same converted quantity ldQty; only
						' BinEntry and BinCode come from the result row.
						DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.QuantityColUid, iNewRow, ldQty.ToString)
						DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.DistNumberColUid, iNewRow, "")
						If (Not String.IsNullOrEmpty(loItemLocation.BinLocation.ItemCodeColUid)) Then
							DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemCodeColUid, iNewRow, lsItemCode)
							DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemVerColUid, iNewRow, lsItemVer)
							DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.LocCodeColUid, iNewRow, lsLocCode)
						End If
					Next
				End If
			End If
		End If
	End Sub

	'更新数据表单头库位分配字段————————目的是保持数据完整，用于计算（批次/库位）确定时检查生产批次数量满足(包含整单添加）
	Private Sub UpdateDocBinAllocField(ByVal loItemLocation As B3070.ItemLocation)
		' Sums bin quantities per key of line id, batch number, item, version and warehouse. It
		' then writes each matrix row's matching sum into the bin allocation column and sets that
		' column's footer to the grand total.
		Dim tempBinQty As Decimal
		Dim tempDistNumber, tempItemCode, tempItemVer, tempLoc As String
		Dim tempRowIndex As Integer
		Dim tempRowId As Integer
		Dim tempSnBQtyList As New SortedList(Of String, Decimal)
		Dim tempKey As String
		Dim tempMtx10 As boUIExt.Matrix
		Dim dbdsBin As boUIExt.DBDataSource
		Dim dtBin As boUIExt.DataTable
		Dim tempTotalQty As Decimal

		' Nothing is done without a descriptor or without a configured bin allocation column.
		If (loItemLocation IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(loItemLocation.BinAllocColUid)) Then
			tempMtx10 = GetItemSpecific(loItemLocation.MatrixUid)
			If loItemLocation.BinLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then '依次读取库位数据分配库位
				dbdsBin = GetDBDataSource(loItemLocation.BinLocation.DbdsBinUid)
				dtBin = Nothing
			Else
				dbdsBin = Nothing
				dtBin = GetDataTable(loItemLocation.BinLocation.DtBinUid)
			End If
			For iLine = 0 To (DbDtMethods.GetSize(dbdsBin, dtBin) - 1)
				Decimal.TryParse(DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.QuantityColUid, iLine), tempBinQty)
				Integer.TryParse(DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemLineColUid, iLine), tempRowIndex)
				' The batch number is part of the key only when the descriptor-level
				' BinLocation.ObjType is Batch, not according to each record's own type column.
				If loItemLocation.BinLocation.ObjType = B3070.B3_SnBObjType.Batch Then
					tempDistNumber = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.DistNumberColUid, iLine)
				Else
					tempDistNumber = String.Empty
				End If

				' Item, version and warehouse enter the key only when the bin store has an item
				' code column. The matrix side below applies the same condition so that the keys
				' can match.
				If String.IsNullOrEmpty(loItemLocation.BinLocation.ItemCodeColUid) = False Then
					tempItemCode = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemCodeColUid, iLine)
					tempItemVer = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemVerColUid, iLine)
					tempLoc = DbDtMethods.GetValue(dbdsBin, dtBin, loItemLocation.BinLocation.LocCodeColUid, iLine)
				Else
					tempItemCode = String.Empty
					tempItemVer = String.Empty
					tempLoc = String.Empty
				End If
				tempKey = String.Format("{0},{1},{2},{3},{4}", tempRowIndex.ToString, tempDistNumber, tempItemCode, tempItemVer, tempLoc)          '获取key
				If tempSnBQtyList.ContainsKey(tempKey) Then
					tempSnBQtyList(tempKey) += tempBinQty
				Else
					tempSnBQtyList.Add(tempKey, tempBinQty)
				End If
			Next
			tempTotalQty = 0
			' The matrix may be bound to a DataTable or to a DBDataSource. Both branches apply the
			' same key logic and differ only in how rows are positioned and written.
			If tempMtx10.DataSourceType = boUIExt.BoDataBindType.dbs_DataTable Then
				Dim dtMtx10 As boUIExt.DataTable
				dtMtx10 = tempMtx10.DataSource
				For iLine = 0 To (dtMtx10.Rows.Count - 1)
					tempRowIndex = iLine + 1
					dtMtx10.Rows.Offset = iLine                                     '复选提列表dt
					' Each record is loaded into its matrix row before GetValue reads from it,
					' because visual row numbers start at 1 while record offsets start at 0.
					tempMtx10.GetLineData(tempRowIndex)                             '加载数据到矩阵
					Integer.TryParse(tempMtx10.GetValue(loItemLocation.LineIdColUid, tempRowIndex), tempRowId)
					If loItemLocation.BinLocation.ObjType = B3070.B3_SnBObjType.Batch Then
						tempDistNumber = tempMtx10.GetValue(loItemLocation.DistNumberColUid, tempRowIndex)
					Else
						tempDistNumber = String.Empty
					End If
					If String.IsNullOrEmpty(loItemLocation.BinLocation.ItemCodeColUid) = False Then
						tempItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, tempRowIndex)
						tempItemVer = tempMtx10.GetValue(loItemLocation.ItemVerColUid, tempRowIndex)
						tempItemVer = IIf(String.IsNullOrEmpty(tempItemVer), "0", tempItemVer)
						tempLoc = tempMtx10.GetValue(loItemLocation.LocCodeColUid, tempRowIndex)
					Else
						tempItemCode = String.Empty
						tempItemVer = String.Empty
						tempLoc = String.Empty
					End If
					tempKey = String.Format("{0},{1},{2},{3},{4}", tempRowId.ToString, tempDistNumber, tempItemCode, tempItemVer, tempLoc)
					If tempSnBQtyList.ContainsKey(tempKey) Then
						tempBinQty = tempSnBQtyList(tempKey)
					Else
						' Matrix rows without any bin record get 0, so totals left over from
						' earlier allocations are overwritten.
						tempBinQty = 0
					End If
					dtMtx10.SetValue(tempMtx10.Columns(loItemLocation.BinAllocColUid).DataBind.Alias, Convert.ToString(tempBinQty))
					tempTotalQty += tempBinQty
				Next
			ElseIf tempMtx10.DataSourceType = boUIExt.BoDataBindType.dbs_DBDataSource Then
				' dbdsBin is reused here for the matrix's own data source; the bin store is no
				' longer needed once the sums are built.
				dbdsBin = tempMtx10.DataSource
				For tempLineIndex = 0 To dbdsBin.Size - 1
					tempRowIndex = tempLineIndex + 1
					dbdsBin.Offset = tempLineIndex                             '处理每一个DBDS
					tempMtx10.GetLineData(tempRowIndex)                             '加载数据到矩阵
					Integer.TryParse(tempMtx10.GetValue(loItemLocation.LineIdColUid, tempRowIndex), tempRowId)
					If loItemLocation.BinLocation.ObjType = B3070.B3_SnBObjType.Batch Then
						tempDistNumber = tempMtx10.GetValue(loItemLocation.DistNumberColUid, tempRowIndex)
					Else
						tempDistNumber = String.Empty
					End If
					If String.IsNullOrEmpty(loItemLocation.BinLocation.ItemCodeColUid) = False Then
						tempItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, tempRowIndex)
						tempItemVer = tempMtx10.GetValue(loItemLocation.ItemVerColUid, tempRowIndex)
						tempItemVer = IIf(String.IsNullOrEmpty(tempItemVer), "0", tempItemVer)
						tempLoc = tempMtx10.GetValue(loItemLocation.LocCodeColUid, tempRowIndex)
					Else
						tempItemCode = String.Empty
						tempItemVer = String.Empty
						tempLoc = String.Empty
					End If
					tempKey = String.Format("{0},{1},{2},{3},{4}", tempRowId.ToString, tempDistNumber, tempItemCode, tempItemVer, tempLoc)
					If tempSnBQtyList.ContainsKey(tempKey) Then                         '将库位数量更新到矩阵，item_line未库位的line
						tempBinQty = tempSnBQtyList(tempKey)
					Else
						tempBinQty = 0
					End If
					dbdsBin.SetValue(tempMtx10.Columns(loItemLocation.BinAllocColUid).DataBind.Alias, Convert.ToString(tempBinQty))
					tempTotalQty += tempBinQty
				Next
			End If
			' The matrix is reloaded only after every record has been written. The footer total is
			' then set to the sum of the values written.
			tempMtx10.LoadFromDataSource()
			tempMtx10.Columns(loItemLocation.BinAllocColUid).ColumnSetting.SumValue = tempTotalQty            '设置总计值
		End If
	End Sub
	
	'刷新库位分配的值
	Private Sub RefreshBinAlloc(Optional ByVal lsRegKey As String = "")
		' An empty key refreshes every registration of the current form. A key that is not
		' registered is silently ignored.
		If String.IsNullOrEmpty(lsRegKey) Then
			If ioListFormRegedKeyMapping.ContainsKey(MyForm.UniqueID) Then
				For Each lsKey As String In ioListFormRegedKeyMapping(MyForm.UniqueID)
					UpdateDocBinAllocField(ioListRegedItemLocation(lsKey))
				Next
			End If
		Else
			If ioListRegedItemLocation.ContainsKey(lsRegKey) Then
				UpdateDocBinAllocField(ioListRegedItemLocation(lsRegKey))
			End If
		End If
	End Sub
	
	
	''' <summary>
	''' Rebuilds both stores from scratch for MATR_SN_BTCH_BIN registrations. Matrix rows are
	''' grouped by item, version and warehouse, stock is queried once for all rows, and each group's
	''' positive batch rows are consumed first-come across its matrix rows. Each batch portion is
	''' passed to AutoAllocBin.
	''' </summary>
	Private Sub AutoAllocBatch(ByRef loItemLocation As B3070.ItemLocation)
		Dim tempRowId As Integer                      	'行id
		Dim lsKey, lsItemCode, lsItemVer, lsLocCode As String  	'Key值
		Dim lsWhere_SqlBin As String        			'查询库位分配表where
		Dim lsDistNum As String                					'批次号
		Dim liBatchRowId As Integer 				'数量表行rowid
		Dim ldQty, ldBatchQty As Decimal        				'数量，批次数量
		Dim liRowSelect, liRowAct As List(Of Integer) 			'选择中的rowlist，遍历时候的rowlist
		Dim tempSelectLoc As New SortedList(Of String, List(Of Integer))
		Dim tempActLoc As New SortedList(Of String, Integer)
		Dim tempMtx10 As boUIExt.Matrix         				'文档矩阵
		Dim loDt_SqlBatch As boUIExt.DataTable      			'批次数量表
		Dim loDt_SqlBin As boUIExt.DataTable        			'库位分配表
		Dim tempNumPerMsr As Decimal
		Dim tempBsType As String
		Dim tempBaseEntry, tempBaseLine As Integer
		Dim tempKey As String
		Dim lsSqlBin, lsSqlBatch, lsSqlCheckBinBatch As String
		Dim tempBatchQty As Decimal
		Dim tempStrArr() As String
		Dim dbdsBatch As boUIExt.DBDataSource
		Dim dtBatch As boUIExt.DataTable
		Dim dbdsBin As boUIExt.DBDataSource
		Dim dtBin As boUIExt.DataTable
		' Two separate query tables are used, because the stock rows in both are decremented in
		' place while allocating.
		loDt_SqlBatch = GetDataTable("B3_SqlBtch")
		loDt_SqlBin = GetDataTable("B3_SqlBin")
		lsSqlCheckBinBatch = String.Empty
		' tempKey starts as the XML row template and is reused later as an "item,batch" key for
		' tempActLoc.
		tempKey = "<Row><ItemCode>{0}</ItemCode><ItemVer>{1}</ItemVer><LocCode>{2}</LocCode><DocType>{3}</DocType><BaseType>{4}</BaseType><BaseEntry>{5}</BaseEntry><BaseLine>{6}</BaseLine></Row>"
		' Other op types return before anything is cleared, and no success message is shown for
		' them.
		If loItemLocation.FormOpType <> B3070.B3_FormOpType.MATR_SN_BTCH_BIN Then
			Return
		End If
		tempMtx10 = GetItemSpecific(loItemLocation.MatrixUid)
		If loItemLocation.BatchLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then '依次读取库位数据分配批次
			dbdsBatch = GetDBDataSource(loItemLocation.BatchLocation.DbdsBatchUid)
			dtBatch = Nothing
		Else
			dbdsBatch = Nothing
			dtBatch = GetDataTable(loItemLocation.BatchLocation.DtBatchUid)
		End If
		If loItemLocation.BinLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then
			dbdsBin = GetDBDataSource(loItemLocation.BinLocation.DbdsBinUid)
			dtBin = Nothing
		Else
			dbdsBin = Nothing
			dtBin = GetDataTable(loItemLocation.BinLocation.DtBinUid)
		End If
		' Both stores are emptied first, so existing batch and bin rows for this registration are
		' discarded even for rows that receive nothing.
		DbDtMethods.Clear(dbdsBatch, dtBatch)
		DbDtMethods.Clear(dbdsBin, dtBin)
		' Builds one XML row per visible matrix row and groups the rows by
		' "item,version,warehouse". For example, rows 1 and 3 holding item A, version 0 in
		' warehouse W1 give {"A,0,W1": [1, 3]}.
		For iVisRow = 1 To tempMtx10.VisualRowCount
			lsItemCode = tempMtx10.GetValue(loItemLocation.ItemCodeColUid, iVisRow)
			lsItemVer = tempMtx10.GetValue(loItemLocation.ItemVerColUid, iVisRow)
			lsLocCode = tempMtx10.GetValue(loItemLocation.LocCodeColUid, iVisRow)
			Integer.TryParse(tempMtx10.GetValue(loItemLocation.LineIdColUid, iVisRow), tempRowId)
			lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
			' The base type is the fixed BsType if one is set, else the BsType column, else "0".
			' Base entry and base line default to 0 when they have no column.
			If Not String.IsNullOrEmpty(loItemLocation.BsType) Then
				tempBsType = loItemLocation.BsType
			Else
				If Not String.IsNullOrEmpty(loItemLocation.BsTypeColUid) Then
					tempBsType = tempMtx10.GetValue(loItemLocation.BsTypeColUid, iVisRow)
				Else
					tempBsType = "0"
				End If
			End If
			If Not String.IsNullOrEmpty(loItemLocation.BsEntryColUid) Then
				Integer.TryParse(tempMtx10.GetValue(loItemLocation.BsEntryColUid, iVisRow), tempBaseEntry)
			Else
				tempBaseEntry = 0
			End If
			If Not String.IsNullOrEmpty(loItemLocation.BsLineColUid) Then
				Integer.TryParse(tempMtx10.GetValue(loItemLocation.BsLineColUid, iVisRow), tempBaseLine)
			Else
				tempBaseLine = 0
			End If
			lsSqlCheckBinBatch = lsSqlCheckBinBatch + String.Format(tempKey, lsItemCode, lsItemVer, lsLocCode, loItemLocation.FatherFormObjType, tempBsType, tempBaseEntry.ToString, tempBaseLine.ToString)
			lsKey = lsItemCode + "," + lsItemVer + "," + lsLocCode
			If tempSelectLoc.ContainsKey(lsKey) Then			'记录每个库位选择行列表
				tempSelectLoc(lsKey).Add(iVisRow)
			Else
				tempSelectLoc.Add(lsKey, New List(Of Integer) From {iVisRow})
			End If
		Next
		' The same XML list is sent to both procedures. loDt_SqlBin receives the bin stock and
		' loDt_SqlBatch the batch stock.
		lsSqlBin = String.Format("exec B3_BtchBin_GetBinQty '{0}'", Replace(lsSqlCheckBinBatch, "'", "''"))
		loDt_SqlBin.ExecuteQuery(lsSqlBin)
		lsSqlBatch = String.Format("exec B3_BtchBin_GetBatchQty '{0}'", Replace(lsSqlCheckBinBatch, "'", "''"))
		loDt_SqlBatch.ExecuteQuery(lsSqlBatch)

		For Each item As KeyValuePair(Of String, List(Of Integer)) In tempSelectLoc
			tempStrArr = item.Key.Split(",")
			lsItemCode = tempStrArr(0)
			lsItemVer = tempStrArr(1)
			lsLocCode = tempStrArr(2)
			' Selects the group's stock rows whose quantity is still positive. The filter values
			' are wrapped in double quotes.
			lsWhere_SqlBin = String.Format("[ItemCode]=""{0}"" and [ItemVer]=""{1}"" and [LocCode]=""{2}"" and [Quantity] > 0", lsItemCode, lsItemVer, lsLocCode)

			' liRowSelect is shared by all matrix rows of the group and consumed from the front.
			' Earlier rows take stock first, and once it is empty, later rows fall to the branch
			' without a batch.
			liRowSelect = loDt_SqlBatch.SelectRecords(lsWhere_SqlBin).ToList 	'所有满足的数量中的batchrow列表
			liRowAct = item.Value                                               '选中的行列表
			For i = 0 To liRowAct.Count - 1     ' 逐行分配批次
				' Cleared for each matrix row, so the same batch used by a different line gets its
				' own batch record.
				tempActLoc.Clear()
				' The required quantity is scaled by units per measure in the same way as in the
				' quantity check.
				Decimal.TryParse(tempMtx10.GetValue(loItemLocation.QuantityColUid, liRowAct(i)), ldBatchQty)
				If Not String.IsNullOrEmpty(loItemLocation.NumPerMsrColUid) Then
					Decimal.TryParse(tempMtx10.GetValue(loItemLocation.NumPerMsrColUid, liRowAct(i)), tempNumPerMsr)
					ldBatchQty = ldBatchQty * IIf(tempNumPerMsr = 0, 1, tempNumPerMsr)
				End If
				Integer.TryParse(tempMtx10.GetValue(loItemLocation.LineIdColUid, liRowAct(i)), tempRowId)

				If liRowSelect.Count > 0 Then
					' Greedy fill. For example, a row needing 10 with batches B1 = 6 and B2 = 8
					' takes all of B1, whose row is dropped, and then 4 from B2, which is left
					' with 4 for the next row.
					While ldBatchQty > 0 AndAlso liRowSelect.Count > 0                       '分配完不进入，没有满足的跳出，没有行跳此
						Decimal.TryParse(loDt_SqlBatch.GetValue("Quantity", liRowSelect(0)), tempBatchQty)
						lsItemCode = loDt_SqlBatch.GetValue("ItemCode", liRowSelect(0))
						lsDistNum = loDt_SqlBatch.GetValue("DistNumber", liRowSelect(0))
						tempKey = lsItemCode + "," + lsDistNum
						' When the same item and batch come up again for this row, the quantity is
						' added to the existing batch record instead of creating a second one.
						If tempActLoc.ContainsKey(tempKey) Then		'相同批次，更新数量
							liBatchRowId = tempActLoc(tempKey)
							If ldBatchQty >= tempBatchQty Then                                 'batch置0，Bin分配
								Decimal.TryParse(DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.QuantityColUid, liBatchRowId), ldQty)
								DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.QuantityColUid, liBatchRowId, Convert.ToString(ldQty + tempBatchQty))
								' The stock row is set to 0 and removed from the front, so neither
								' this row nor later rows take from it again.
								loDt_SqlBatch.SetValue("Quantity", liRowSelect(0), "0")
								AutoAllocBin(loItemLocation, loDt_SqlBin, item.Key, tempBatchQty, lsDistNum, tempRowId.ToString, B3070.B3_SnBObjType.Batch)
								ldBatchQty = ldBatchQty - tempBatchQty
								liRowSelect.RemoveAt(0)                                 '移除第一个
							Else
								Decimal.TryParse(DbDtMethods.GetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.QuantityColUid, liBatchRowId), ldQty)
								DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.QuantityColUid, liBatchRowId, Convert.ToString(ldQty + ldBatchQty))
								AutoAllocBin(loItemLocation, loDt_SqlBin, item.Key, ldBatchQty, lsDistNum, tempRowId.ToString, B3070.B3_SnBObjType.Batch)       'batch时候有值，库位分配
								' Only part of the stock row is taken, so its remainder is written
								' back and the row stays at the front for the next matrix row.
								loDt_SqlBatch.SetValue("Quantity", liRowSelect(0), Convert.ToString(tempBatchQty - ldBatchQty))       '更新
								ldBatchQty = 0
							End If
						Else
							' A new batch record is appended, and its index is taken from the
							' store's offset after the insert.
							DbDtMethods.InsertRecord(dbdsBatch, dtBatch, DbDtMethods.GetSize(dbdsBatch, dtBatch), True)
							liBatchRowId = DbDtMethods.GetOffset(dbdsBatch, dtBatch)
							DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.ItemLineColUid, liBatchRowId, tempRowId)
							DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.DistNumberColUid, liBatchRowId, lsDistNum)
							DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.ObjTypeColUid, liBatchRowId, B3070.B3_SnBObjType.Batch)
							If String.IsNullOrEmpty(loItemLocation.BatchLocation.ItemCodeColUid) = False Then
								DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.ItemCodeColUid, liBatchRowId, lsItemCode)
							End If
							If (String.IsNullOrEmpty(loItemLocation.BatchLocation.ItemVerColUid) = False) Then
								DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.ItemVerColUid, liBatchRowId, lsItemVer)
							End If
							If (String.IsNullOrEmpty(loItemLocation.BatchLocation.LocCodeColUid) = False) Then
								DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.LocCodeColUid, liBatchRowId, lsLocCode)
							End If
							If ldBatchQty >= tempBatchQty Then
								DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.QuantityColUid, liBatchRowId, tempBatchQty.ToString)
								loDt_SqlBatch.SetValue("Quantity", liRowSelect(0), "0")       '置0
								AutoAllocBin(loItemLocation, loDt_SqlBin, item.Key, tempBatchQty, lsDistNum, tempRowId.ToString, B3070.B3_SnBObjType.Batch)
								ldBatchQty = ldBatchQty - tempBatchQty
								liRowSelect.RemoveAt(0)     	 '移除第一行
							Else
								DbDtMethods.SetValue(dbdsBatch, dtBatch, loItemLocation.BatchLocation.QuantityColUid, liBatchRowId, ldBatchQty.ToString)
								AutoAllocBin(loItemLocation, loDt_SqlBin, item.Key, ldBatchQty, lsDistNum, tempRowId.ToString, B3070.B3_SnBObjType.Batch)       'batch时候有值，库位分配
								loDt_SqlBatch.SetValue("Quantity", liRowSelect(0), Convert.ToString(tempBatchQty - ldBatchQty))               '更新数量
								ldBatchQty = 0
							End If
							' Remembers the new record so that further portions of the same batch
							' for this row add to it.
							tempActLoc.Add(tempKey, liBatchRowId)		'增加到列表
						End If
					End While
				Else
					' With no batch stock in the group, bins are allocated without a batch number
					' and with type None. A quantity of 0 or less adds no bin records.
					AutoAllocBin(loItemLocation, loDt_SqlBin, item.Key, ldBatchQty, "", tempRowId.ToString, B3070.B3_SnBObjType.None)
				End If
			Next
		Next
		' Shown once after every group has been processed.
		SetStatusBarMessage("M0S030", "自动分配批次成功！", Nothing, boUIExt.BoMessageTime.bmt_Short, boUIExt.BoStatusBarMessageType.smt_Success)
	End Sub
	Private Sub AutoCreateBatch()
	End Sub

	Private Sub AutoAllocBin(ByVal loItemLocation As B3070.ItemLocation, ByVal loDt_SqlBin As boUIExt.DataTable, ByVal lsKey As String, ByVal ldBatchQty As Decimal, ByVal lsDistNumber As String, ByVal liItemLine As Integer, ByVal lsObjType As String)
		Dim lsSqlWhere As String							'sql条件
		Dim lsItemCode, lsItemVer, lsLocCode As String          '行中物料代码，物料版本，仓库代码
		Dim lsArr() As String                    				'分割key字符串的数组
		Dim liRowSel As List(Of Integer)         				'选中的行
		Dim iNewRow As Integer                     			'库位的新行
		Dim tempQty, tempBinQty As Decimal          			'库位小于批次数量，临时分配数量
		Dim dbdsBin As boUIExt.DBDataSource        				'库位表io
		Dim dtBin As boUIExt.DataTable

		' Resolves the bin store the same way as the other methods.
		If loItemLocation.BinLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then '依次读取库位数据，分配库位数据
			dbdsBin = GetDBDataSource(loItemLocation.BinLocation.DbdsBinUid)
			dtBin = Nothing
		Else
			dbdsBin = Nothing
			dtBin = GetDataTable(loItemLocation.BinLocation.DtBinUid)
		End If

		' lsKey has the "item,version,warehouse" form built by AutoAllocBatch.
		lsArr = lsKey.Split(",")
		lsItemCode = lsArr(0)
		lsItemVer = lsArr(1)
		lsLocCode = lsArr(2)

		' The filter includes the batch number, so an empty lsDistNumber matches only stock rows
		' with an empty DistNumber.
		lsSqlWhere = "[ItemCode]=""" + lsItemCode + """ and [ItemVer]=""" + lsItemVer + """ and [LocCode]=""" + lsLocCode + """ and [DistNumber]=""" + lsDistNumber + """ and [Quantity] > 0"
		liRowSel = loDt_SqlBin.SelectRecords(lsSqlWhere).ToList                    '所有满足数量中的binrow列表

		' Greedy fill against shared stock. For example, needing 5 from bins holding 3 and 4 uses
		' all 3, then 2 of the second bin, which keeps 2. The reduced quantities are written back
		' into loDt_SqlBin so that later calls for the same item see only what is left.
		tempQty = ldBatchQty
		While tempQty > 0 AndAlso liRowSel.Count > 0                                 '分配完不进入，没有满足的跳出，没有行跳此
			Decimal.TryParse(loDt_SqlBin.GetValue("Quantity", liRowSel(0)), tempBinQty)
			
			DbDtMethods.InsertRecord(dbdsBin, dtBin, DbDtMethods.GetSize(dbdsBin, dtBin))
			' The new bin record is the last one, so its index is the size minus one.
			iNewRow = DbDtMethods.GetSize(dbdsBin, dtBin) - 1
			DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemLineColUid, iNewRow, liItemLine)
			DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.BinEntryUid, iNewRow, loDt_SqlBin.GetValue("BinEntry", liRowSel(0)))
			DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.DistNumberColUid, iNewRow, lsDistNumber)
			DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ObjTypeColUid, iNewRow, lsObjType)
			' Bin code, item, version and warehouse are written only when the descriptor names
			' columns for them.
			If Not String.IsNullOrEmpty(loItemLocation.BinLocation.BinCodeUid) Then
				DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.BinCodeUid, iNewRow, loDt_SqlBin.GetValue("BinCode", liRowSel(0)))
			End If
			If String.IsNullOrEmpty(loItemLocation.BinLocation.ItemCodeColUid) = False Then
				DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemCodeColUid, iNewRow, lsItemCode)
			End If
			If String.IsNullOrEmpty(loItemLocation.BinLocation.ItemVerColUid) = False Then
				DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.ItemVerColUid, iNewRow, lsItemVer)
			End If
			If String.IsNullOrEmpty(loItemLocation.BinLocation.LocCodeColUid) = False Then
				DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.LocCodeColUid, iNewRow, lsLocCode)
			End If
			' When the requirement covers the whole stock row, that row is zeroed and dropped.
			' Otherwise the requirement is met from it, its remainder is written back, and the
			' loop ends.
			If tempQty >= tempBinQty Then                                 'batch置0，Bin分配
				DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.QuantityColUid, iNewRow, tempBinQty.ToString)
				loDt_SqlBin.SetValue("Quantity", liRowSel(0), "0")
				tempQty = tempQty - tempBinQty
				liRowSel.RemoveAt(0)           '移除第一个
			Else
				DbDtMethods.SetValue(dbdsBin, dtBin, loItemLocation.BinLocation.QuantityColUid, iNewRow, tempQty.ToString)
				loDt_SqlBin.SetValue("Quantity", liRowSel(0), Convert.ToString(tempBinQty - tempQty))
				tempQty = 0
			End If
		End While
	End Sub
End Class
