' Runs a modal batch-picking form that edits the batch and bin allocations of a calling document
' form. On creation it adds one matrix column per matching user-defined batch field to both batch
' lists. It then reads the caller's ItemLocation registration, copies the caller's existing batch
' and bin rows into the BtchResult and BinResult tables, and lists the caller's item lines in the
' top matrix. Choosing an item line saves the picks of the line being left into BtchResult and
' reloads the available and picked batch lists for the new line. Select, UnSelect and AutoSelect
' move quantities between those two lists and then reallocate bins. Pressing OK on an editable
' caller replaces the caller's batch-type rows with BtchResult and BinResult.
Imports B3070
Imports boUIExt

''' <summary>
''' 批次选择界面
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class B3S031
  Inherits FormExt

  ''' <summary>
  ''' Moves the quantities typed on selected rows of the available list into the picked list.
  ''' SetBtnSelectEnabled enables it only while at least one selected available row holds a positive
  ''' SelectQty.
  ''' </summary>
  Private WithEvents ioBtn_Select As Button
  ''' <summary>
  ''' Returns the selected picked rows to the available list. SetBtnUnSelectEnabled enables it only
  ''' while some row of the picked list is selected.
  ''' </summary>
  Private WithEvents ioBtn_UnSelect As Button
  ''' <summary>
  ''' Bound to item ID "1". Its before-action press flushes the shown picks and writes every result
  ''' back into the caller's data sources.
  ''' </summary>
  Private WithEvents ioBtn_OK As Button
  ''' <summary>
  ''' Clears all current picks of the active line and then fills its document quantity from the
  ''' available rows, taking them in listed order.
  ''' </summary>
  Private WithEvents ioBtn_AutoSelect As Button

  ''' <summary>
  ''' Shown only when the registration's FormOpType is NewBtchBin. It opens form type B3S032 modally
  ''' over this form's BtchResult and BinResult tables.
  ''' </summary>
  Private WithEvents ioBtn_CreateBtch As Button
  ''' <summary>
  ''' Pressing Enter here searches the DistNumber column of the available list. The search wraps
  ''' around and moves the selection to the first row that matches.
  ''' </summary>
  Private WithEvents ioEdit_Find As EditText
  ''' <summary>
  ''' 调用本窗体之前的窗体对象
  ''' </summary>
  ''' <remarks></remarks>
  Private ioForm_Father As Form

  ''' <summary>
  ''' 物料消息矩阵
  ''' </summary>
  ''' <remarks></remarks>
  Private WithEvents ioMtx_10 As Matrix
  ''' <summary>
  ''' 可用批次信息矩阵
  ''' </summary>
  ''' <remarks></remarks>
  Private WithEvents ioMtx_20 As Matrix
  ''' <summary>
  ''' 已选批次信息矩阵
  ''' </summary>
  ''' <remarks></remarks>
  Private WithEvents ioMtx_30 As Matrix

  ''' <summary>
  ''' The caller's own line matrix, named by ItemLocation.MatrixUid. Its rows are matched on the
  ''' LineIdColUid column to get each line's item code, version, location and base-document fields.
  ''' </summary>
  Private ioMtx_ItemDetail As Matrix


  ''' <summary>
  ''' 可用批次标题
  ''' </summary>
  ''' <remarks></remarks>
  Private ioStatic_LAvaBatch As StaticText
  ''' <summary>
  ''' 已选批次标题
  ''' </summary>
  ''' <remarks></remarks>
  Private ioStatic_LSltBatch As StaticText

  ''' <summary>
  ''' 用于批次收集的绑定数据源DBDataSource
  ''' </summary>
  ''' <remarks></remarks>
  Private ioDbds_Batch As DBDataSource
  ''' <summary>
  ''' The caller's bin DBDataSource when BinLocation.DataSourceType is DBDataSource, otherwise
  ''' Nothing. It is passed together with ioDt_Bin to every DbDtMethods call, so exactly one of the
  ''' pair is set.
  ''' </summary>
  Private ioDbds_Bin As DBDataSource

  ''' <summary>
  ''' 物料消息
  ''' </summary>
  ''' <remarks></remarks>
  Private ioDt_ItemDetail As DataTable
  ''' <summary>
  ''' 可用批次信息
  ''' </summary>
  ''' <remarks></remarks>
  Private ioDt_AvaBatch As DataTable

  ''' <summary>
  ''' 已选批次信息
  ''' </summary>
  ''' <remarks></remarks>
  Private ioDt_SelectBtch As DataTable

  ''' <summary>
  ''' 输出的批次分配结果
  ''' </summary>
  ''' <remarks></remarks>
  Private ioDt_BtchResult As DataTable
  ''' <summary>
  ''' 输出的仓位分配结果
  ''' </summary>
  ''' <remarks></remarks>
  Private ioDt_BinResult As DataTable

  ''' <summary>
  ''' The caller's batch DataTable, used when BatchLocation is not a DBDataSource.
  ''' CheckAndSetFormParams sets exactly one of ioDbds_Batch and this field and leaves the other
  ''' Nothing.
  ''' </summary>
  Private ioDt_Batch As DataTable
  ''' <summary>
  ''' The caller's bin DataTable. It pairs with ioDbds_Bin in the same either-or way.
  ''' </summary>
  Private ioDt_Bin As DataTable

  ''' <summary>
  ''' Decides the mode that SetItemEnabled gives the form and whether OK writes anything back to the
  ''' caller. It is also returned to any form that calls B3_IsBtchBinReadOnly on this one.
  ''' </summary>
  Private ibFormReadOnly As Boolean = True
  ''' <summary>
  ''' SortedList的值表示已选中的ioDT_SelectBtch的第几行
  ''' </summary>
  ''' <remarks>
  ''' ItemLine, DistNumber
  ''' </remarks>
  Private ioList_SelectedBatch As New SortedList(Of String, Integer)

  ''' <summary>
  ''' 此表单和调用表单的位置信息表示
  ''' </summary>
  ''' <remarks></remarks>
  Private ioItemLocation As ItemLocation
  ''' <summary>
  ''' 需要转移到选中批次的自定义表数据
  ''' </summary>
  ''' <remarks></remarks>
  Private ioCUFDList As New List(Of String)

  ''' <summary>
  ''' Runs twice. Before the form exists it rewrites the form XML; after the form exists it binds
  ''' controls and loads data. In the second pass the order matters: CheckAndSetFormParams must set
  ''' ioItemLocation and the caller's sources first, because LoadItemDetail, SetItemEnabled and
  ''' RegFormForBatchOrBin all read them.
  ''' </summary>
  Private Sub B3S031_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
    '动态加入CUFD列 
    '选中批次，可用批次 两个数据云中都要加入物料消息中每一个列相对应的列
    If BeforeAction = True Then
      Dim lsSql As String
      ' Selects the OBTN user-defined fields whose alias starts with a code from [@A0000], leaving
      ' out code B3 and the M0_ItemVer alias. Each returned row becomes one extra column in both
      ' batch lists.
      lsSql = "
                select t10.AliasID, t10.Descr, t10.FieldID
                from CUFD t10, [@A0000] t11
                where t10.TableID = 'OBTN' and t11.Code <> 'B3' and t10.AliasID <> 'M0_ItemVer' and t10.AliasID like t11.Code + '%'"

      ' A scratch table for this one query. The Finally block empties it whether or not the query
      ' fails.
      Dim loDT As DataTable = DataTable.GetDataTable(False)

      Try
        loDT.ExecuteQuery(lsSql)
        Dim lsXml_Sel As String = ""
        Dim lsXml_Ava As String = ""
        ' When no field matches, both XML fragments stay empty. The placeholders are then replaced
        ' with nothing and no extra columns appear.
        If loDT.IsEmpty = False Then
          For i As Integer = 0 To loDT.Rows.Count - 1
            ' Each field gives a read-only column whose uid is U_F plus the numeric FieldID, bound
            ' to the DataTable column U_ plus the AliasID. The same column is built here for
            ' SelectBtch and, next, for AvaBatch, so both lists show the same extra fields in the
            ' same order.
            lsXml_Sel += "<column uid=""U_F" + Convert.ToString(loDT.GetValue("FieldID", i)) + """ type=""16"" title=""" + loDT.GetValue("Descr", i) + """ description="""" visible=""1"" AffectsFormMode=""1"" width=""80"" disp_desc=""0"" editable=""0"" right_just=""0"" val_on=""Y"" val_off=""N"" backcolor=""-1"" forecolor=""-1"" text_style=""0"" font_size=""-1"" sortable=""1"">
                                                  <databind>
                                                    <DataTable UniqueId=""SelectBtch"" ColumnUID=""U_" + loDT.GetValue("AliasID", i) + """/>
                                                  </databind>
                                                  <ExtendedObject/>
                                                </column>" + vbCrLf

            lsXml_Ava += "<column uid=""U_F" + Convert.ToString(loDT.GetValue("FieldID", i)) + """ type=""16"" title=""" + loDT.GetValue("Descr", i) + """ description="""" visible=""1"" AffectsFormMode=""1"" width=""80"" disp_desc=""0"" editable=""0"" right_just=""0"" val_on=""Y"" val_off=""N"" backcolor=""-1"" forecolor=""-1"" text_style=""0"" font_size=""-1"" sortable=""1"">
                                                  <databind>
                                                    <DataTable UniqueId=""AvaBatch"" ColumnUID=""U_" + loDT.GetValue("AliasID", i) + """/>
                                                  </databind>
                                                  <ExtendedObject/>
                                                </column>" + vbCrLf
          Next
        End If
        ' The form definition must contain the [%0] and [%1] markers. [%0] receives the
        ' available-list columns and [%1] the picked-list columns. The replacement happens before
        ' the form is built, so the bound DataTable columns U_<AliasID> must already exist in the
        ' form's data tables.
        CreationParam.XmlData = CreationParam.XmlData.Replace("[%0]", lsXml_Ava)
        CreationParam.XmlData = CreationParam.XmlData.Replace("[%1]", lsXml_Sel)

      Catch ex As Exception
        Throw ex
      Finally
        loDT.Clear()
      End Try
    End If

    ' After-action branch: the form and its items now exist, so controls and data tables can be
    ' looked up by their IDs.
    If BeforeAction = False Then
      ioBtn_Select = GetItemSpecific("Select")
      ioBtn_UnSelect = GetItemSpecific("UnSelect")
      ioBtn_AutoSelect = GetItemSpecific("AutoSelect")
      ' Item ID "1" is the form's OK button. Its handler writes results back before the form
      ' closes.
      ioBtn_OK = GetItemSpecific("1")
      ioBtn_CreateBtch = GetItemSpecific("CreateBtch")
      ioEdit_Find = GetItemSpecific("Find")

      ioMtx_10 = GetItemSpecific("Mtx_10")
      ' With row-wise automatic selection, a click selects whole rows. GetNextSelectedRow then
      ' reads those rows in SetItemEnabled, SelectBatch, UnSelectBatch and the Find search.
      ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
      ioMtx_10.AutoSelectRow = True
      ioMtx_10.Columns.SaveBound()

      ioMtx_20 = GetItemSpecific("Mtx_20")
      ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
      ioMtx_20.AutoSelectRow = True
      ioMtx_20.Columns.SaveBound()
      ' Summing SelectQty makes the column footer show the total being entered on the available
      ' list. The same is set on Mtx_30 for the total already picked.
      ioMtx_20.Columns("SelectQty").ColumnSetting.SumType = BoColumnSumType.st_Sum

      ioMtx_30 = GetItemSpecific("Mtx_30")
      ioMtx_30.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
      ioMtx_30.AutoSelectRow = True
      ioMtx_30.Columns("SelectQty").ColumnSetting.SumType = BoColumnSumType.st_Sum

      ioStatic_LAvaBatch = GetItemSpecific("LAvaBatch")
      ioStatic_LSltBatch = GetItemSpecific("LSltBatch")

      ' BtchResult holds the picks of every item line, while SelectBtch holds only the line shown
      ' in Mtx_30. Moving data between the two is the job of SaveSelectedBatch and
      ' LoadSelectedBatch.
      ioDt_ItemDetail = GetDataTable("ItemDetail")
      ioDt_AvaBatch = GetDataTable("AvaBatch")
      ioDt_SelectBtch = GetDataTable("SelectBtch")
      ioDt_BtchResult = GetDataTable("BtchResult")
      ioDt_BinResult = GetDataTable("BinResult")

      '检查注册参数 并加载临时表的结构，尤其是已选表的表结构,解析传入的值
      CheckAndSetFormParams()
      ' Builds the line list from the caller's batch source and line matrix, so it must follow
      ' CheckAndSetFormParams.
      LoadItemDetail()

      ' Sets the form mode from ibFormReadOnly and shows or hides the create-batch button, which
      ' needs ioItemLocation to be loaded.
      SetItemEnabled()
      ' Hands a second registration, describing Mtx_30 and BinResult, to this form's own
      ' B3_RegForBatchOrBin method. It reads ioItemLocation and so must come after
      ' CheckAndSetFormParams.
      RegFormForBatchOrBinSelect()
    End If
  End Sub

  Private Sub B3S031_On_Form_Resize(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
    ' Only the after-action pass resizes, because the new form size is known only then.
    If pVal.BeforeAction = False Then
      ' Resize can fire before the controls are looked up. While ioMtx_10 is still Nothing the
      ' layout is skipped.
      If Not ioMtx_10 Is Nothing Then
        ' Leaves a 20-pixel gap above the available-batch label. For example, with the label at
        ' 250 and the matrix top at 30, the height becomes 200.
        ioMtx_10.Item.Height = ioStatic_LAvaBatch.Item.Top - ioMtx_10.Item.Top - 20
        ' Keeps equal left and right margins plus 20 pixels. For a form 800 wide and a matrix at
        ' left 10, the width is 800 - 20 - 20 = 760.
        ioMtx_10.Item.Width = Me.MyForm.Width - 2 * ioMtx_10.Item.Left - 20

        ' Splits the line-matrix width minus a 40-pixel gap between the two batch lists. "/"
        ' yields a Double that is rounded when stored: width 760 gives 360, and width 761 gives
        ' 360.5, which rounds to the even 360.
        Dim liWidth As Integer = (ioMtx_10.Item.Width - 40) / 2
        ioMtx_20.Item.Width = liWidth
        ioMtx_20.Item.Height = ioBtn_OK.Item.Top - ioMtx_20.Item.Top - 20

        ioMtx_30.Item.Width = liWidth
        ioMtx_30.Item.Height = ioMtx_20.Item.Height
        ' Places the picked list 40 pixels to the right of the available list; the Select and
        ' UnSelect buttons sit in that gap.
        ioMtx_30.Item.Left = ioMtx_20.Item.Left + ioMtx_20.Item.Width + 40

        ' The Select button starts 7 pixels into the 40-pixel gap.
        ioBtn_Select.Item.Left = ioMtx_20.Item.Left + ioMtx_20.Item.Width + 7
        ' Centres the two buttons and the 10-pixel space between them vertically beside the
        ' available list. For a top of 280, a height of 300 and buttons 19 high: 280 + (300 - 38 -
        ' 10) / 2 = 406.
        ioBtn_Select.Item.Top = ioMtx_20.Item.Top + (ioMtx_20.Item.Height - ioBtn_Select.Item.Height * 2 - 10) / 2
        ioBtn_UnSelect.Item.Left = ioBtn_Select.Item.Left
        ioBtn_UnSelect.Item.Top = ioBtn_Select.Item.Top + ioBtn_Select.Item.Height + 10

        ioStatic_LSltBatch.Item.Top = ioStatic_LAvaBatch.Item.Top
        ioStatic_LSltBatch.Item.Left = ioMtx_30.Item.Left
      End If
    End If
  End Sub


  ''' <summary>
  ''' Entry point for the method names that other forms invoke on this one.
  ''' </summary>
  Private Sub B3S031_On_InvokeMethod(MethodName As String, Params() As Object, ByRef Result As Object) Handles Me.On_InvokeMethod
    Select Case MethodName
      ' Selects a line in Mtx_10 when none is selected, preferring the line that is active in the
      ' caller.
      Case "B3_AutoSelectRowMtx10"
        AutoSelectRowMtx10()
      Case "B3_RefreshBtchResult"
        ' Reloads the picked list of the active line from BtchResult, so changes made to that
        ' table since the last load are shown.
        LoadSelectedBatch(ioMtx_10.ActiveRow)
      Case "B3_IsBtchBinReadOnly"
        ' Answers the same question that CheckAndSetFormParams puts to the caller. A form whose
        ' registration names this form as father, such as the one opened by the create-batch
        ' button, can ask it here.
        Result = ibFormReadOnly
      ' Answers True for every call, whatever the item.
      Case "B3_NeedBatchOrBin"
        '管理此物料的批次，即这个物料是批次、仓位管理的物料，才需要手工分配批次、仓位。
        '对需要唯一序列号物料，不需要根据单据数量创建批次，唯一序列号物料的属性由物料主数据定义。
        Result = True
    End Select
  End Sub

  ''' <summary>
  ''' Any change that moves this form into update mode is switched straight back to OK mode. When OK
  ''' writes results, it marks the caller as updated instead.
  ''' </summary>
  Private Sub B3S031_On_Form_ModeChange(BeforeAction As Boolean, Mode As BoFormMode, ByRef BubbleEvent As Boolean) Handles Me.On_Form_ModeChange
    If BeforeAction = False Then
      If Mode = BoFormMode.fm_UPDATE_MODE Then MyForm.Mode = BoFormMode.fm_OK_MODE
    End If
  End Sub

#Region "按键事件"
  ''' <summary>
  ''' The picking handlers run only after the press, when the matrix selections are settled.
  ''' </summary>
  Private Sub ioBtn_Select_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_Select.On_Pressed
    If pVal.BeforeAction = False Then
      SelectBatch()
    End If
  End Sub

  Private Sub ioBtn_UnSelect_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_UnSelect.On_Pressed
    If pVal.BeforeAction = False Then
      UnSelectBatch()
    End If
  End Sub

  Private Sub ioBtn_AutoSelect_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_AutoSelect.On_Pressed
    If pVal.BeforeAction = False Then
      AutoSelectBatch()
    End If
  End Sub

  ''' <summary>
  ''' Builds a registration that describes this form, not the caller. The new form reads this form's
  ''' Mtx_10 columns and its BtchResult and BinResult tables.
  ''' </summary>
  Private Sub ioBtn_CreateBtch_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_CreateBtch.On_Pressed
    '打开手工创建批次的窗体
    If pVal.BeforeAction = False Then
      ' A fresh registration. Every column ID below names a column of this form's own matrices and
      ' data tables.
      Dim loItemLocation As New ItemLocation
      Dim loForm As Form

      ' The shown picks go to BtchResult first: the creation form reads and rewrites it.
      SaveSelectedBatch(ioMtx_10.ActiveRow)

      Dim loFormCreationParams As FormCreationParams

      ' RegKey and FatherFormUid are both this form's UniqueID, so the new form treats this one as
      ' its caller.
      loItemLocation.RegKey = MyForm.UniqueID
      loItemLocation.FormOpType = B3_FormOpType.CreateBtch
      loItemLocation.FatherFormUid = MyForm.UniqueID
      loItemLocation.MatrixUid = "Mtx_10"
      loItemLocation.LineIdColUid = "ItemLine"
      loItemLocation.ItemCodeColUid = "ItemCode"
      loItemLocation.ItemVerColUid = "ItemVer"
      loItemLocation.LocCodeColUid = "LocCode"
      ' The required quantity comes from DocQuan, the per-line quantity that LoadItemDetail shows
      ' in Mtx_10.
      loItemLocation.QuantityColUid = "DocQuan"
      loItemLocation.BsTypeColUid = "BaseType"
      loItemLocation.BsEntryColUid = "BaseEntry"
      loItemLocation.BsLineColUid = "BaseLine"

      ' Points the batch side at BtchResult, which SaveSelectedBatch has just filled.
      loItemLocation.BatchLocation = New BatchLocation
      loItemLocation.BatchLocation.DtBatchUid = "BtchResult"
      loItemLocation.BatchLocation.ItemLineColUid = "ItemLine"

      'ObjType列的值是可以不赋值的，但唯一序列号列必须单独赋值；批次、仓位类型的数量必须赋值。
      loItemLocation.BatchLocation.ObjTypeColUid = "ObjType"
      ' Each column ID here is a column name in BtchResult, so values written by the new form land
      ' in the same columns that OK later copies to the caller.
      loItemLocation.BatchLocation.DistNumberColUid = "DistNumber"
      loItemLocation.BatchLocation.MnfSerialColUid = "MnfSerial"
      loItemLocation.BatchLocation.LotNumberColUid = "LotNumber"
      loItemLocation.BatchLocation.StatusColUid = "Status"
      loItemLocation.BatchLocation.ExpDateColUid = "ExpDate"
      loItemLocation.BatchLocation.MnfDateColUid = "MnfDate"
      loItemLocation.BatchLocation.InDateColUid = "InDate"
      loItemLocation.BatchLocation.NotesColUid = "Notes"
      loItemLocation.BatchLocation.LocationColUid = "Location"
      ' SelectQty and SelectQty2 are the two quantities that the Validate handler keeps consistent
      ' through Uom2Rate.
      loItemLocation.BatchLocation.QuantityColUid = "SelectQty"
      loItemLocation.BatchLocation.Quantity2ColUid = "SelectQty2"
      loItemLocation.BatchLocation.ItemCodeColUid = "ItemCode"
      loItemLocation.BatchLocation.ItemVerColUid = "ItemVer"
      loItemLocation.BatchLocation.LocCodeColUid = "LocCode"

      ' The bin side points at BinResult, which is also the table that AutoAllocBin and
      ' AutoAllocBinForReturn fill.
      loItemLocation.BinLocation = New BinLocation
      loItemLocation.BinLocation.DtBinUid = "BinResult"
      ' This registration uses ObjType None, while RegFormForBatchOrBin registers Mtx_30 with
      ' ObjType Batch.
      loItemLocation.BinLocation.ObjType = B3_SnBObjType.None
      loItemLocation.BinLocation.ItemLineColUid = "ItemLine"
      loItemLocation.BinLocation.ObjTypeColUid = "ObjType"
      loItemLocation.BinLocation.BinEntryUid = "BinEntry"
      loItemLocation.BinLocation.BinCodeUid = "BinCode"
      loItemLocation.BinLocation.QuantityColUid = "SelectQty"
      loItemLocation.BinLocation.DistNumberColUid = "DistNumber"
      loItemLocation.BinLocation.ItemCodeColUid = "ItemCode"
      loItemLocation.BinLocation.ItemVerColUid = "ItemVer"
      loItemLocation.BinLocation.LocCodeColUid = "LocCode"

      ' The creation parameters carry the registration to the new form as a read-write parameter,
      ' so that form can change the shared ItemLocation.
      loFormCreationParams = MyApplication.CreateObject(BoCreatableObjectType.cot_FormCreationParams)

      ' The form type is fixed.
      loFormCreationParams.FormType = "B3S032"
      ' Modal, so the user finishes in the new form before returning here.
      loFormCreationParams.Modal = True
      loFormCreationParams.Params.Add("ItemLocation", loItemLocation, BoParamPermission.cpp_READ_WRITE)
      ' AddEx returns the new form, and the next line invokes a method on it.
      loForm = MyApplication.Forms.AddEx(loFormCreationParams)

      ' Invokes the same method name that this form's own InvokeMethod handler answers, on the new
      ' form, so a line row there is preselected.
      loForm.InvokeMethod("B3_AutoSelectRowMtx10", Nothing)
    End If
  End Sub

  ''' <summary>
  ''' liBinRow receives the offset of each row appended to the caller's sources. It is used for
  ''' batch rows as well as bin rows.
  ''' </summary>
  Private Sub ioBtn_OK_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_OK.On_Pressed
    Dim liBinRow As Integer

    ' The work is done before the default OK action runs, so the caller is updated while both
    ' forms are still open.
    If pVal.BeforeAction = True Then
      '将界面上的值刷新到底层的DataTable
      SaveSelectedBatch(ioMtx_10.ActiveRow)

      '用ioDt_BtchResult 更新 ioDbds_Batchs
      If ibFormReadOnly = False Then
        ' liRow walks the result tables; lsCon and lsFindValue build the delete filter for the
        ' caller's rows.
        Dim liRow As Integer
        Dim lsCon As String
        Dim lsFindValue As String

        '如果ioDbds_Batch中数据源为一行空行，则清除该行暂时存在的空行
        If DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch) = 1 AndAlso String.IsNullOrEmpty(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.DistNumberColUid, 0)) Then
          DbDtMethods.Clear(ioDbds_Batch, ioDt_Batch)
        Else
          lsFindValue = B3_SnBObjType.Batch
          ' Builds a filter of the form [ObjType]="<Batch value>", using the caller's own ObjType
          ' column name.
          lsCon = "[" & ioItemLocation.BatchLocation.ObjTypeColUid & "]=""" & lsFindValue & """"
          DbDtMethods.RemoveRecords(ioDbds_Batch, ioDt_Batch, lsCon)
        End If

        Dim lsColName As String
        ' Each row of BtchResult becomes one appended row in the caller's batch source, across all
        ' item lines and not just the active one.
        For liRow = 0 To ioDt_BtchResult.Rows.Count - 1
          ' Moving Offset makes the GetValueStr calls without a row index read the current result
          ' row.
          ioDt_BtchResult.Rows.Offset = liRow
          ' Inserts at position GetSize, which is the end. The next call then reads back the
          ' offset of the new row.
          DbDtMethods.InsertRecord(ioDbds_Batch, ioDt_Batch, DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch), True)

          liBinRow = DbDtMethods.GetOffset(ioDbds_Batch, ioDt_Batch)
          ' ObjType is always written as Batch here, whatever BtchResult holds. That keeps these
          ' rows inside the filter that the next OK and CheckAndSetFormParams use.
          DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ObjTypeColUid, liBinRow, B3_SnBObjType.Batch)
          DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemLineColUid, liBinRow, GetValueStr(ioDt_BtchResult, "ItemLine"))
          DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.QuantityColUid, liBinRow, GetValueStr(ioDt_BtchResult, "SelectQty"))
          DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.DistNumberColUid, liBinRow, GetValueStr(ioDt_BtchResult, "DistNumber"))

          ' An empty column ID means the caller has no such column, so the value is dropped. The
          ' same rule holds for each optional field below.
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.Quantity2ColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.Quantity2ColUid, liBinRow, GetValueStr(ioDt_BtchResult, "SelectQty2"))
          End If

          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfSerialColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfSerialColUid, liBinRow, GetValueStr(ioDt_BtchResult, "MnfSerial"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.LotNumberColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LotNumberColUid, liBinRow, GetValueStr(ioDt_BtchResult, "LotNumber"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.StatusColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.StatusColUid, liBinRow, GetValueStr(ioDt_BtchResult, "Status"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.ExpDateColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ExpDateColUid, liBinRow, GetValueStr(ioDt_BtchResult, "ExpDate"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfDateColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfDateColUid, liBinRow, GetValueStr(ioDt_BtchResult, "MnfDate"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.InDateColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.InDateColUid, liBinRow, GetValueStr(ioDt_BtchResult, "InDate"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.LocationColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocationColUid, liBinRow, GetValueStr(ioDt_BtchResult, "Location"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.NotesColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.NotesColUid, liBinRow, GetValueStr(ioDt_BtchResult, "Notes"))
          End If

          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.ItemCodeColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemCodeColUid, liBinRow, GetValueStr(ioDt_BtchResult, "ItemCode"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.ItemVerColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemVerColUid, liBinRow, GetValueStr(ioDt_BtchResult, "ItemVer"))
          End If
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.LocCodeColUid) = False Then
            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocCodeColUid, liBinRow, GetValueStr(ioDt_BtchResult, "LocCode"))
          End If

          ' Copies every BtchResult column whose name starts with U_ and that the caller's source
          ' also has. User fields present on only one side are ignored.
          For liCol As Integer = 0 To ioDt_BtchResult.Columns.Count - 1
            lsColName = ioDt_BtchResult.Columns(liCol).Name
            If lsColName.StartsWith("U_") AndAlso DbDtMethods.FieldExists(ioDbds_Batch, ioDt_Batch, lsColName) Then
              DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, lsColName, liBinRow, GetValueStr(ioDt_BtchResult, lsColName))
            End If
          Next
        Next

        'Bin
        '生成完毕之后向DBDataSource插入数据
        If ioItemLocation.BinLocation Is Nothing = False Then
          '如果ioDbds_Bin中数据为一行空行，则清除该行暂时存在的空行
          If DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) = 1 AndAlso String.IsNullOrEmpty(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, 0)) Then
            ' A single bin row with an empty BinCode counts as a placeholder and is cleared
            ' entirely.
            DbDtMethods.Clear(ioDbds_Bin, ioDt_Bin)
          Else
            ' Only the caller's bin rows of type Batch are replaced; bin rows of other object
            ' types stay.
            lsFindValue = B3_SnBObjType.Batch
            lsCon = "[" & ioItemLocation.BinLocation.ObjTypeColUid & "]=""" & lsFindValue & """"
            DbDtMethods.RemoveRecords(ioDbds_Bin, ioDt_Bin, lsCon)
          End If


          ' Unlike the batch loop, every BinResult row is copied with its own ObjType value rather
          ' than a forced one.
          For liRow = 0 To ioDt_BinResult.Rows.Count - 1
            ioDt_BinResult.Rows.Offset = liRow
            DbDtMethods.InsertRecord(ioDbds_Bin, ioDt_Bin, DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin), True)

            liBinRow = DbDtMethods.GetOffset(ioDbds_Bin, ioDt_Bin)
            DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, liBinRow, GetValueStr(ioDt_BinResult, "ItemLine"))
            DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, liBinRow, GetValueStr(ioDt_BinResult, "SelectQty"))
            DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, liBinRow, GetValueStr(ioDt_BinResult, "BinEntry"))
            DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, liBinRow, GetValueStr(ioDt_BinResult, "DistNumber"))
            DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, liBinRow, GetValueStr(ioDt_BinResult, "ObjType"))
            ' BinCode is optional on the caller's side, while BinEntry is always written.
            If String.IsNullOrEmpty(ioItemLocation.BinLocation.BinCodeUid) = False Then
              DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, liBinRow, GetValueStr(ioDt_BinResult, "BinCode"))
            End If
            '如果是一个字段，那么字段包含父表的物料编码信息
            If String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) = False Then
              DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, liBinRow, GetValueStr(ioDt_BinResult, "ItemCode"))
            End If
            If String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemVerColUid) = False Then
              DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, liBinRow, GetValueStr(ioDt_BinResult, "ItemVer"))
            End If
            If String.IsNullOrEmpty(ioItemLocation.BinLocation.LocCodeColUid) = False Then
              DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, liBinRow, GetValueStr(ioDt_BinResult, "LocCode"))
            End If
          Next

          '上单据调用刷新仓位分配的方法准备仓位信息
          ioForm_Father.InvokeMethod("B3_RefreshBinAlloc", {ioItemLocation.RegKey})
        End If

        ' Marks the caller as modified so that its data-source changes are saved with it. A caller
        ' already in another mode keeps that mode.
        If ioForm_Father.Mode = BoFormMode.fm_OK_MODE Then ioForm_Father.Mode = BoFormMode.fm_UPDATE_MODE
      End If
    End If
  End Sub

  Private Sub ioEdit_Find_On_KeyDown(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioEdit_Find.On_KeyDown
    If pVal.BeforeAction = False Then
      ' Character code 13 is Enter; other keys are ignored.
      If pVal.CharPressed = 13 Then
        Dim liRow As Integer = 0
        Dim lsValue As String
        '找到第一个被选中的行，从其后一行循环寻找
        liRow = ioMtx_20.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
        ' When no row is selected, GetNextSelectedRow gives a negative value, and clamping it to 0
        ' makes the first pass cover every row. Example with 10 rows and row 4 selected: rows 5 to
        ' 10 are searched first, then rows 1 to 4.
        If liRow < 0 Then liRow = 0

        ' The match test is String.Contains, which is ordinal and case-sensitive. An empty search
        ' text therefore matches the next row whose DistNumber is not empty.
        For i As Integer = liRow + 1 To ioMtx_20.VisualRowCount
          lsValue = ioMtx_20.GetValue("DistNumber", i)
          If String.IsNullOrEmpty(lsValue) = False AndAlso lsValue.Contains(ioEdit_Find.Value) Then
            ioMtx_20.SelectRow(i, True, False)
            Return
          End If
        Next

        '如果没有找到，从第一行寻找到当前行
        For i As Integer = 1 To liRow
          ' The wrap-around pass includes the selected row itself, so a match found only there
          ' selects that row again.
          lsValue = ioMtx_20.GetValue("DistNumber", i)
          If String.IsNullOrEmpty(lsValue) = False AndAlso lsValue.Contains(ioEdit_Find.Value) Then
            ioMtx_20.SelectRow(i, True, False)
            Exit For
          End If
        Next
      End If
    End If
  End Sub

#End Region

#Region "物料消息矩阵单击事件"
  ''' <summary>
  ''' The before-action pass saves the shown picks into BtchResult under pVal.Row. The after-action
  ''' pass loads both lists for pVal.Row.
  ''' </summary>
  Private Sub ioMtx_10_On_RowChange(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowChange
    If pVal.BeforeAction = True Then
      SaveSelectedBatch(pVal.Row)
    Else
      ' LoadAvailableBatch totals the picks already stored in BtchResult, so the save in the
      ' before-action pass must have happened first.
      LoadAvailableBatch(pVal.Row)
      LoadSelectedBatch(pVal.Row)
    End If
  End Sub

#End Region

#Region "可用仓位信息矩阵单击事件"

  ''' <summary>
  ''' Typing a quantity can change whether Select should be enabled, so button states are refreshed
  ''' after each key in SelectQty.
  ''' </summary>
  Private Sub ioMtx_20_On_KeyDown(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_KeyDown
    If pVal.BeforeAction = False Then
      If pVal.ColUID = "SelectQty" Then SetItemEnabled()
    End If
  End Sub

  ''' <summary>
  ''' Clicking a row changes the selection that the Select button depends on.
  ''' </summary>
  Private Sub ioMtx_20_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Pressed
    If pVal.BeforeAction = False Then SetItemEnabled()
  End Sub

  ''' <summary>
  ''' Checks run in the before-action pass. An exception thrown here leaves before SetLineData, so
  ''' the rejected value is not written back to the row.
  ''' </summary>
  Private Sub ioMtx_20_On_Validate(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Validate
    If pVal.BeforeAction = True Then
      '分配数量不能大于可用数量
      '分配数量不能大于（可用数量-已分配数量）
      Dim ldcQuantity As Decimal
      Dim ldcQuantity2 As Decimal
      Dim ldcUOMValue As Decimal

      ' SelectQty and SelectQty2 are kept in step through Uom2Rate. Editing either one
      ' recalculates the other.
      If pVal.ColUID = "SelectQty" Then
        ' Matrix rows are numbered from 1 and table rows from 0. GetLineData then copies the
        ' edited matrix line into the table row at that offset.
        ioDt_AvaBatch.Rows.Offset = pVal.Row - 1
        ioMtx_20.GetLineData(pVal.Row)

        Dim ldcOpenQty As Decimal
        Dim ldcAllocQty As Decimal
        ' Text that cannot be parsed leaves 0, because TryParse sets the output to 0 on failure.
        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "OpenQty"), ldcOpenQty)
        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "SelectQty"), ldcQuantity)
        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "AllocQty"), ldcAllocQty)

        ' Example: with OpenQty 10, entering 11 fails here.
        If ldcQuantity > ldcOpenQty Then Throw New UIException("B3", "B3S031", "批次 %0 分配数量不能大于可用数量！", {GetValueStr(ioDt_AvaBatch, "DistNumber")})
        ' With OpenQty 10 and AllocQty 3, entering 8 passes the first check but fails this one,
        ' because 8 > 10 - 3.
        If ldcQuantity > ldcOpenQty - ldcAllocQty Then Throw New UIException("B3", "B3S031", "批次 %0 中有 %1 已经被另一个销售订单占用，不能分配！", {GetValueStr(ioDt_AvaBatch, "DistNumber"), ldcAllocQty.ToString()})

        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "Uom2Rate"), ldcUOMValue)

        ' A missing or zero Uom2Rate gives a SelectQty2 of 0 instead of dividing by zero. For
        ' SelectQty 12 and a rate of 4, SelectQty2 becomes 3.
        If ldcUOMValue = 0 Then
          ldcQuantity2 = 0
        Else
          ldcQuantity2 = ldcQuantity / ldcUOMValue
        End If

        ioDt_AvaBatch.SetValue("SelectQty2", ldcQuantity2.ToString())

        ioMtx_20.SetLineData(pVal.Row)
      ElseIf pVal.ColUID = "SelectQty2" Then
        ioDt_AvaBatch.Rows.Offset = pVal.Row - 1
        ioMtx_20.GetLineData(pVal.Row)

        Dim ldcOpenQty As Decimal
        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "OpenQty"), ldcOpenQty)

        Dim ldcQuantity1 As Decimal
        Dim ldcAllocQty As Decimal
        Dim ldcUomRate As Decimal
        Dim ldcQuantity2Current As Decimal
        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "SelectQty2"), ldcQuantity2Current)
        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "AllocQty"), ldcAllocQty)
        Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "Uom2Rate"), ldcUomRate)

        ldcQuantity1 = ldcQuantity2Current * ldcUomRate

        If ldcQuantity1 > ldcOpenQty Then Throw New UIException("B3", "B3S031", "批次 %0 分配数量不能大于可用数量！", {GetValueStr(ioDt_AvaBatch, "DistNumber")})
        If ldcQuantity1 > ldcOpenQty - ldcAllocQty Then Throw New UIException("B3", "B3S031", "批次 %0 中有 %1 已经被另一个销售订单占用，不能分配！", {GetValueStr(ioDt_AvaBatch, "DistNumber"), ldcAllocQty.ToString})

        ' Writes the converted quantity to the table row, then SetLineData shows it in the matrix.
        ioDt_AvaBatch.SetValue("SelectQty", ldcQuantity1.ToString)
        ioMtx_20.SetLineData(pVal.Row)
      End If
    End If
  End Sub

#End Region

#Region "已选批次信息矩阵"
  ''' <summary>
  ''' A click in the picked list changes whether UnSelect should be enabled.
  ''' </summary>
  Private Sub ioMtx_30_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_Pressed
    If pVal.BeforeAction = False Then
      SetItemEnabled()
    End If
  End Sub

  Private Sub ioMtx_30_On_DoubleClick(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_DoubleClick
    If pVal.BeforeAction = False Then
      '所点击列为分配仓位
      If pVal.ColUID = "BinAlloc" Then
        ' Before bin allocation for a picked batch, the shown picks of the active line are saved
        ' into BtchResult.
        SaveSelectedBatch(ioMtx_10.ActiveRow)
      End If
    End If
  End Sub

#End Region

  ''' <summary>
  ''' Describes Mtx_30 and BinResult as a line source for bin allocation, with each picked batch row
  ''' acting as a line.
  ''' </summary>
  Private Sub RegFormForBatchOrBinSelect()
    Dim loIL As New ItemLocation
    loIL.RegKey = MyForm.UniqueID
    ' A NewBtchBin registration leads to NewBin; every other operation type leads to EditBin.
    loIL.FormOpType = IIf(ioItemLocation.FormOpType = B3_FormOpType.NewBtchBin, B3_FormOpType.NewBin, B3_FormOpType.EditBin)
    loIL.FatherFormUid = MyForm.UniqueID
    ' Passes on the caller's object type unchanged.
    loIL.FatherFormObjType = ioItemLocation.FatherFormObjType

    ' Column IDs name columns of this form's picked-batch matrix, including BinAlloc, which
    ' SetItemEnabled shows only for bin-managed lines.
    loIL.MatrixUid = "Mtx_30"
    loIL.LineIdColUid = "ItemLine"
    loIL.ItemCodeColUid = "ItemCode"
    loIL.ItemVerColUid = "ItemVer"
    loIL.LocCodeColUid = "LocCode"
    loIL.QuantityColUid = "SelectQty"
    loIL.DistNumberColUid = "DistNumber"
    loIL.BinAllocColUid = "BinAlloc"
    loIL.BsTypeColUid = "BaseType"
    loIL.BsEntryColUid = "BaseEntry"
    loIL.BsLineColUid = "BaseLine"

    loIL.BinLocation = New BinLocation
    loIL.BinLocation.DtBinUid = "BinResult"
    ' Bin rows created through this registration are typed Batch, which is the type that OK writes
    ' back and CheckAndSetFormParams reads.
    loIL.BinLocation.ObjType = B3_SnBObjType.Batch
    loIL.BinLocation.ItemLineColUid = "ItemLine"
    loIL.BinLocation.ObjTypeColUid = "ObjType"
    loIL.BinLocation.BinEntryUid = "BinEntry"
    loIL.BinLocation.BinCodeUid = "BinCode"
    loIL.BinLocation.QuantityColUid = "SelectQty"
    loIL.BinLocation.DistNumberColUid = "DistNumber"
    loIL.BinLocation.ItemCodeColUid = "ItemCode"
    loIL.BinLocation.ItemVerColUid = "ItemVer"
    loIL.BinLocation.LocCodeColUid = "LocCode"

    ' The registration goes to this form's own InvokeMethod under the name B3_RegForBatchOrBin.
    MyForm.InvokeMethod("B3_RegForBatchOrBin", {loIL})
  End Sub

#Region "检查传入参数，设置是否只读状态"
  ''' <summary>
  ''' Loads the registration and resolves the caller's sources, then rebuilds BinResult and
  ''' BtchResult from the caller's current batch and bin rows. Caller rows whose stored item,
  ''' version or location no longer match their document line are deleted from the caller's source
  ''' along the way.
  ''' </summary>
  Private Sub CheckAndSetFormParams()
    Dim liRow As Integer
    Dim lsItemCode As String
    Dim lsItemVer As String
    Dim lsObjType As String
    Dim lsLocCode As String
    Dim lsDistNumber As String
    Dim lsColumnName As String
    Dim lsType As String
    Dim ldcQty As Decimal
    Dim ldcQuantity2 As Decimal
    Dim ldcBinAlloc As Decimal
    Dim lsSql As String
    Dim lsInsertStr_DBDS As String
    Dim totalInsert_DBDS As String
    Dim liBinEntry As Integer
    Dim liBsEntry As Integer
    Dim liBsLine As Integer
    Dim liItemLine As Integer
    Dim lsKey As String

    '用于存储某个行和批次上面可用的分配数量，注意不是某个行上现在已选分配数量，ItemLine + "," + DistNumber
    Dim loSlBinAlloc As New SortedList(Of String, Decimal)


    ' The form cannot run without an ItemLocation parameter, so its absence stops creation with a
    ' UIException.
    If MyForm.Params.Contains("ItemLocation") Then
      ioItemLocation = MyForm.Params("ItemLocation").Value
    Else
      Throw New UIException("B3", "B3S031", "缺少注册信息！", Nothing)
    End If

    ' The caller is found by the UID stored in the registration, not by whichever form was active.
    ioForm_Father = MyApplication.Forms(ioItemLocation.FatherFormUid)


    ' All later line lookups read this matrix by visual row, from 1 to VisualRowCount.
    ioMtx_ItemDetail = ioForm_Father.Items(ioItemLocation.MatrixUid).Specific

    '检查注册窗体是否只读
    ibFormReadOnly = False
    ' No answer, or any non-Boolean result, keeps the form editable.
    Dim loResult As Object = ioForm_Father.InvokeMethod("B3_IsBtchBinReadOnly", Nothing)
    If loResult IsNot Nothing AndAlso ibFormReadOnly.GetType Is loResult.GetType Then
      ibFormReadOnly = CBool(loResult)
    End If

    ' Only one of each source pair is set, and the DbDtMethods calls receive both, with the unused
    ' one as Nothing.
    If ioItemLocation.BatchLocation.DataSourceType = B3_DataSourceType.DBDataSource Then
      'ioForm_Father.DataSources.DBDataSources的时候ioForm_Father必须是底层表单，不然永远是空
      ioDbds_Batch = ioForm_Father.DataSources.DBDataSources(ioItemLocation.BatchLocation.DbdsBatchUid)
      ioDt_Batch = Nothing
    Else
      ioDbds_Batch = Nothing
      ' DataTable mode: the table is looked up by DtBatchUid, while DbdsBatchUid is used only in
      ' DBDataSource mode.
      ioDt_Batch = ioForm_Father.DataSources.DataTables(ioItemLocation.BatchLocation.DtBatchUid)
    End If

    If ioItemLocation.BinLocation.DataSourceType = B3_DataSourceType.DBDataSource Then
      ioDbds_Bin = ioForm_Father.DataSources.DBDataSources(ioItemLocation.BinLocation.DbdsBinUid)
      ioDt_Bin = Nothing
    Else
      ioDbds_Bin = Nothing
      ioDt_Bin = ioForm_Father.DataSources.DataTables(ioItemLocation.BinLocation.DtBinUid)
    End If

    '创建的时候是从无到有，但修改的时候，需要加载已有批次仓位信息
    ioDt_BinResult.Rows.Clear()

    ' Collects one Row element per kept bin row and sends them all to the database procedure as a
    ' single string.
    totalInsert_DBDS = String.Empty
    ' Placeholders are filled with String.Format: {0} to {2} come from the caller's line, {3} to
    ' {6} from the bin row, {7} to {9} are base-document fields and {10} is the object type.
    lsInsertStr_DBDS = "<Row><ItemCode>{0}</ItemCode><ItemVer>{1}</ItemVer><LocCode>{2}</LocCode><ItemLine>{3}</ItemLine><DistNumber>{4}</DistNumber><BinEntry>{5}</BinEntry><SelectQty>{6}</SelectQty><BaseType>{7}</BaseType><BaseEntry>{8}</BaseEntry><BaseLine>{9}</BaseLine><ObjType>{10}</ObjType></Row>" & vbCrLf

    ' Walks backwards because RemoveRecord may delete the current row. Going from last to first
    ' keeps the indexes of rows not yet visited unchanged; with three rows, removing row 2 leaves
    ' rows 0 and 1 in place.
    For liRow = DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) - 1 To 0 Step -1
      lsObjType = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, liRow)

      ' Only bin rows typed Batch are read here, matching what OK writes back.
      If lsObjType = B3_SnBObjType.Batch Then
        ' Quantity, line and bin entry that do not parse become 0.
        Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, liRow), ldcQty)
        Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, liRow), liItemLine)
        Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, liRow), liBinEntry)
        lsDistNumber = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, liRow)

        ' Visual rows of the caller's matrix start at 1.
        Dim liItemDetailRow As Integer = 1
        lsItemCode = String.Empty
        lsItemVer = String.Empty
        lsLocCode = String.Empty
        lsType = String.Empty
        While liItemDetailRow <= ioMtx_ItemDetail.VisualRowCount
          '根据处理的行的主键LineId相同，用GetValue取行主键
          If liItemLine.ToString = ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liItemDetailRow) Then
            ' The first caller row whose LineId text equals the bin row's ItemLine supplies item
            ' code, version and location.
            lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liItemDetailRow)
            lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, liItemDetailRow)
            ' An empty version becomes "0", the same default used in GenItemDetailSql and
            ' LoadAvailableBatch, so comparisons and procedure inputs agree.
            lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
            lsLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liItemDetailRow)
            ' Applied only when the caller's bin source has its own item code column. A row whose
            ' stored item code, version or location differs from the line's current values is
            ' deleted from the caller's source and left out.
            If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) _
              AndAlso ((lsItemCode <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, liRow) OrElse lsItemVer <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, liRow)) _
              OrElse (lsLocCode <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, liRow))) Then
              DbDtMethods.RemoveRecord(ioDbds_Bin, ioDt_Bin, liRow)
              GoTo GoNext
            End If

            ' A fixed BsType in the registration takes precedence over reading the type from
            ' BsTypeColUid. When neither is set, type, entry and line are empty or 0.
            If String.IsNullOrEmpty(ioItemLocation.BsType) = False OrElse String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) = False Then
              If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                lsType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, liItemDetailRow)
              Else
                lsType = ioItemLocation.BsType
              End If
              Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, liItemDetailRow), liBsEntry)
              If String.IsNullOrEmpty(ioItemLocation.BsLineColUid) = False Then
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, liItemDetailRow), liBsLine)
              Else
                liBsLine = 0
              End If
            Else
              lsType = String.Empty
              liBsEntry = 0
              liBsLine = 0
            End If
            ' Only the first matching line is used.
            Exit While
          End If
          liItemDetailRow += 1
        End While

        ' A bin row whose ItemLine matches no caller line leaves lsItemCode empty and is not sent.
        If String.IsNullOrEmpty(lsItemCode) = False Then
          totalInsert_DBDS &= String.Format(lsInsertStr_DBDS, lsItemCode, lsItemVer, lsLocCode, liItemLine.ToString(), lsDistNumber, liBinEntry.ToString(), ldcQty.ToString(), lsType, liBsEntry.ToString(), liBsLine.ToString(), lsObjType)
          ' The key "ItemLine,DistNumber", such as "3,B01", sums the bin quantities per line and
          ' batch. Two bin rows of 5 and 2 give 7, which later becomes that batch's BinAlloc.
          lsKey = liItemLine.ToString() & "," & lsDistNumber
          If loSlBinAlloc.ContainsKey(lsKey) Then
            loSlBinAlloc(lsKey) += ldcQty
          Else
            loSlBinAlloc.Add(lsKey, ldcQty)
          End If
        End If
      End If
' Jump target for rows deleted above, so they skip the XML and the allocation totals.
GoNext:
    Next
    '发送执行
    lsSql = String.Format("exec B3_BtchBin_GetSelectedBinDtlForSelect '{0}'", EscapeSql(totalInsert_DBDS))

    ' The procedure returns the bin rows that fill BinResult.
    ioDt_BinResult.ExecuteQuery(lsSql)
    ' An empty result is cleared so later loops over Rows.Count see zero rows.
    If ioDt_BinResult.IsEmpty Then ioDt_BinResult.Rows.Clear()

    ' BtchResult is rebuilt from scratch on each load.
    ioDt_BtchResult.Rows.Clear()
    ' For NewBtchBin the caller's batch rows are copied straight into BtchResult. For every other
    ' operation type they are sent to a procedure that returns the rows to show.
    If ioItemLocation.FormOpType = B3_FormOpType.NewBtchBin Then
      For liRow = DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch) - 1 To 0 Step -1
        lsObjType = DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ObjTypeColUid, liRow)

        ' As with bins, only rows typed Batch are taken.
        If lsObjType = B3_SnBObjType.Batch Then
          Integer.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemLineColUid, liRow), liItemLine)
          lsDistNumber = DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.DistNumberColUid, liRow)

          Dim liItemDetailRow As Integer = 1
          lsItemCode = String.Empty
          lsItemVer = String.Empty
          lsLocCode = String.Empty
          lsType = String.Empty
          ' The scan continues after a match, so a later caller row with the same LineId would
          ' replace the values. A batch row whose ItemLine matches no line is still added, with
          ' empty item code, version and location.
          While liItemDetailRow <= ioMtx_ItemDetail.VisualRowCount
            '根据处理的行的主键LineId相同，用GetValue取行主键
            If liItemLine.ToString = ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liItemDetailRow) Then
              lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liItemDetailRow)
              lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, liItemDetailRow)
              lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
              lsLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liItemDetailRow)
              '处理离开卡物料行，剩下的都是不用处理的 
              If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.ItemCodeColUid) _
                AndAlso ((lsItemCode <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemCodeColUid, liRow) OrElse lsItemVer <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemVerColUid, liRow)) _
                OrElse (lsLocCode <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocCodeColUid, liRow))) Then
                DbDtMethods.RemoveRecord(ioDbds_Batch, ioDt_Batch, liRow)
                GoTo GoNext_Batch
              End If

              If String.IsNullOrEmpty(ioItemLocation.BsType) = False OrElse String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) = False Then
                If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                  lsType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, liItemDetailRow)
                Else
                  lsType = ioItemLocation.BsType
                End If
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, liItemDetailRow), liBsEntry)
                If String.IsNullOrEmpty(ioItemLocation.BsLineColUid) = False Then
                  Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, liItemDetailRow), liBsLine)
                Else
                  liBsLine = 0
                End If
              Else
                lsType = String.Empty
                liBsEntry = 0
                liBsLine = 0
              End If
            End If
            liItemDetailRow += 1
          End While

          ' Appends one row; the SetValue calls without a row index then write into it.
          ioDt_BtchResult.Rows.Add(1, True)

          ioDt_BtchResult.SetValue("ItemLine", liItemLine.ToString())
          ioDt_BtchResult.SetValue("DistNumber", lsDistNumber)
          ' SelectQty is copied as text from the caller's quantity column without parsing.
          ioDt_BtchResult.SetValue("SelectQty", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.QuantityColUid, liRow))
          ' BinAlloc is the bin quantity already allocated to this line and batch, taken from
          ' loSlBinAlloc; it is 0 when no bin row exists.
          lsKey = liItemLine.ToString & "," & lsDistNumber
          If loSlBinAlloc.ContainsKey(lsKey) Then
            ldcBinAlloc = loSlBinAlloc(lsKey)
          Else
            ldcBinAlloc = 0
          End If
          ioDt_BtchResult.SetValue("BinAlloc", ldcBinAlloc.ToString())
          ' Each optional field is copied only when the caller names a column for it.
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.Quantity2ColUid) = False Then ioDt_BtchResult.SetValue("SelectQty2", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.Quantity2ColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfSerialColUid) = False Then ioDt_BtchResult.SetValue("MnfSerial", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfSerialColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.LotNumberColUid) = False Then ioDt_BtchResult.SetValue("LotNumber", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LotNumberColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.StatusColUid) = False Then ioDt_BtchResult.SetValue("Status", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.StatusColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.ExpDateColUid) = False Then ioDt_BtchResult.SetValue("ExpDate", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ExpDateColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfDateColUid) = False Then ioDt_BtchResult.SetValue("MnfDate", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfDateColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.InDateColUid) = False Then ioDt_BtchResult.SetValue("InDate", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.InDateColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.LocationColUid) = False Then ioDt_BtchResult.SetValue("Location", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocationColUid, liRow))
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.NotesColUid) = False Then ioDt_BtchResult.SetValue("Notes", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.NotesColUid, liRow))
          ioDt_BtchResult.SetValue("ItemCode", lsItemCode)
          ioDt_BtchResult.SetValue("ItemVer", lsItemVer)
          ioDt_BtchResult.SetValue("LocCode", lsLocCode)
          ioDt_BtchResult.SetValue("BaseType", lsType)
          ioDt_BtchResult.SetValue("BaseEntry", liBsEntry.ToString())
          ioDt_BtchResult.SetValue("BaseLine", liBsLine.ToString())

          ' Copies each BtchResult U_ column that the caller's batch source also has.
          For liCol As Integer = 0 To ioDt_BtchResult.Columns.Count - 1
            lsColumnName = ioDt_BtchResult.Columns(liCol).Name
            If lsColumnName.StartsWith("U_") AndAlso DbDtMethods.FieldExists(ioDbds_Batch, ioDt_Batch, lsColumnName) Then
              ioDt_BtchResult.SetValue(lsColumnName, DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, lsColumnName, liRow))
            End If
          Next
        End If
' Jump target for deleted batch rows, which are left out of BtchResult.
GoNext_Batch:
      Next
    Else
      totalInsert_DBDS = String.Empty
      ' This template also carries SelectQty2 and BinAlloc, so the procedure receives the caller's
      ' quantities along with the already-allocated bin totals.
      lsInsertStr_DBDS = "<Row><ItemCode>{0}</ItemCode><ItemVer>{1}</ItemVer><LocCode>{2}</LocCode><ItemLine>{3}</ItemLine><DistNumber>{4}</DistNumber><SelectQty>{5}</SelectQty><SelectQty2>{6}</SelectQty2><BinAlloc>{7}</BinAlloc><BaseType>{8}</BaseType><BaseEntry>{9}</BaseEntry><BaseLine>{10}</BaseLine><ObjType>{11}</ObjType></Row>" & vbCrLf

      ' Backwards for the same reason as the bin loop: rows may be deleted while it runs.
      For liRow = DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch) - 1 To 0 Step -1
        lsObjType = DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ObjTypeColUid, liRow)

        If lsObjType = B3_SnBObjType.Batch Then
          Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.QuantityColUid, liRow), ldcQty)
          ' Without a second-quantity column, ldcQuantity2 keeps its starting value of 0 and 0 is
          ' sent.
          If String.IsNullOrEmpty(ioItemLocation.BatchLocation.Quantity2ColUid) = False Then Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.Quantity2ColUid, liRow), ldcQuantity2)
          Integer.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemLineColUid, liRow), liItemLine)
          lsDistNumber = DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.DistNumberColUid, liRow)

          Dim liItemDetailRow As Integer = 1
          lsItemCode = String.Empty
          lsItemVer = String.Empty
          lsLocCode = String.Empty
          lsType = String.Empty
          While liItemDetailRow <= ioMtx_ItemDetail.VisualRowCount
            '根据处理的行的主键LineId相同，用GetValue取行主键
            If liItemLine.ToString = ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liItemDetailRow) Then
              lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liItemDetailRow)
              lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, liItemDetailRow)
              lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
              lsLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liItemDetailRow)

              '处理离开卡物料行，剩下的都是不用处理的 
              If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.ItemCodeColUid) _
              AndAlso ((lsItemCode <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemCodeColUid, liRow) OrElse lsItemVer <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemVerColUid, liRow)) _
              OrElse (lsLocCode <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocCodeColUid, liRow))) Then
                DbDtMethods.RemoveRecord(ioDbds_Batch, ioDt_Batch, liRow)
                GoTo GoNext_Batch2
              End If

              If String.IsNullOrEmpty(ioItemLocation.BsType) = False OrElse String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) = False Then
                If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                  lsType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, liItemDetailRow)
                Else
                  lsType = ioItemLocation.BsType
                End If
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, liItemDetailRow), liBsEntry)
                If String.IsNullOrEmpty(ioItemLocation.BsLineColUid) = False Then
                  Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, liItemDetailRow), liBsLine)
                Else
                  liBsLine = 0
                End If
              Else
                lsType = String.Empty
                liBsEntry = 0
                liBsLine = 0
              End If
              Exit While
            End If
            liItemDetailRow += 1
          End While

          ' Only rows matched to a caller line are sent; the others are neither sent nor deleted.
          If String.IsNullOrEmpty(lsItemCode) = False Then
            lsKey = liItemLine.ToString & "," & lsDistNumber
            If loSlBinAlloc.ContainsKey(lsKey) Then
              ldcBinAlloc = loSlBinAlloc(lsKey)
            Else
              ldcBinAlloc = 0
            End If
            ' Placeholders {5} to {7} carry the picked quantity, second quantity and bin total for
            ' this line and batch.
            totalInsert_DBDS &= String.Format(lsInsertStr_DBDS, lsItemCode, lsItemVer, lsLocCode, liItemLine.ToString(), lsDistNumber, ldcQty.ToString(), ldcQuantity2.ToString, ldcBinAlloc.ToString(), lsType, liBsEntry.ToString(), liBsLine.ToString(), lsObjType)
          End If
        End If
GoNext_Batch2:
      Next

      ' The procedure's result set becomes BtchResult directly, with any detail columns it
      ' returns.
      lsSql = String.Format("exec B3_BtchBin_GetSelectedBatchDtlForSelect '{0}'", EscapeSql(totalInsert_DBDS))
      ioDt_BtchResult.ExecuteQuery(lsSql)
      If ioDt_BtchResult.IsEmpty Then ioDt_BtchResult.Rows.Clear()
    End If

    ' Collects the picked list's U_ columns, including those added at creation. SelectBatch uses
    ' this list to copy user fields from the available row into each new picked row.
    For liCol As Integer = 0 To ioDt_SelectBtch.Columns.Count - 1
      lsColumnName = ioDt_SelectBtch.Columns(liCol).Name
      If lsColumnName.StartsWith("U_") Then
        ioCUFDList.Add(lsColumnName)
      End If
    Next
  End Sub
#End Region

#Region "菜单按钮状态设置"
  ''' <summary>
  ''' Sets the form mode and the button and column states from the current selections. It is called
  ''' after every change that can affect them.
  ''' </summary>
  Private Sub SetItemEnabled()
    ' View mode for a read-only caller, OK mode otherwise. This also undoes any switch to update
    ' mode made by edits.
    If ibFormReadOnly = True Then
      MyForm.Mode = BoFormMode.fm_VIEW_MODE
    Else
      MyForm.Mode = BoFormMode.fm_OK_MODE
    End If

    ' The create-batch button appears only for the NewBtchBin operation type.
    ioBtn_CreateBtch.Item.Visible = ioItemLocation.FormOpType = B3_FormOpType.NewBtchBin

    ' Uses the first selected row of Mtx_10, not its active row. With no selected row, BinActivat
    ' is treated as "N".
    Dim liRow As Integer = ioMtx_10.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
    Dim lsBinActivate As String

    If liRow > 0 Then
      lsBinActivate = ioMtx_10.GetValue("BinActivat", liRow)
    Else
      lsBinActivate = "N"
    End If

    ' BinAlloc is shown only when the selected line has BinActivat "Y".
    ioMtx_30.Columns("BinAlloc").Visible = lsBinActivate = "Y"
    ' Once visible, BinAlloc gets no footer total.
    If lsBinActivate = "Y" Then
      ioMtx_30.Columns("BinAlloc").ColumnSetting.SumType = BoColumnSumType.st_None
    End If

    ' Both buttons depend on the matrix selections and are re-evaluated every time.
    SetBtnSelectEnabled()
    SetBtnUnSelectEnabled()
  End Sub
#End Region

#Region "获取物料消息"
  ''' <summary>
  ''' Fills Mtx_10 with one row per caller line that has an item and a positive quantity, with
  ''' figures returned by a database procedure.
  ''' </summary>
  Private Sub LoadItemDetail()
    Dim lsItemDetailSql As String

    ' The whole reload runs inside MyForm.FreezeForm.
    MyForm.FreezeForm(Sub()
                        ioDt_ItemDetail.Rows.Clear()
                        lsItemDetailSql = GenItemDetailSql()
                        ioDt_ItemDetail.ExecuteQuery(lsItemDetailSql)
                        ' An empty result is cleared so the matrix shows no rows.
                        If ioDt_ItemDetail.IsEmpty Then ioDt_ItemDetail.Rows.Clear()

                        ' Columns are rebound before LoadFromDataSource copies the query result
                        ' into the matrix.
                        ioMtx_10.Columns.ReBind()

                        ioMtx_10.LoadFromDataSource()
                        ioMtx_10.AutoResizeColumns()
                      End Sub)
  End Sub

  ''' <summary>
  ''' Builds the procedure call that returns the line rows for Mtx_10. It makes two passes: one over
  ''' the caller's batch rows to total what is already picked, and one over the caller's lines.
  ''' </summary>
  Private Function GenItemDetailSql() As String
    ' The ItemLine key maps to the summed batch quantity on that line.
    Dim loItemObjLine As New SortedList(Of Integer, Decimal)
    ' The ItemLine key maps to the number of batch rows on that line.
    Dim loItemObjLineCount As New SortedList(Of Integer, Integer)

    Dim ldcQty As Decimal
    Dim ldcNumPerMsr As Decimal
    Dim ldcObjQty As Decimal
    Dim liObjTotal As Integer
    Dim liItemLine As Integer
    Dim liBsEntry As Integer
    Dim liBsLine As Integer
    Dim lsItemVer As String
    Dim lsSql As String
    Dim lsBsType As String
    Dim lsInsertStr_DBDS As String
    Dim lsType As String

    ' Both sources are passed and only one is set. Rows of other object types are read but not
    ' counted.
    For liRow As Integer = 0 To DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch) - 1
      Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.QuantityColUid, liRow), ldcQty)
      Integer.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemLineColUid, liRow), liItemLine)
      lsType = DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ObjTypeColUid, liRow)

      If lsType = B3_SnBObjType.Batch Then
        If loItemObjLine.ContainsKey(liItemLine) Then
          loItemObjLine(liItemLine) += ldcQty
        Else
          loItemObjLine.Add(liItemLine, ldcQty)
        End If

        If loItemObjLineCount.ContainsKey(liItemLine) Then
          loItemObjLineCount(liItemLine) += 1
        Else
          loItemObjLineCount.Add(liItemLine, 1)
        End If
      End If
    Next

    ' One Row element per caller line, concatenated into a single string for the procedure.
    lsInsertStr_DBDS = "<Row><LineId>{0}</LineId>" & _
                       "<ItemCode>{1}</ItemCode>" & _
                       "<ItemVer>{2}</ItemVer>" & _
                       "<LocCode>{3}</LocCode>" & _
                       "<Quantity>{4}</Quantity>" & _
                       "<SelectQty>{5}</SelectQty>" & _
                       "<TotalObj>{6}</TotalObj>" & _
                       "<BaseType>{7}</BaseType>" & _
                       "<BaseEntry>{8}</BaseEntry>" & _
                       "<BaseLine>{9}</BaseLine></Row>" & vbCrLf

    lsSql = String.Empty

    For liRow As Integer = 1 To ioMtx_ItemDetail.VisualRowCount
      ' Caller rows with no item code are skipped.
      If String.IsNullOrEmpty(ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liRow)) = False Then
        Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRow), liItemLine)

        Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.QuantityColUid, liRow), ldcQty)
        ' Lines with zero, negative or unparsable quantity are skipped and never appear in Mtx_10.
        If ldcQty <= 0 Then Continue For
        ' When the registration names a pack-size column, the line quantity is multiplied by it,
        ' and a 0 or unparsable size counts as 1. For example, 5 at size 12 sends 60.
        If String.IsNullOrEmpty(ioItemLocation.NumPerMsrColUid) = False Then
          Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.NumPerMsrColUid, liRow), ldcNumPerMsr)
          ldcQty *= IIf(ldcNumPerMsr = 0, 1, ldcNumPerMsr)
        End If

        ' SelectQty in the XML is the quantity already picked on this line, and TotalObj the
        ' number of batch rows; both are 0 when the line has no batch rows.
        If loItemObjLine.ContainsKey(liItemLine) Then
          ldcObjQty = loItemObjLine(liItemLine)
        Else
          ldcObjQty = 0
        End If

        If loItemObjLineCount.ContainsKey(liItemLine) Then
          liObjTotal = loItemObjLineCount(liItemLine)
        Else
          liObjTotal = 0
        End If

        ' An empty version is sent as "0".
        lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, liRow)
        lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)

        ' The same base-document rule as in CheckAndSetFormParams: a fixed BsType first, then the
        ' BsTypeColUid column, otherwise empty with zeros.
        If String.IsNullOrEmpty(ioItemLocation.BsType) = False OrElse String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) = False Then
          If String.IsNullOrEmpty(ioItemLocation.BsType) Then
            lsBsType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, liRow)
          Else
            lsBsType = ioItemLocation.BsType
          End If
          Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, liRow), liBsEntry)
          If String.IsNullOrEmpty(ioItemLocation.BsLineColUid) = False Then
            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, liRow), liBsLine)
          Else
            liBsLine = 0
          End If
        Else
          lsBsType = String.Empty
          liBsEntry = 0
          liBsLine = 0
        End If

        ' LineId and ItemCode are sent as the matrix text, not as the parsed values.
        lsSql &= String.Format(lsInsertStr_DBDS, ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRow), _
                                                 ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liRow), _
                                                 lsItemVer, _
                                                 ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liRow), _
                                                 ldcQty.ToString(), _
                                                 ldcObjQty.ToString(), _
                                                 liObjTotal.ToString(), _
                                                 lsBsType, _
                                                 liBsEntry.ToString(), _
                                                 liBsLine.ToString() _
                                                 )
      End If
    Next

    ' Single quotes in the XML are doubled by EscapeSql before it is wrapped in the quoted
    ' argument.
    Return String.Format("exec B3_BtchBin_GetBatchItemDetailForSelect '{0}'", EscapeSql(lsSql))
  End Function
#End Region

#Region "保存已选批次"
  ''' <summary>
  ''' Replaces one line's picks in BtchResult with the current picked list. Callers pass the line
  ''' being left or the active line; a row of 0 or less, or a line number of 0 or less, changes
  ''' nothing.
  ''' </summary>
  Private Sub SaveSelectedBatch(ByVal liRow As Integer)
    Dim liItemLine As Integer

    If liRow <= 0 Then Return

    Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liItemLine)

    If liItemLine > 0 Then
      ' Deletes every BtchResult row of this line before the picked list is appended, so saving
      ' twice does not duplicate rows.
      ioDt_BtchResult.RemoveRecords("[ItemLine]=" & liItemLine.ToString())
      '将界面上的值刷新到底层的DataTable
      ioMtx_30.FlushToDataSource()
      ' Picks with a quantity of 0 or less are deleted from the picked table itself, not only from
      ' what is saved.
      ioDt_SelectBtch.RemoveRecords("[SelectQty] <= 0")

      ' Copies every remaining picked row, starting at row 0, into BtchResult.
      CopyFromEx(ioDt_BtchResult, ioDt_SelectBtch, 0, ioDt_SelectBtch.Rows.Count, True)
    End If
  End Sub
#End Region

#Region "加载已选批次"
  ''' <summary>
  ''' Rebuilds the picked table and the key index from the BtchResult rows of one line.
  ''' </summary>
  Private Sub LoadSelectedBatch(ByVal liRow As Integer)
    Dim liItemLine As Integer

    Dim lsKey As String
    Dim lsDistNumber As String

    ' Row 0 or less means no line is chosen, and the picked list is left as it was.
    If liRow <= 0 Then Return

    '在底层的DataTable上更新数据
    MyForm.FreezeForm(Sub()
                        ' A line number that cannot be parsed becomes 0, and the filter below then
                        ' finds no rows.
                        Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liItemLine)

                        ' The table and its key index are cleared together so that they always
                        ' describe the same rows.
                        ioDt_SelectBtch.Rows.Clear()
                        ioList_SelectedBatch.Clear()
                        ' SelectRecords returns the BtchResult row indexes of this line, in the
                        ' order they are kept.
                        Dim liBatch() As Integer = ioDt_BtchResult.SelectRecords("[ItemLine]=" & liItemLine.ToString())
                        For Each liRec As Integer In liBatch
                          '先拷贝批号信息，（如果已选择数量为0怎么处理）
                          CopyFromEx(ioDt_SelectBtch, ioDt_BtchResult, liRec, 1, True)
                          ' LineId is numbered from 1 in copy order. AutoSelectBatch clicks cells
                          ' in this column to select rows.
                          ioDt_SelectBtch.SetValue("LineId", ioDt_SelectBtch.Rows.Count - 1, ioDt_SelectBtch.Rows.Count.ToString())
                          lsDistNumber = GetValueStr(ioDt_BtchResult, "DistNumber", liRec)

                          '利用ioList_SelectBatch记录物料号，批次号（ItemLine,DistNumer），方便后续使用（插入，查找，更新，删除）
                          lsKey = liItemLine.ToString() & "," & lsDistNumber
                          ' The key "ItemLine,DistNumber" maps to the 0-based row in the picked
                          ' table. SortedList.Add throws on a repeated key, so BtchResult may hold
                          ' only one row per line and batch.
                          ioList_SelectedBatch.Add(lsKey, ioDt_SelectBtch.Rows.Count - 1)
                        Next

                        ' Loading the matrix and refreshing button states happen inside the same
                        ' freeze.
                        ioMtx_30.LoadFromDataSource()
                        SetItemEnabled()
                      End Sub)
  End Sub
#End Region

#Region "加载可用批次"
  ''' <summary>
  ''' Queries the available batches for one line, passing the procedure the quantities already
  ''' picked for the same item, batch and location on all lines.
  ''' </summary>
  Private Sub LoadAvailableBatch(ByVal liRow As Integer)
    If liRow <= 0 Then Return

    MyForm.FreezeForm(Sub()
                        Dim lsItemCode As String
                        Dim lsItemVer As String
                        Dim lsLocCode As String
                        Dim lsType As String
                        Dim lsKey As String
                        Dim lsDistNumber As String
                        Dim lsSql As String
                        Dim lsInsertStr As String
                        Dim lsBtchItemCode As String
                        Dim lsBtchLocCode As String
                        Dim liBsEntry As Integer
                        Dim liBsLine As Integer
                        Dim ldcQuantity As Decimal

                        ' The key "ItemCode,DistNumber,LocCode" maps to the total picked in
                        ' BtchResult.
                        Dim loSLCurrent As New SortedList(Of String, Decimal)
                        ' The same key maps to the first BtchResult row with that key, used to
                        ' read back the three parts.
                        Dim loSLBinDistIndex As New SortedList(Of String, Integer)

                        ' Item, version, location and base-document fields come from the chosen
                        ' Mtx_10 row.
                        lsItemCode = ioMtx_10.GetValue("ItemCode", liRow)
                        lsItemVer = ioMtx_10.GetValue("ItemVer", liRow)
                        lsLocCode = ioMtx_10.GetValue("LocCode", liRow)
                        lsType = ioMtx_10.GetValue("BaseType", liRow)
                        Integer.TryParse(ioMtx_10.GetValue("BaseEntry", liRow), liBsEntry)
                        Integer.TryParse(ioMtx_10.GetValue("BaseLine", liRow), liBsLine)

                        ' An empty version is sent as "0".
                        If String.IsNullOrEmpty(lsItemVer) Then lsItemVer = "0"
                        ioDt_AvaBatch.Rows.Clear()
                        ' Without both an item code and a location, the available list stays
                        ' empty.
                        If String.IsNullOrEmpty(lsItemCode) = False AndAlso String.IsNullOrEmpty(lsLocCode) = False Then
                          lsSql = String.Empty
                          lsInsertStr = "<Row><ItemCode>{0}</ItemCode><DistNumber>{1}</DistNumber><LocCode>{2}</LocCode><SelectQty>{3}</SelectQty></Row>" & vbCrLf
                          ' Totals BtchResult across every line, including this line's own saved
                          ' picks. That is why the row-change handler saves first.
                          For liRec As Integer = 0 To ioDt_BtchResult.Rows.Count - 1
                            lsBtchItemCode = GetValueStr(ioDt_BtchResult, "ItemCode", liRec)
                            lsDistNumber = GetValueStr(ioDt_BtchResult, "DistNumber", liRec)
                            lsBtchLocCode = GetValueStr(ioDt_BtchResult, "LocCode", liRec)

                            Decimal.TryParse(GetValueStr(ioDt_BtchResult, "SelectQty", liRec), ldcQuantity)

                            lsKey = lsBtchItemCode & "," & lsDistNumber & "," & lsBtchLocCode

                            '统计已选数量
                            If loSLCurrent.ContainsKey(lsKey) Then
                              loSLCurrent(lsKey) += ldcQuantity
                            Else
                              loSLCurrent.Add(lsKey, ldcQuantity)
                              ' Only the first row index is kept; later rows with the same key
                              ' only add to the total.
                              loSLBinDistIndex.Add(lsKey, liRec)
                            End If
                          Next

                          ' Emits one Row per key, in the sorted key order of the SortedList.
                          For Each loKvp As KeyValuePair(Of String, Decimal) In loSLCurrent
                            lsKey = loKvp.Key
                            lsBtchItemCode = GetValueStr(ioDt_BtchResult, "ItemCode", loSLBinDistIndex(lsKey))
                            lsDistNumber = GetValueStr(ioDt_BtchResult, "DistNumber", loSLBinDistIndex(lsKey))
                            lsBtchLocCode = GetValueStr(ioDt_BtchResult, "LocCode", loSLBinDistIndex(lsKey))
                            lsSql &= String.Format(lsInsertStr, lsBtchItemCode, lsDistNumber, lsBtchLocCode, loKvp.Value.ToString())
                          Next

                          ' The eight arguments are item, version, location, base type, base
                          ' entry, base line, caller object type and the picked-totals XML. Text
                          ' arguments other than the object type go through EscapeSql.
                          lsInsertStr = String.Format("exec B3_BtchBin_GetAvailableBatchDtl '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}'", EscapeSql(lsItemCode), EscapeSql(lsItemVer), EscapeSql(lsLocCode), EscapeSql(lsType), liBsEntry.ToString(), liBsLine.ToString(), ioItemLocation.FatherFormObjType, EscapeSql(lsSql))
                          ioDt_AvaBatch.ExecuteQuery(lsInsertStr)

                          ' An empty result is cleared so the matrix shows no rows.
                          If ioDt_AvaBatch.IsEmpty Then ioDt_AvaBatch.Rows.Clear()
                        End If

                        ' Columns are rebound before LoadFromDataSource copies the query result
                        ' into the matrix.
                        ioMtx_20.Columns.ReBind()

                        ioMtx_20.LoadFromDataSource()
                      End Sub)
  End Sub
#End Region

  ''' <summary>
  ''' Enables Select only if at least one selected row of the available list holds a positive
  ''' SelectQty as displayed.
  ''' </summary>
  Private Sub SetBtnSelectEnabled()

    Dim lblnEnabled As Boolean = False
    ' GetNextSelectedRow with 0 returns the first selected row, and a value of 0 or less ends the
    ' walk.
    Dim liRow As Integer = ioMtx_20.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
    Dim ldcQuantity As Decimal

    While liRow > 0
      Decimal.TryParse(ioMtx_20.GetValue("SelectQty", liRow), ldcQuantity)
      If ldcQuantity > 0 Then
        lblnEnabled = True
        Exit While
      End If
      liRow = ioMtx_20.GetNextSelectedRow(liRow, BoOrderType.ot_RowOrder)
    End While

    ' Uses the item's auto-managed editable attribute to turn the button on or off.
    If lblnEnabled Then
      ioBtn_Select.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
    Else
      ioBtn_Select.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_False)
    End If
  End Sub

  ''' <summary>
  ''' Enables UnSelect when any row of the picked list is selected.
  ''' </summary>
  Private Sub SetBtnUnSelectEnabled()
    Dim liRow As Integer = ioMtx_30.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)

    If liRow > 0 Then
      ioBtn_UnSelect.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
    Else
      ioBtn_UnSelect.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_False)
    End If
  End Sub

  ''' <summary>
  ''' 选择批次
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub SelectBatch()
    ' ldcQuantity and ldcQuantity2 hold the running totals of a batch that is already picked.
    Dim liRowSel As Integer
    Dim ldcQuantity As Decimal
    Dim ldcQuantity2 As Decimal

    Dim lsKey As String
    Dim lsDistNumber As String
    Dim lsItemCode As String
    Dim lsLocCode As String
    Dim lsBinActivate As String
    Dim liItemLine As Integer

    Dim ldcSelectQty As Decimal
    Dim ldcSelectQty2 As Decimal

    ' Offsets of available rows whose OpenQty reaches exactly 0. They are removed after the loop
    ' so that offsets stay valid during it.
    Dim loRedundantRow As List(Of Integer)
    Dim ldcOpen As Decimal

    Dim ldcDocQuan As Decimal
    Dim liLEnd As Integer

    Dim ldcUOMValue As Decimal
    Dim ldcTotal As Decimal

    Dim lsColumnName As String

    ' Created outside the lambda, which captures it.
    loRedundantRow = New List(Of Integer)

    MyForm.FreezeForm(Sub()
                        ' Reads the active line from ItemDetail; its offset is the matrix row
                        ' minus 1.
                        ioDt_ItemDetail.Rows.Offset = ioMtx_10.ActiveRow - 1
                        Decimal.TryParse(GetValueStr(ioDt_ItemDetail, "DocQuan"), ldcDocQuan)

                        lsBinActivate = GetValueStr(ioDt_ItemDetail, "BinActivat")
                        lsItemCode = GetValueStr(ioDt_ItemDetail, "ItemCode")
                        lsLocCode = GetValueStr(ioDt_ItemDetail, "LocCode")

                        '选择完数据之后
                        Integer.TryParse(GetValueStr(ioDt_ItemDetail, "ItemLine"), liItemLine)

                        ' ldcTotal starts as the quantity already in the picked table, so new
                        ' picks are capped against the line's remaining need.
                        ldcTotal = 0
                        For liSelRow As Integer = 0 To ioDt_SelectBtch.Rows.Count - 1
                          ioDt_SelectBtch.Rows.Offset = liSelRow

                          Decimal.TryParse(GetValueStr(ioDt_SelectBtch, "SelectQty"), ldcSelectQty)
                          ldcTotal += ldcSelectQty
                        Next

                        ' Pulls the quantities typed in the available list into AvaBatch before
                        ' they are read.
                        ioMtx_20.FlushToDataSource()
                        ' Walks the selected available rows in row order.
                        liRowSel = ioMtx_20.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
                        ' Remembers the first selected row for the reselection after the reload.
                        liLEnd = liRowSel

                        While liRowSel > 0
                          ioDt_AvaBatch.Rows.Offset = liRowSel - 1
                          '获取已选的默认数量
                          Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "SelectQty"), ldcSelectQty)
                          ' The available row's Uom2Rate converts each pick into the second
                          ' quantity.
                          Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "Uom2Rate"), ldcUOMValue)
                          ' Caps the pick at the line's remaining need. With DocQuan 10, 6 already
                          ' picked and 7 entered, only 4 is taken; with 10 already picked, the
                          ' result is 0 and the row is skipped.
                          If ldcTotal + ldcSelectQty > ldcDocQuan Then
                            ldcSelectQty = ldcDocQuan - ldcTotal
                          End If

                          ' A pick of 0 or less is not recorded, and the row's SelectQty is reset
                          ' to 0.
                          If ldcSelectQty > 0 Then
                            lsDistNumber = GetValueStr(ioDt_AvaBatch, "DistNumber")

                            lsKey = liItemLine.ToString() & "," & lsDistNumber
                            ' A zero rate gives a second quantity of 0. For example, 12 at rate 4
                            ' gives 3.
                            If ldcUOMValue = 0 Then
                              ldcSelectQty2 = 0
                            Else
                              ldcSelectQty2 = ldcSelectQty / ldcUOMValue
                            End If

                            ' A batch already picked for this line is increased in its existing
                            ' row instead of getting a second row, which keeps the key index
                            ' unique.
                            If ioList_SelectedBatch.ContainsKey(lsKey) Then
                              '更新批次信息
                              ioDt_SelectBtch.Rows.Offset = ioList_SelectedBatch.Item(lsKey)
                              ' Both quantities are added to the stored ones, so two picks of 4
                              ' and 3 of the same batch give 7.
                              Decimal.TryParse(GetValueStr(ioDt_SelectBtch, "SelectQty"), ldcQuantity)
                              Decimal.TryParse(GetValueStr(ioDt_SelectBtch, "SelectQty2"), ldcQuantity2)
                              ldcQuantity += ldcSelectQty
                              ldcQuantity2 += ldcSelectQty2
                              ioDt_SelectBtch.SetValue("SelectQty", ldcQuantity.ToString())
                              ioDt_SelectBtch.SetValue("SelectQty2", ldcQuantity2.ToString())
                            Else
                              '创建批次信息
                              ioDt_SelectBtch.Rows.Add(1, True)

                              ' A new picked row copies the batch details from the available row.
                              ioDt_SelectBtch.SetValue("ItemLine", liItemLine.ToString)
                              ioDt_SelectBtch.SetValue("DistNumber", GetValueStr(ioDt_AvaBatch, "DistNumber"))
                              ioDt_SelectBtch.SetValue("SelectQty", ldcSelectQty.ToString())
                              ioDt_SelectBtch.SetValue("SelectQty2", ldcSelectQty2.ToString())
                              ioDt_SelectBtch.SetValue("OnHand", GetValueStr(ioDt_AvaBatch, "OnHand"))
                              ioDt_SelectBtch.SetValue("MnfSerial", GetValueStr(ioDt_AvaBatch, "MnfSerial"))
                              ioDt_SelectBtch.SetValue("LotNumber", GetValueStr(ioDt_AvaBatch, "LotNumber"))
                              ioDt_SelectBtch.SetValue("ExpDate", GetValueStr(ioDt_AvaBatch, "ExpDate"))
                              ioDt_SelectBtch.SetValue("MnfDate", GetValueStr(ioDt_AvaBatch, "MnfDate"))
                              ioDt_SelectBtch.SetValue("InDate", GetValueStr(ioDt_AvaBatch, "InDate"))
                              ioDt_SelectBtch.SetValue("Location", GetValueStr(ioDt_AvaBatch, "Location"))
                              ioDt_SelectBtch.SetValue("Notes", GetValueStr(ioDt_AvaBatch, "Notes"))
                              ioDt_SelectBtch.SetValue("CreateDate", GetValueStr(ioDt_AvaBatch, "CreateDate"))
                              ioDt_SelectBtch.SetValue("Status", GetValueStr(ioDt_AvaBatch, "Status"))
                              ioDt_SelectBtch.SetValue("SysNumber", GetValueStr(ioDt_AvaBatch, "SysNumber"))
                              ioDt_SelectBtch.SetValue("AbsEntry", GetValueStr(ioDt_AvaBatch, "AbsEntry"))
                              ioDt_SelectBtch.SetValue("ItemVer", GetValueStr(ioDt_AvaBatch, "ItemVer"))
                              '访问物料消息信息并设置相应的列，这个必须是在可用批次消息之后，因为可用批次的值会覆盖相应的列
                              ioDt_SelectBtch.SetValue("ItemCode", ioMtx_10.GetValue("ItemCode", ioMtx_10.ActiveRow))
                              ioDt_SelectBtch.SetValue("ItemVer", ioMtx_10.GetValue("ItemVer", ioMtx_10.ActiveRow))
                              ioDt_SelectBtch.SetValue("LocCode", ioMtx_10.GetValue("LocCode", ioMtx_10.ActiveRow))
                              ioDt_SelectBtch.SetValue("BaseType", ioMtx_10.GetValue("BaseType", ioMtx_10.ActiveRow))
                              ioDt_SelectBtch.SetValue("BaseEntry", ioMtx_10.GetValue("BaseEntry", ioMtx_10.ActiveRow))
                              ioDt_SelectBtch.SetValue("BaseLine", ioMtx_10.GetValue("BaseLine", ioMtx_10.ActiveRow))
                              ' Picked rows are typed Batch, the type that OK writes back to the
                              ' caller.
                              ioDt_SelectBtch.SetValue("ObjType", B3_SnBObjType.Batch)

                              '创建新记录时从可用批次中拷贝自定义表字段
                              For Each lsColumnName In ioCUFDList
                                ' Copies each user field gathered in CheckAndSetFormParams from
                                ' the available row.
                                ioDt_SelectBtch.SetValue(lsColumnName, GetValueStr(ioDt_AvaBatch, lsColumnName))
                              Next

                              ' Records the picked-table offset of the new row under its key, for
                              ' later increases and for UnSelect.
                              ioList_SelectedBatch.Add(lsKey, ioDt_SelectBtch.Rows.Offset)
                            End If

                            '修改可用批次选择数量为0
                            Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "OpenQty"), ldcOpen)
                            ' Lowers the available OpenQty by the pick. Open 5 with a pick of 5
                            ' gives 0 and queues the row for removal; a pick of 3 leaves 2.
                            ldcOpen -= ldcSelectQty
                            ioDt_AvaBatch.SetValue("OpenQty", ldcOpen.ToString())
                            ioDt_AvaBatch.SetValue("SelectQty", "0")
                            ' Only an exact 0 queues the row for removal.
                            If ldcOpen = 0 Then
                              loRedundantRow.Add(ioDt_AvaBatch.Rows.Offset)
                            End If

                            ' Adds the pick to the running total, so later selected rows see the
                            ' reduced remaining need.
                            ldcTotal += ldcSelectQty
                          Else
                            ' Skipped rows still have their typed quantity cleared.
                            ioDt_AvaBatch.SetValue("SelectQty", "0")
                          End If

                          ' Moves to the next selected row after the current one.
                          liRowSel = ioMtx_20.GetNextSelectedRow(liRowSel, BoOrderType.ot_RowOrder)
                        End While

                        ' Removes from the end back so that earlier queued offsets still point at
                        ' the right rows.
                        For liRow As Integer = loRedundantRow.Count - 1 To 0 Step -1
                          ioDt_AvaBatch.Rows.Remove(loRedundantRow(liRow))
                        Next

                        ' Updates the line row: OpenQty is DocQuan minus the picked total,
                        ' TotalCreat is the total, and TotalObj is the number of picked rows.
                        ioDt_ItemDetail.SetValue("OpenQty", Convert.ToString(ldcDocQuan - ldcTotal))
                        ioDt_ItemDetail.SetValue("TotalCreat", ldcTotal.ToString())
                        ioDt_ItemDetail.SetValue("TotalObj", ioDt_SelectBtch.Rows.Count)

                        ' SetLineData shows the updated ItemDetail row in Mtx_10.
                        ioMtx_10.SetLineData(ioMtx_10.ActiveRow)

                        ' Both lists are redrawn from their tables after the changes.
                        ioMtx_20.LoadFromDataSource()
                        ioMtx_30.LoadFromDataSource()

                        ' Selects the row just above the first selected row, when there is one.
                        ' For example, if row 3 was first, row 2 is selected; if row 1 was first,
                        ' nothing is selected.
                        liLEnd -= 1
                        If liLEnd > 0 AndAlso liLEnd <= ioMtx_20.VisualRowCount Then
                          ioMtx_20.SelectRow(liLEnd, True, False)
                        End If

                        ' NewBtchBin lines get bins from B3_BtchBin_AllocBin for each picked
                        ' batch. Other operation types go to AutoAllocBin, which spreads the picks
                        ' over the available bins.
                        If ioItemLocation.FormOpType = B3_FormOpType.NewBtchBin Then
                          AutoAllocBinForReturn()
                        Else
                          AutoAllocBin()
                        End If
                        ' Invokes B3_RefreshBinAlloc on this form after BinResult has changed.
                        MyForm.InvokeMethod("B3_RefreshBinAlloc", Nothing)

                        ' Button states and form mode are refreshed for the new selections.
                        SetItemEnabled()
                      End Sub)
  End Sub

  ''' <summary>
  ''' Returns the selected picked rows to the available list and removes their bin rows, then
  ''' recalculates the line's totals.
  ''' </summary>
  Private Sub UnSelectBatch()
    Dim liRow As Integer
    ' Table offsets of the selected picked rows, collected in ascending order.
    Dim loSelect As New List(Of Integer)

    Dim liItemLine As Integer
    Dim ldcSelectQty As Decimal


    Dim lsKey As String

    Dim liSelectRow As Integer

    Dim lsDistNumber As String
    Dim ldcOpenQty As Decimal
    Dim lsCondition As String

    Dim ldcDocQuan As Decimal
    Dim ldcTotal As Decimal

    MyForm.FreezeForm(Sub()
                        ' Matrix rows start at 1, so each selected row is stored as offset row
                        ' minus 1.
                        liRow = ioMtx_30.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
                        While liRow > 0
                          loSelect.Add(liRow - 1)
                          liRow = ioMtx_30.GetNextSelectedRow(liRow, BoOrderType.ot_RowOrder)
                        End While

                        ' The line number used for keys and bin filters comes from the active
                        ' Mtx_10 row.
                        ioDt_ItemDetail.Rows.Offset = ioMtx_10.ActiveRow - 1
                        Integer.TryParse(GetValueStr(ioDt_ItemDetail, "ItemLine"), liItemLine)

                        ' Goes from the highest offset down so that deleting a row does not shift
                        ' the offsets still waiting.
                        For liSel As Integer = loSelect.Count - 1 To 0 Step -1
                          ioDt_SelectBtch.Rows.Offset = loSelect(liSel)

                          ' Reads the quantity and batch of the row being returned.
                          Decimal.TryParse(GetValueStr(ioDt_SelectBtch, "SelectQty"), ldcSelectQty)
                          lsDistNumber = GetValueStr(ioDt_SelectBtch, "DistNumber")

                          '在可选分配表中查找是否有同出库记录和批号的行，如果有，则更新已分配数量
                          liSelectRow = ioDt_AvaBatch.SelectRecord("[DistNumber]=""" & lsDistNumber & """")
                          ' If the batch is still listed as available, its OpenQty grows by the
                          ' returned quantity; for example, 2 open plus 5 returned gives 7.
                          If liSelectRow > -1 Then
                            ioDt_AvaBatch.Rows.Offset = liSelectRow
                            Decimal.TryParse(GetValueStr(ioDt_AvaBatch, "OpenQty"), ldcOpenQty)
                            ldcOpenQty += ldcSelectQty
                            ioDt_AvaBatch.SetValue("OpenQty", ldcOpenQty.ToString())
                          Else
                            '可选分配查询无记录，则创建新记录
                            ioDt_AvaBatch.Rows.Add(1, True)

                            ' A batch that had been removed from the available list is listed
                            ' again, with OpenQty equal to the returned quantity and the picked
                            ' row's details.
                            ioDt_AvaBatch.SetValue("DistNumber", GetValueStr(ioDt_SelectBtch, "DistNumber"))
                            ' Its OpenQty is just the returned quantity, not a fresh database
                            ' figure.
                            ioDt_AvaBatch.SetValue("OpenQty", ldcSelectQty.ToString())
                            ioDt_AvaBatch.SetValue("SelectQty", "0")
                            ioDt_AvaBatch.SetValue("OnHand", GetValueStr(ioDt_SelectBtch, "OnHand"))
                            ioDt_AvaBatch.SetValue("MnfSerial", GetValueStr(ioDt_SelectBtch, "MnfSerial"))
                            ioDt_AvaBatch.SetValue("LotNumber", GetValueStr(ioDt_SelectBtch, "LotNumber"))
                            ioDt_AvaBatch.SetValue("ExpDate", GetValueStr(ioDt_SelectBtch, "ExpDate"))
                            ioDt_AvaBatch.SetValue("MnfDate", GetValueStr(ioDt_SelectBtch, "MnfDate"))
                            ioDt_AvaBatch.SetValue("InDate", GetValueStr(ioDt_SelectBtch, "InDate"))
                            ioDt_AvaBatch.SetValue("Location", GetValueStr(ioDt_SelectBtch, "Location"))
                            ioDt_AvaBatch.SetValue("Notes", GetValueStr(ioDt_SelectBtch, "Notes"))
                            ioDt_AvaBatch.SetValue("CreateDate", GetValueStr(ioDt_SelectBtch, "CreateDate"))
                            ioDt_AvaBatch.SetValue("Status", GetValueStr(ioDt_SelectBtch, "Status"))

                            ioDt_AvaBatch.SetValue("SysNumber", GetValueStr(ioDt_SelectBtch, "SysNumber"))
                            ioDt_AvaBatch.SetValue("AbsEntry", GetValueStr(ioDt_SelectBtch, "AbsEntry"))
                            ioDt_AvaBatch.SetValue("ItemVer", GetValueStr(ioDt_SelectBtch, "ItemVer"))
                          End If

                          ' The same "ItemLine,DistNumber" key that SelectBatch and
                          ' LoadSelectedBatch use.
                          lsKey = liItemLine.ToString() & "," & lsDistNumber
                          '物料已选择的批次状态表删除此选中的行
                          ioList_SelectedBatch.Remove(lsKey)

                          '对应「逐批次」的仓位记录中删除此批次产生的行
                          lsCondition = "[ItemLine]=" & liItemLine.ToString() & " and [DistNumber]=""" & lsDistNumber & """"
                          ' Deletes this batch's bin rows on this line from BinResult.
                          ioDt_BinResult.RemoveRecords(lsCondition)


                          ' Removes the picked row itself; the next loop then realigns the key
                          ' index.
                          ioDt_SelectBtch.Rows.Remove(loSelect.Item(liSel))
                          ' After row k is deleted, every indexed row above k moves down by one.
                          ' For example, {a:0, b:1, c:2} with row 1 deleted becomes {a:0, c:1}.
                          For liIdx As Integer = 0 To ioList_SelectedBatch.Keys.Count - 1
                            lsKey = ioList_SelectedBatch.Keys(liIdx)
                            ' Only the value is changed, so the key collection walked by index
                            ' stays the same.
                            If ioList_SelectedBatch(lsKey) > loSelect(liSel) Then ioList_SelectedBatch(lsKey) -= 1
                          Next

                        Next

                        ' Recomputes the total from the rows that remain.
                        ldcTotal = 0
                        For liRec As Integer = 0 To ioDt_SelectBtch.Rows.Count - 1
                          Decimal.TryParse(GetValueStr(ioDt_SelectBtch, "SelectQty", liRec), ldcSelectQty)
                          ldcTotal += ldcSelectQty
                        Next

                        ' Updates the line row the same way SelectBatch does: OpenQty, TotalCreat
                        ' and TotalObj.
                        ioDt_ItemDetail.Rows.Offset = ioMtx_10.ActiveRow - 1
                        Decimal.TryParse(GetValueStr(ioDt_ItemDetail, "DocQuan"), ldcDocQuan)
                        ioDt_ItemDetail.SetValue("OpenQty", Convert.ToString(ldcDocQuan - ldcTotal))
                        ioDt_ItemDetail.SetValue("TotalCreat", ldcTotal.ToString)
                        ioDt_ItemDetail.SetValue("TotalObj", ioDt_SelectBtch.Rows.Count)
                        ' SetLineData shows the updated totals in Mtx_10.
                        ioMtx_10.SetLineData(ioMtx_10.ActiveRow)

                        ' Both lists are redrawn from their tables after the changes.
                        ioMtx_20.LoadFromDataSource()
                        ioMtx_30.LoadFromDataSource()

                        SetItemEnabled()
                      End Sub)
  End Sub

  ''' <summary>
  ''' Picks batches for the active line automatically by simulating the user: it selects every
  ''' picked row, unselects them, fills quantities on the first available rows, selects those rows
  ''' and presses Select.
  ''' </summary>
  Private Sub AutoSelectBatch()
    ' A missing active line, 0 or less, does nothing.
    Dim liRowMLine As Integer = ioMtx_10.ActiveRow

    If liRowMLine > 0 Then
      ' The whole sequence runs inside one freeze, with UnSelectBatch and SelectBatch nested in
      ' it.
      MyForm.FreezeForm(Sub()
                          ' Both matrices are flushed so that typed values are in their tables
                          ' before rows are clicked and moved.
                          ioMtx_20.FlushToDataSource()
                          ioMtx_30.FlushToDataSource()

                          Dim ldcRequire As Decimal
                          Dim ldcOpen As Decimal
                          Dim ldcAlloc As Decimal

                          Dim ldcSelect As Decimal
                          Dim liSelect As Integer

                          ' Every picked row must be selected so that UnSelectBatch returns all of
                          ' them.
                          Dim liRowMtx_30 As Integer = ioMtx_30.VisualRowCount

                          For liIndex As Integer = 1 To liRowMtx_30
                            If ioMtx_30.IsRowSelected(liIndex) = False Then
                              ' A Ctrl-click on the LineId cell adds a row to the selection
                              ' without dropping the others.
                              ioMtx_30.Columns("LineId").Cells(liIndex).Click(BoCellClickType.ct_Regular, BoModifiersEnum.mt_CTRL)
                            End If
                          Next

                          UnSelectBatch()

                          ' The requirement is the line's full DocQuan, because all picks have
                          ' just been returned.
                          Decimal.TryParse(ioMtx_10.GetValue("DocQuan", liRowMLine), ldcRequire)
                          ldcSelect = ldcRequire
                          liSelect = 0
                          ' Fills available rows in listed order until the requirement is covered
                          ' or the rows run out.
                          For liRow As Integer = 0 To ioDt_AvaBatch.Rows.Count - 1
                            Decimal.TryParse(ioDt_AvaBatch.GetValue("OpenQty", liRow), ldcOpen)
                            Decimal.TryParse(ioDt_AvaBatch.GetValue("AllocQty", liRow), ldcAlloc)

                            ' Each row offers OpenQty minus AllocQty. The last row can offer more
                            ' than is still needed, and SelectBatch caps it. With a need of 10 and
                            ' free amounts of 4, 3 and 5, three rows are used and SelectBatch
                            ' takes 4, 3 and then 3.
                            ldcSelect = ldcOpen - ldcAlloc

                            ' Sets the offered quantity on the row in AvaBatch, where SelectBatch
                            ' reads it after the reload below.
                            ioDt_AvaBatch.SetValue("SelectQty", liRow, ldcSelect)
                            '待选数量中减去以可用数量
                            ldcRequire -= ldcSelect
                            '已选中行数增加
                            liSelect += 1

                            ' Stops once the offers cover the need; liSelect is then the number of
                            ' leading rows used.
                            If ldcRequire <= 0 Then Exit For
                          Next
                          '刷新可用批次信息界面
                          ioMtx_20.LoadFromDataSource()
                          '选择时将数据源中可用批次前N行
                          '将单击事件移到可用批次数量后面，便于计算选择数量
                          If liSelect > 0 Then
                            ' A Shift-click on row 1 and another on row liSelect selects rows 1 to
                            ' liSelect. When only one row is used, the first click alone selects
                            ' it.
                            ioMtx_20.Columns("LineId").Cells(1).Click(BoCellClickType.ct_Regular, BoModifiersEnum.mt_SHIFT)
                            If liSelect > 1 Then ioMtx_20.Columns("LineId").Cells(liSelect).Click(BoCellClickType.ct_Regular, BoModifiersEnum.mt_SHIFT)
                          End If

                          ' SelectBatch now moves the quantities of the selected rows and
                          ' reallocates bins.
                          SelectBatch()
                        End Sub)
    End If
  End Sub

  ''' <summary>
  ''' Selects a line in Mtx_10 only when the matrix has rows and none of them is selected yet.
  ''' </summary>
  Private Sub AutoSelectRowMtx10()
    If ioMtx_10 Is Nothing = False AndAlso ioMtx_10.VisualRowCount > 0 Then
      ' An existing selection is left as it is.
      If ioMtx_10.GetNextSelectedRow(0, BoOrderType.ot_RowOrder) <= 0 Then
        '找到ioMtx_ItemDetail已选择的行，将ioMtx_10中行的主键Itemline在ioMtx_ItemDetail中查找相对应的行
        Dim liRowDetail As Integer = ioMtx_ItemDetail.ActiveRow
        ' When the father has no active row, or its line is not listed, the first row is selected.
        If liRowDetail <= 0 Then
          liRowDetail = 1
        Else
          Dim liItem As Integer
          ' The caller's active row gives a LineId, and that number is looked up in Mtx_10's
          ' ItemLine column.
          Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRowDetail), liItem)

          Dim liDetail As Integer
          liRowDetail = 1
          ' The first matching row wins; without a match, row 1 stays the target.
          For liRow As Integer = 1 To ioMtx_10.VisualRowCount
            Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liDetail)
            If liDetail = liItem Then
              liRowDetail = liRow
              Exit For
            End If
          Next
        End If
        ' Selects the target row unless it is already selected.
        If liRowDetail <= ioMtx_10.VisualRowCount AndAlso ioMtx_10.IsRowSelected(liRowDetail) = False Then
          ioMtx_10.SelectRow(liRowDetail, True, False)
        End If
      End If
    End If
  End Sub


  ''' <summary>
  ''' Spreads each picked batch of the active line over available bins in the order the procedure
  ''' returns them. Bin quantity already taken by other lines of the same item and version is sent
  ''' to that procedure.
  ''' </summary>
  Private Sub AutoAllocBin()
    Dim lsItemCode As String
    Dim lsItemVer As String
    Dim lsDistNumber As String
    Dim lsLocCode As String
    Dim ldcAvaQty As Decimal
    Dim ldcOriginalQty As Decimal
    Dim ldcTemQty As Decimal
    Dim liItemLine As Integer
    Dim liBinEntry As Integer
    Dim liBsEntry As Integer
    Dim liBsLine As Integer
    Dim liAvaRow As Integer
    Dim lsSql As String
    Dim lsInsertStr As String
    Dim lsType As String
    ' Query results go into the form's B3_Sql data table.
    Dim loDt_AvaBin As DataTable = GetDataTable("B3_Sql")
    '记录其他物料行已分配的仓位数量（批次编码+仓位主键）
    Dim loSLBtchOpenQty As New SortedList(Of String, Decimal)

    ' DistNumber maps to the bin entries available for it, in result order.
    Dim loSLBtchBins As New SortedList(Of String, List(Of Integer))
    ' The key "DistNumber,BinEntry" maps to the bin quantity still free in this run.
    Dim loSLBtchBinQty As New SortedList(Of String, Decimal)
    '记录待选择批次生成的可用仓位信息的行标（批次编码+仓位主键，AvailableBin的行号）
    Dim loSLBinAvaIndex As New SortedList(Of String, Integer)
    ' The key "DistNumber,BinEntry" maps to the same two values kept apart, used to write the XML
    ' for other lines' usage.
    Dim loSLBinDistKey As New SortedList(Of String, KeyValuePair(Of String, Integer))
    Dim lsKey As String
    Dim lsInsertStr_DBDS As String

    ' Only bin-managed lines are allocated here, meaning an active line whose BinActivat is "Y".
    If ioMtx_10.ActiveRow <= 0 OrElse ioMtx_10.GetValue("BinActivat", ioMtx_10.ActiveRow) <> "Y" Then Return

    ' Pulls edits in the picked list into SelectBtch before they are read.
    ioMtx_30.FlushToDataSource()

    lsItemCode = String.Empty
    lsLocCode = String.Empty
    ' Item, location, version, line and base fields come from the first picked row. All rows of
    ' the picked table belong to the active line.
    If ioDt_SelectBtch.Rows.Count = 0 OrElse String.IsNullOrEmpty(ioDt_SelectBtch.GetValue("ItemCode", 0)) Then Return
    lsItemCode = ioDt_SelectBtch.GetValue("ItemCode", 0)
    lsLocCode = ioDt_SelectBtch.GetValue("LocCode", 0)
    lsItemVer = ioDt_SelectBtch.GetValue("ItemVer", 0)
    Integer.TryParse(ioDt_SelectBtch.GetValue("ItemLine", 0), liItemLine)
    lsType = ioDt_SelectBtch.GetValue("BaseType", 0)
    Integer.TryParse(ioDt_SelectBtch.GetValue("BaseEntry", 0), liBsEntry)
    Integer.TryParse(ioDt_SelectBtch.GetValue("BaseLine", 0), liBsLine)


    ' Clears this line's bin rows for the item and version before rebuilding them.
    ioDt_BinResult.RemoveRecords("[ItemCode]=""" & lsItemCode & """ and [ItemVer]=""" & lsItemVer & """ and [ItemLine]=" & liItemLine.ToString)

    lsSql = String.Empty
    ' Each Row element reports one batch and bin and the quantity other lines already hold there.
    lsInsertStr = "<Row><DistNumber>{0}</DistNumber><BinEntry>{1}</BinEntry><SelectQty>{2}</SelectQty></Row>" & vbCrLf

    ' Bin rows of the same item and version on other lines are summed per batch and bin, so two
    ' rows of 3 and 2 on B01 in bin 7 give 5 under "B01,7".
    Dim liRecords() As Integer = ioDt_BinResult.SelectRecords("[ItemCode]=""" & lsItemCode & """ and [ItemVer]=""" & lsItemVer & """ and [ItemLine]<>" & liItemLine.ToString)
    Dim liIndex As Integer = 0
    Dim liRec As Integer
    While liIndex < liRecords.Length
      liRec = liRecords(liIndex)
      lsDistNumber = GetValueStr(ioDt_BinResult, "DistNumber", liRec)
      Decimal.TryParse(GetValueStr(ioDt_BinResult, "SelectQty", liRec), ldcTemQty)
      Integer.TryParse(GetValueStr(ioDt_BinResult, "BinEntry", liRec), liBinEntry)
      lsKey = String.Format("{0},{1}", lsDistNumber, liBinEntry)

      If loSLBtchOpenQty.ContainsKey(lsKey) Then
        loSLBtchOpenQty(lsKey) += ldcTemQty
      Else
        loSLBtchOpenQty.Add(lsKey, ldcTemQty)
      End If

      ' Only the first row of each key is kept; later rows only add to the sum.
      If loSLBinDistKey.ContainsKey(lsKey) = False Then loSLBinDistKey.Add(lsKey, New KeyValuePair(Of String, Integer)(lsDistNumber, liBinEntry))

      liIndex += 1
    End While

    ' Emits one Row per key, in the sorted key order of the SortedList.
    For Each kvp As KeyValuePair(Of String, Decimal) In loSLBtchOpenQty
      lsDistNumber = loSLBinDistKey(kvp.Key).Key
      liBinEntry = loSLBinDistKey(kvp.Key).Value

      lsSql &= String.Format(lsInsertStr, lsDistNumber, liBinEntry, kvp.Value)
    Next

    ' The nine arguments are item, version, location, the Batch object type, an empty string, base
    ' type, base entry, base line and the other-lines XML.
    lsInsertStr_DBDS = String.Format("exec B3_BtchBin_GetAvailableBinDtl '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}', '{8}'", EscapeSql(lsItemCode), EscapeSql(lsItemVer), EscapeSql(lsLocCode), B3_SnBObjType.Batch, String.Empty, EscapeSql(lsType), liBsEntry.ToString(), liBsLine.ToString, EscapeSql(lsSql))
    loDt_AvaBin.ExecuteQuery(lsInsertStr_DBDS)

    ' With no rows returned, no bin rows are created and the picks stay without bins.
    If loDt_AvaBin.IsEmpty = False Then
      For liRow As Integer = 0 To loDt_AvaBin.Rows.Count - 1
        lsDistNumber = loDt_AvaBin.GetValue("DistNumber", liRow)
        Integer.TryParse(loDt_AvaBin.GetValue("BinEntry", liRow), liBinEntry)
        Decimal.TryParse(loDt_AvaBin.GetValue("OpenQty", liRow), ldcAvaQty)

        lsKey = lsDistNumber & "," & liBinEntry.ToString()

        ' Bins are listed per batch in the order the procedure returns them, and that order
        ' decides which bins fill first.
        If loSLBtchBins.ContainsKey(lsDistNumber) Then
          loSLBtchBins(lsDistNumber).Add(liBinEntry)
        Else
          loSLBtchBins.Add(lsDistNumber, New List(Of Integer) From {liBinEntry})
        End If

        ' Only the first free quantity seen for a batch and bin is kept.
        If loSLBtchBinQty.ContainsKey(lsKey) = False Then loSLBtchBinQty.Add(lsKey, ldcAvaQty)
        ' The key "DistNumber,BinEntry" maps to the result row, which supplies BinEntry and
        ' BinCode.
        If loSLBinAvaIndex.ContainsKey(lsKey) = False Then loSLBinAvaIndex.Add(lsKey, liRow)
      Next
    End If

    ' Each picked row is filled from its batch's bins in order. Free amounts used up by earlier
    ' picked rows of the same batch stay reduced.
    For liRow As Integer = 0 To ioDt_SelectBtch.Rows.Count - 1
      lsDistNumber = ioDt_SelectBtch.GetValue("DistNumber", liRow)

      ' The quantity still needing bins starts as the whole pick.
      Decimal.TryParse(ioDt_SelectBtch.GetValue("SelectQty", liRow), ldcOriginalQty)

      ' A batch with no available bins gets no bin rows.
      If loSLBtchBins.ContainsKey(lsDistNumber) Then
        For Each liBinEntry In loSLBtchBins(lsDistNumber)
          ' Stops once this pick is fully placed.
          If ldcOriginalQty <= 0 Then Exit For
          lsKey = lsDistNumber & "," & liBinEntry.ToString()

          ' Every bin in the batch's list has an index entry, because both are filled from the
          ' same result rows.
          If loSLBinAvaIndex.ContainsKey(lsKey) Then
            liAvaRow = loSLBinAvaIndex(lsKey)
            ldcAvaQty = loSLBtchBinQty(lsKey)

            '如果仓位可分配数量为0，不管单据需求数量是多少，都不需要记录选择分配数量
            If ldcAvaQty = 0 Then Continue For

            ' A bin row is written for each bin used; the quantity is set below.
            ioDt_BinResult.Rows.Add(1, True)
            ioDt_BinResult.SetValue("ItemLine", liItemLine.ToString())
            ioDt_BinResult.SetValue("BinEntry", GetValueStr(loDt_AvaBin, "BinEntry", liAvaRow))
            ioDt_BinResult.SetValue("BinCode", GetValueStr(loDt_AvaBin, "BinCode", liAvaRow))
            ioDt_BinResult.SetValue("DistNumber", lsDistNumber)
            ioDt_BinResult.SetValue("ItemCode", lsItemCode)
            ioDt_BinResult.SetValue("ItemVer", lsItemVer)
            ioDt_BinResult.SetValue("LocCode", lsLocCode)
            ioDt_BinResult.SetValue("BaseType", lsType)
            ioDt_BinResult.SetValue("BaseEntry", liBsEntry.ToString)
            ioDt_BinResult.SetValue("BaseLine", liBsLine.ToString)
            ioDt_BinResult.SetValue("ObjType", B3_SnBObjType.Batch)

            ' Fills the bin as far as it goes. A pick of 10 over bins with 6 and 8 free gives 6
            ' and 4, and the second bin keeps 4 for later rows. If every bin runs out first, the
            ' rest of the pick gets no bin.
            If ldcOriginalQty > 0 Then
              '仓位可以分配的数量比批次数量小，则选择批次数量为仓位数量，剩余批次数量为0，否则选择仓位数量为0，剩余批次数量为批次数量-仓位可分配数量
              If ldcOriginalQty > ldcAvaQty Then
                ' Takes the whole free amount of the bin and carries the rest of the pick to the
                ' next bin.
                ldcOriginalQty -= ldcAvaQty
                ioDt_BinResult.SetValue("SelectQty", ldcAvaQty.ToString())
                loSLBtchBinQty(lsKey) = 0
              Else
                ' The pick fits, so the bin keeps the difference and the pick is done.
                loSLBtchBinQty(lsKey) = ldcAvaQty - ldcOriginalQty
                ioDt_BinResult.SetValue("SelectQty", ldcOriginalQty.ToString())
                ldcOriginalQty = 0
              End If
            End If
          End If
        Next
      End If
    Next
  End Sub

  ''' <summary>
  ''' 在原生代码中加入了创建行的时候自动调用（退货）
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub AutoAllocBinForReturn()
    ' For each picked batch, asks B3_BtchBin_AllocBin for bins covering its quantity and replaces
    ' that batch's bin rows with the answer.
    Dim liRecord As Integer
    Dim liItemLine As Integer
    Dim ldcQuantity As Decimal
    Dim liBsEntry As Integer
    Dim liBsLine As Integer

    Dim lsItemCode As String
    Dim lsItemVer As String
    Dim lsLocCode As String
    Dim lsDistNumber As String
    Dim lsExpression As String
    Dim lsSql As String
    Dim lsType As String

    ' Query results go into the form's B3_Sql data table.
    Dim loDt_AvaBin As DataTable = GetDataTable("B3_Sql")

    ' Every row of the picked table is processed, and each one replaces only its own line and
    ' batch in BinResult.
    For liRow As Integer = 0 To ioDt_SelectBtch.Rows.Count - 1

      Integer.TryParse(GetValueStr(ioDt_SelectBtch, "ItemLine", liRow), liItemLine)
      lsDistNumber = GetValueStr(ioDt_SelectBtch, "DistNumber", liRow)

      ' Rows without a positive line number or a batch number are skipped.
      If liItemLine > 0 AndAlso String.IsNullOrEmpty(lsDistNumber) = False Then
        '删除之前的分配仓位信息
        If ioDt_BinResult.Rows.Count = 1 AndAlso String.IsNullOrEmpty(GetValueStr(ioDt_BinResult, "BinCode", 0)) Then '只有一行空行
          ' A single bin row with an empty BinCode counts as a placeholder and clears the whole
          ' table.
          ioDt_BinResult.Rows.Clear()
        Else
          ' Otherwise only bin rows of this line and batch are deleted.
          lsExpression = String.Format("[ItemLine]={0} and [DistNumber]=""{1}""", liItemLine, lsDistNumber)
          ioDt_BinResult.RemoveRecords(lsExpression)
        End If


        lsExpression = String.Format("[ItemLine]={0} and [DistNumber]=""{1}""", liItemLine, lsDistNumber)
        ' Looks the batch up again by filter and reads its details from the first matching picked
        ' row.
        liRecord = ioDt_SelectBtch.SelectRecord(lsExpression)
        If liRecord >= 0 Then
          lsItemCode = GetValueStr(ioDt_SelectBtch, "ItemCode", liRecord)
          lsItemVer = GetValueStr(ioDt_SelectBtch, "ItemVer", liRecord)
          lsLocCode = GetValueStr(ioDt_SelectBtch, "LocCode", liRecord)
          lsType = GetValueStr(ioDt_SelectBtch, "BaseType", liRecord)
          Decimal.TryParse(GetValueStr(ioDt_SelectBtch, "SelectQty", liRecord), ldcQuantity)
          Integer.TryParse(GetValueStr(ioDt_SelectBtch, "BaseEntry", liRecord), liBsEntry)
          Integer.TryParse(GetValueStr(ioDt_SelectBtch, "BaseLine", liRecord), liBsLine)

          ' Quantity, base entry and base line are placed without quotes; the four text values and
          ' the base type go through EscapeSql.
          lsSql = String.Format("exec B3_BtchBin_AllocBin '{0}', '{1}', '{2}' ,'{3}', {4}, '{5}', {6}, {7}", EscapeSql(lsItemCode), EscapeSql(lsItemVer), EscapeSql(lsLocCode), EscapeSql(lsDistNumber), ldcQuantity.ToString(), EscapeSql(lsType), liBsEntry, liBsLine)
          loDt_AvaBin.ExecuteQuery(lsSql)

          ' Each returned row becomes one bin row, with its Quantity column copied into SelectQty.
          If loDt_AvaBin.IsEmpty = False Then
            For liRowRecord As Integer = 0 To loDt_AvaBin.Rows.Count - 1
              ioDt_BinResult.Rows.Add(1, True)
              ioDt_BinResult.SetValue("BinEntry", loDt_AvaBin.GetValue("BinEntry", liRowRecord))
              ioDt_BinResult.SetValue("BinCode", loDt_AvaBin.GetValue("BinCode", liRowRecord))
              ioDt_BinResult.SetValue("SelectQty", loDt_AvaBin.GetValue("Quantity", liRowRecord))
              ioDt_BinResult.SetValue("ItemLine", liItemLine.ToString())
              ioDt_BinResult.SetValue("ItemCode", lsItemCode)
              ioDt_BinResult.SetValue("ItemVer", lsItemVer)
              ioDt_BinResult.SetValue("LocCode", lsLocCode)
              ioDt_BinResult.SetValue("DistNumber", lsDistNumber)
              ioDt_BinResult.SetValue("BaseType", lsType)
              ioDt_BinResult.SetValue("BaseEntry", liBsEntry.ToString())
              ioDt_BinResult.SetValue("BaseLine", liBsLine.ToString())
              ' Bin rows written here are typed Batch, like those from AutoAllocBin.
              ioDt_BinResult.SetValue("ObjType", B3_SnBObjType.Batch)
            Next
          End If
        Else
          ' A picked row that its own filter cannot find stops the whole allocation with an
          ' exception naming the line and batch.
          Throw New UIException("B3", "B3032", "物料行：%0, 批次：%1 不存在，重新创建该批次！", {liItemLine.ToString(), lsDistNumber})
        End If

      End If
    Next
  End Sub

  ''' <summary>
  ''' SQL字符串常量中的单引号转义
  ''' </summary>
  ''' <remarks></remarks>
  Private Shared Function EscapeSql(ByVal lsValue As String) As String
    ' Nothing is returned unchanged.
    If lsValue Is Nothing Then Return lsValue
    ' Doubles every single quote, so a'b becomes a''b, which stays one value inside the quoted
    ' procedure arguments.
    Return lsValue.Replace("'", "''")
  End Function

  Private Sub GetMtx20Color()

  End Sub
End Class
