' Lets the user assign bins to the lines of a father form's item matrix, then writes the chosen
' bins back into the father's bin data source. On creation, CheckAndSetFormParams reads the
' ItemLocation registration, binds the father's matrix and bin source, and rebuilds ioDt_BinResult
' from bin rows already on the father. LoadItemDetail then fills ioMtx_10 with one row per father
' line through a stored procedure. Choosing a row in ioMtx_10 fills ioMtx_20 with that line's
' available bins and ioMtx_30 with its picked bins, while SelectBin, UnSelectBin and AutoSelectBin
' move quantities between the two and keep ioList_SelectedBin aligned with ioDt_SelectBin. A
' line's picks reach ioDt_BinResult only through SaveSelectedBin, on row change and on OK, and OK
' copies ioDt_BinResult into the father's bin source and asks the father to refresh.
Imports Microsoft.VisualBasic
Imports System
Imports IUDT = B3060


Public NotInheritable Class B3S033
    Inherits boUIExt.FormExt


    Private WithEvents ioBtn_Select As boUIExt.Button
    Private WithEvents ioBtn_UnSelect As boUIExt.Button
    ''' <summary>
    ''' Bound to item "1"; its handler works in the before-action pass and writes ioDt_BinResult
    ''' back to the father.
    ''' </summary>
    Private WithEvents ioBtn_OK As boUIExt.Button
    Private WithEvents ioBtn_AutoSelect As boUIExt.Button

    ''' <summary>
    ''' Father form found by FatherFormUid from the registration; it supplies the line matrix and
    ''' the bin source, and it answers the B3_IsBtchBinReadOnly and B3_RefreshBinAlloc calls.
    ''' </summary>
    Private ioForm_Father As boUIExt.Form

    ''' <summary>
    ''' ioMtx_10 lists one row per father line and batch; ioMtx_20 shows the available bins and
    ''' ioMtx_30 the picked bins, both only for the active ioMtx_10 row.
    ''' </summary>
    Private WithEvents ioMtx_10 As boUIExt.Matrix
    Private WithEvents ioMtx_20 As boUIExt.Matrix
    Private WithEvents ioMtx_30 As boUIExt.Matrix
    ''' <summary>
    ''' Matrix on the father form that holds the document lines, read with 1-based row indices
    ''' through the column uids in ioItemLocation.
    ''' </summary>
    Private ioMtx_ItemDetail As boUIExt.Matrix

    Private ioStatic_LAvaBin As boUIExt.StaticText
    Private ioStatic_LSltBin As boUIExt.StaticText

    ''' <summary>
    ''' Father's data sources for batch rows and bin rows. For each pair, one of the DBDataSource
    ''' and the DataTable is set and the other is Nothing, chosen by DataSourceType in
    ''' CheckAndSetFormParams, which is why every DbDtMethods call takes both.
    ''' </summary>
    Private ioDbds_Batch As boUIExt.DBDataSource
    Private ioDbds_Bin As boUIExt.DBDataSource

    ''' <summary>
    ''' ioDt_ItemDetail backs ioMtx_10 and is read at ActiveRow - 1; ioDt_AvaBin and ioDt_SelectBin
    ''' hold the rows shown in ioMtx_20 and ioMtx_30 for the active line only.
    ''' </summary>
    Private ioDt_ItemDetail As boUIExt.DataTable
    Private ioDt_AvaBin As boUIExt.DataTable
    Private ioDt_SelectBin As boUIExt.DataTable
    ''' <summary>
    ''' Holds the picks of every line, grouped by ItemLine and DistNumber; it is the only store that
    ''' survives switching rows in ioMtx_10, and it is what OK writes back.
    ''' </summary>
    Private ioDt_BinResult As boUIExt.DataTable
    Private ioDt_Batch As boUIExt.DataTable
    Private ioDt_Bin As boUIExt.DataTable

    ''' <summary>
    ''' Starts True; CheckAndSetFormParams sets it False and may set it True again from the father's
    ''' answer. When True, the form opens in view mode and OK writes nothing back.
    ''' </summary>
    Private ibFormReadOnly As Boolean = True
    ''' <summary>
    ''' Maps the key "ItemLine,DistNumber,BinEntry" to a zero-based row index in ioDt_SelectBin,
    ''' e.g. "3,B01,12" -&gt; 0, so SelectBin can add to an existing row instead of adding the same
    ''' bin twice. LoadSelectedBin rebuilds it, SelectBin extends it and UnSelectBin shifts it
    ''' whenever a row is removed.
    ''' </summary>
    Private ioList_SelectedBin As New SortedList(Of String, Integer)

    ''' <summary>
    ''' Registration passed by the father in the form's "ItemLocation" parameter; it names the
    ''' father form, the matrix, the columns and the bin source, and CheckAndSetFormParams throws
    ''' when it is missing.
    ''' </summary>
    Private ioItemLocation As B3070.ItemLocation

    ''' <summary>
    ''' Does nothing; controls and sources are bound in B3S033_On_Form_Create, so any handler that
    ''' can fire before then must check for Nothing, as the resize handler does.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Works only in the after-action pass, once the form's items exist.
    ''' </summary>
    Private Sub B3S033_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As boUIExt.FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If BeforeAction Then Return

        ioBtn_Select = Me.GetItemSpecific("Select")
        ioBtn_UnSelect = Me.GetItemSpecific("UnSelect")
        ioBtn_AutoSelect = Me.GetItemSpecific("AutoSelect")
        ioBtn_OK = Me.GetItemSpecific("1")

        ioMtx_10 = Me.GetItemSpecific("Mtx_10")
        ioMtx_20 = Me.GetItemSpecific("Mtx_20")
        ioMtx_30 = Me.GetItemSpecific("Mtx_30")

        ioStatic_LAvaBin = Me.GetItemSpecific("LAvaBin")
        ioStatic_LSltBin = Me.GetItemSpecific("LSltBin")

        ioDt_ItemDetail = Me.GetDataTable("ItemDetail")
        ioDt_AvaBin = Me.GetDataTable("AvaBin")
        ioDt_SelectBin = Me.GetDataTable("SelectBin")
        ioDt_BinResult = Me.GetDataTable("BinResult")

        ' Auto selection mode with AutoSelectRow lets clicks select rows; SelectBin, UnSelectBin
        ' and the button-enabling methods all walk these selections with GetNextSelectedRow.
        ioMtx_10.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Auto, False)
        ioMtx_10.AutoSelectRow = True
        ioMtx_20.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Auto, False)
        ioMtx_20.AutoSelectRow = True
        ' Automatic sum on SelectQty shows the total of the quantities typed or picked.
        ioMtx_20.Columns("SelectQty").ColumnSetting.SumType = boUIExt.BoColumnSumType.bst_Auto
        ioMtx_30.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Auto, False)
        ioMtx_30.AutoSelectRow = True
        ioMtx_30.Columns("SelectQty").ColumnSetting.SumType = boUIExt.BoColumnSumType.bst_Auto

        ' Order matters: CheckAndSetFormParams sets ioItemLocation, ioMtx_ItemDetail, the bin
        ' source and ibFormReadOnly, and LoadItemDetail and SetItemEnabled read all of them.
        CheckAndSetFormParams()
        LoadItemDetail()
        SetItemEnabled()

    End Sub

    Private Sub B3S033_On_Form_Resize(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
        ' ioBtn_OK stays Nothing until On_Form_Create has bound the items, so resizes before that
        ' are ignored.
        If pVal.BeforeAction OrElse ioBtn_OK Is Nothing Then Return

        ' ioMtx_10 spans the form down to 20 units above the LAvaBin label; its right margin
        ' equals its left offset plus 20.
        ioMtx_10.Item.Height = ioStatic_LAvaBin.Item.Top - ioMtx_10.Item.Top - 20
        ioMtx_10.Item.Width = Me.MyForm.Width - ioMtx_10.Item.Left * 2 - 20

        ' The lower two matrices split the top matrix width minus a 40-unit gap for the Select and
        ' UnSelect buttons. The Double result of / is rounded on assignment: width 601 gives (601
        ' - 40) / 2 = 280.5, stored as 280.
        Dim liTmp As Integer = (ioMtx_10.Item.Width - 40) / 2
        ioMtx_20.Item.Width = liTmp
        ioMtx_20.Item.Height = ioBtn_OK.Item.Top - ioMtx_20.Item.Top - 20
        ioMtx_30.Item.Width = liTmp
        ioMtx_30.Item.Height = ioMtx_20.Item.Height
        ioMtx_30.Item.Left = ioMtx_20.Item.Left + ioMtx_20.Item.Width + 40
        ioBtn_Select.Item.Left = ioMtx_20.Item.Left + ioMtx_20.Item.Width + 7
        ' Centres the two buttons and their 10-unit gap in the height of ioMtx_20: height 200 and
        ' button height 20 give an offset of (200 - 40 - 10) / 2 = 75 below its top.
        ioBtn_Select.Item.Top = ioMtx_20.Item.Top + (ioMtx_20.Item.Height - ioBtn_Select.Item.Height * 2 - 10) / 2
        ioBtn_UnSelect.Item.Left = ioBtn_Select.Item.Left
        ioBtn_UnSelect.Item.Top = ioBtn_Select.Item.Top + ioBtn_Select.Item.Height + 10

        ' The selected-bins label sits level with the available-bins label, above ioMtx_30.
        ioStatic_LSltBin.Item.Top = ioStatic_LAvaBin.Item.Top
        ioStatic_LSltBin.Item.Left = ioMtx_30.Item.Left

    End Sub

    ''' <summary>
    ''' Entry point for other forms calling InvokeMethod on this one; only "B3_AutoSelectRowMtx10"
    ''' is handled, any other name is ignored and Result is left unset.
    ''' </summary>
    Private Sub B3S033_On_InvokeMethod(ByVal MethodName As String, ByVal Params() As Object, ByRef Result As Object) Handles Me.On_InvokeMethod

        Select Case MethodName
            Case "B3_AutoSelectRowMtx10"
                AutoSelectRowMtx10()
        End Select

    End Sub

#Region "ioBtn_Select 事件处理"

    Private Sub ioBtn_Select_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_Select.On_Pressed
        If pVal.BeforeAction Then Return

        ' Moves the quantities typed in the selected ioMtx_20 rows into ioDt_SelectBin for the
        ' active line.
        SelectBin()
    End Sub

#End Region

#Region "ioBtn_UnSelect 事件处理"

    Private Sub ioBtn_UnSelect_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_UnSelect.On_Pressed
        If pVal.BeforeAction Then Return

        UnSelectBin()
    End Sub

#End Region

#Region "ioBtn_AutoSelect 事件处理"

    Private Sub ioBtn_AutoSelect_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_AutoSelect.On_Pressed
        If pVal.BeforeAction Then Return

        ' Clears the active line's picks and refills them from the available bins up to DocQuan.
        AutoSelectBin()
    End Sub

#End Region

#Region "ioBtn_OK"

    ''' <summary>
    ''' Writes back in the before-action pass, ahead of the OK button's own handling.
    ''' </summary>
    Private Sub ioBtn_OK_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_OK.On_Pressed
        If Not pVal.BeforeAction Then Return

        ' The active line's picks reach ioDt_BinResult only on row change, so the ones still in
        ' ioMtx_30 must be saved here or they would be lost.
        SaveSelectedBin(ioMtx_10.ActiveRow)

        ' In read-only mode the father's bin rows are left untouched.
        If Not ibFormReadOnly Then
            ' -1 means the rows of every line are rebuilt; a line id restricts the rebuild to that
            ' father line.
            Dim liOnlyLine As Integer = -1
            ' A bin source holding one row with an empty bin code is treated as a blank
            ' placeholder and is cleared entirely before the new rows go in.
            If DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) = 1 AndAlso String.IsNullOrEmpty(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, 0)) Then
                DbDtMethods.Clear(ioDbds_Bin, ioDt_Bin)
            Else
                ' Otherwise only rows of this object type are removed, and in Add and Cancel modes,
                ' and for the picked batches of one line (EditBin), only those of the father's active
                ' line. The rows are then rebuilt from ioDt_BinResult, in those modes from its rows
                ' of that line alone.
                Dim lsWhere As String = String.Format("[{0}]=""{1}""", ioItemLocation.BinLocation.ObjTypeColUid, ioItemLocation.BinLocation.ObjType)
                If ioItemLocation.FormOpType = B3070.B3_FormOpType.Add OrElse ioItemLocation.FormOpType = B3070.B3_FormOpType.Cancel OrElse ioItemLocation.FormOpType = B3070.B3_FormOpType.EditBin Then
                    lsWhere &= String.Format(" and [{0}]={1}", ioItemLocation.BinLocation.ItemLineColUid, ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, ioMtx_ItemDetail.ActiveRow))
                    ' If the line id does not parse, TryParse leaves liOnlyLine at 0, so only rows
                    ' with ItemLine 0 would be rebuilt.
                    Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, ioMtx_ItemDetail.ActiveRow), liOnlyLine)
                End If
                DbDtMethods.RemoveRecords(ioDbds_Bin, ioDt_Bin, lsWhere)
            End If

            Dim llItemLine As Integer
            Dim lcSltQty As Decimal

            For X As Integer = 0 To ioDt_BinResult.Rows.Count - 1
                ' GetValueStr without a row index reads at the current Offset, so the offset is
                ' moved to each row first.
                ioDt_BinResult.Rows.Offset = X
                Integer.TryParse(ExtMethods.GetValueStr(ioDt_BinResult, "ItemLine"), llItemLine)
                ' With liOnlyLine set, result rows of other lines are not written, because their
                ' father rows were kept.
                If liOnlyLine >= 0 AndAlso llItemLine <> liOnlyLine Then Continue For
                ' Appends at index = current size, then reads the offset back to learn where the
                ' new row landed.
                DbDtMethods.InsertRecord(ioDbds_Bin, ioDt_Bin, DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin), True)
                Dim liRow As Integer = DbDtMethods.GetOffset(ioDbds_Bin, ioDt_Bin)
                ' An unparsable quantity is written as 0.
                Decimal.TryParse(ExtMethods.GetValueStr(ioDt_BinResult, "SelectQty"), lcSltQty)
                DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, liRow, llItemLine.ToString)
                DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, liRow, lcSltQty.ToString)
                DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, liRow, ExtMethods.GetValueStr(ioDt_BinResult, "BinEntry"))
                DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, liRow, ExtMethods.GetValueStr(ioDt_BinResult, "DistNumber"))
                DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, liRow, ioItemLocation.BinLocation.ObjType)
                ' The bin code, item code, version and location columns are optional in the
                ' registration and are written only when their uid is set.
                If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.BinCodeUid) Then
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, liRow, ExtMethods.GetValueStr(ioDt_BinResult, "BinCode"))
                End If
                If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) Then
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, liRow, ExtMethods.GetValueStr(ioDt_BinResult, "ItemCode"))
                End If
                If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemVerColUid) Then
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, liRow, ExtMethods.GetValueStr(ioDt_BinResult, "ItemVer"))
                End If
                If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.LocCodeColUid) Then
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, liRow, ExtMethods.GetValueStr(ioDt_BinResult, "LocCode"))
                End If
            Next

            ' Lets the father recompute its bin allocation for the registration key now that its
            ' bin rows have changed.
            ioForm_Father.InvokeMethod("B3_RefreshBinAlloc", ioItemLocation.RegKey)

            ' Moves the father out of OK mode so that it treats the rewritten bin rows as a
            ' pending change.
            If ioForm_Father.Mode = boUIExt.BoFormMode.fm_OK_MODE Then
                ioForm_Father.Mode = boUIExt.BoFormMode.fm_UPDATE_MODE
            End If
        End If
    End Sub

#End Region

#Region "ioMtx_10 事件处理"

    ''' <summary>
    ''' Before the change, the picks shown in ioMtx_30 are saved into ioDt_BinResult under the line
    ''' and batch read from row pVal.Row. After it, ioMtx_20 and ioMtx_30 are refilled for pVal.Row.
    ''' </summary>
    Private Sub ioMtx_10_On_RowChange(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowChange
        If pVal.BeforeAction Then
            SaveSelectedBin(pVal.Row)
        Else
            LoadAvailableBin(pVal.Row)
            LoadSelectedBin(pVal.Row)
        End If
    End Sub

#End Region

#Region "ioMtx_20 事件处理"

    ''' <summary>
    ''' Typing in SelectQty can change whether any selected row has a positive quantity, and that
    ''' decides whether the Select button is enabled.
    ''' </summary>
    Private Sub ioMtx_20_On_KeyDown(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_KeyDown
        If pVal.BeforeAction Then Return

        If pVal.ColUID = "SelectQty" Then
            SetBtnSelectEnabled()
        End If
    End Sub

    Private Sub ioMtx_20_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Pressed
        If pVal.BeforeAction Then Return

        SetBtnSelectEnabled()
    End Sub

    ''' <summary>
    ''' Runs before a SelectQty value is accepted; GetLineData copies the edited matrix row into
    ''' ioDt_AvaBin at the matching offset so the typed value can be compared with OpenQty.
    ''' </summary>
    Private Sub ioMtx_20_On_Validate(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Validate
        If Not pVal.BeforeAction OrElse pVal.ColUID <> "SelectQty" Then Return

        ioDt_AvaBin.Rows.Offset = pVal.Row - 1
        ioMtx_20.GetLineData(pVal.Row)

        Dim lcOpenQty As Decimal
        Decimal.TryParse(ExtMethods.GetValueStr(ioDt_AvaBin, "OpenQty"), lcOpenQty)
        Dim lcSltQty As Decimal
        Decimal.TryParse(ExtMethods.GetValueStr(ioDt_AvaBin, "SelectQty"), lcSltQty)
        ' Throwing rejects the value: with OpenQty 5, a value of 6 is refused and 5 is allowed.
        If lcSltQty > lcOpenQty Then
            Throw New boUIExt.UIException("B3", "B3S033", "数量不能大于可用数量！", Nothing)
        End If
    End Sub

#End Region

#Region "ioMtx_30 事件处理"

    ''' <summary>
    ''' Any click may change the selection, so the UnSelect button is re-evaluated.
    ''' </summary>
    Private Sub ioMtx_30_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_Pressed
        If pVal.BeforeAction Then Return

        SetBtnUnSelectEnabled()
    End Sub

#End Region

    ''' <summary>
    ''' Reads the registration, binds the father's matrix and sources, decides read-only mode and
    ''' rebuilds ioDt_BinResult from the father's existing bin rows. It must run before anything
    ''' that reads ioItemLocation or the bin source.
    ''' </summary>
    Private Sub CheckAndSetFormParams()
        Dim loSBO_SP As boUIExt.DataTable = Me.GetDataTable("B3_Sql")

        'ItemLocation
        If Me.MyForm.Params.Contains("ItemLocation") Then
            ioItemLocation = Me.MyForm.Params.Item("ItemLocation").Value
        Else
            ' A missing registration stops form creation with a UIException.
            Throw New boUIExt.UIException("B3", "B3S033", "缺少注册信息！", Nothing)
        End If

        'Father Form
        ioForm_Father = Me.MyApplication.Forms(ioItemLocation.FatherFormUid)
        ioMtx_ItemDetail = ioForm_Father.Items(ioItemLocation.MatrixUid).Specific

        'DBDataSource
        If ioItemLocation.BatchLocation IsNot Nothing Then
            If ioItemLocation.BatchLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then
                ioDbds_Batch = ioForm_Father.DataSources.DBDataSources(ioItemLocation.BatchLocation.DbdsBatchUid)
                ioDt_Batch = Nothing
            Else
                ioDbds_Batch = Nothing
                ioDt_Batch = ioForm_Father.DataSources.DataTables(ioItemLocation.BatchLocation.DtBatchUid)
            End If
        End If

        If ioItemLocation.BinLocation.DataSourceType = B3070.B3_DataSourceType.DBDataSource Then
            ioDbds_Bin = ioForm_Father.DataSources.DBDataSources(ioItemLocation.BinLocation.DbdsBinUid)
            ioDt_Bin = Nothing
        Else
            ioDbds_Bin = Nothing
            ioDt_Bin = ioForm_Father.DataSources.DataTables(ioItemLocation.BinLocation.DtBinUid)
        End If
        ' The batch column is shown only when bins are picked for batches; for other object types
        ' DistNumber stays empty throughout.
        ioMtx_10.Columns("DistNumber").Visible = (ioItemLocation.BinLocation.ObjType = B3070.B3_SnBObjType.Batch)

        'ibFormReadOnly
        ibFormReadOnly = False
        ' The father may return any value or Nothing; only a Boolean result is applied, and
        ' anything else leaves the form editable.
        Dim loIsBtchBinReadOnly As Object = ioForm_Father.InvokeMethod("B3_IsBtchBinReadOnly", Nothing)
        If loIsBtchBinReadOnly IsNot Nothing AndAlso ibFormReadOnly.GetType = loIsBtchBinReadOnly.GetType Then
            ibFormReadOnly = CType(loIsBtchBinReadOnly, Boolean)
        End If

        Dim lsSql As String

        '加载IV1里已编辑的库位信息
        ioDt_BinResult.Rows.Clear()
        Dim lsXmlRowDataStr As String = String.Empty
        Dim lsXmlRowTmp As String = "<Row><ItemCode>{0}</ItemCode><ItemVer>{1}</ItemVer><LocCode>{2}</LocCode>" _
             & "<ItemLine>{3}</ItemLine><DistNumber>{4}</DistNumber><BinEntry>{5}</BinEntry><SelectQty>{6}</SelectQty>" _
             & "<BaseType>{7}</BaseType><BaseEntry>{8}</BaseEntry><BaseLine>{9}</BaseLine><ObjType>{10}</ObjType></Row>" & vbCrLf
        Dim lsObjType As String
        Dim lsBsType As String
        Dim llBsEntry As Integer
        Dim llBsLine As Integer
        Dim lcSltQty As Decimal
        Dim llItemLine As Integer
        Dim lsDistNumber As String
        Dim llBinEntry As Integer
        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lsLocCode As String
        ' Walks backwards because stale rows are removed inside the loop; going down keeps the
        ' indices not yet visited valid.
        For X As Integer = DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) - 1 To 0 Step -1
            lsObjType = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, X)
            ' Rows of other object types are skipped and stay untouched in the father.
            If lsObjType = ioItemLocation.BinLocation.ObjType Then
                Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, X), lcSltQty)
                Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, X), llItemLine)
                Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, X), llBinEntry)
                lsDistNumber = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, X)

                lsItemCode = String.Empty
                lsItemVer = String.Empty
                lsLocCode = String.Empty
                lsBsType = String.Empty
                ' Finds the father line whose line id equals the row's ItemLine; father matrix
                ' rows are 1-based.
                For Y As Integer = 1 To ioMtx_ItemDetail.VisualRowCount
                    If llItemLine.ToString = ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, Y) Then
                        lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, Y)
                        lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, Y)
                        ' An empty version becomes "0", the same rule that GenItemDetailSql and
                        ' LoadAvailableBin apply, so versions compare alike.
                        lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
                        lsLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, Y)
                        ' When the bin source has item columns and the father line now has a
                        ' different item, version or location, the bin row is stale: it is removed
                        ' from the father's source and is not sent.
                        If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) _
                            AndAlso (lsItemCode <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, X) _
                            OrElse lsItemVer <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, X) _
                            OrElse lsLocCode <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, X)) Then
                            DbDtMethods.RemoveRecord(ioDbds_Bin, ioDt_Bin, X)
                            GoTo Label_End_For
                        End If

                        ' Base document data is read only when a fixed BsType or a BsType column
                        ' is registered. Here the fixed BsType takes precedence over the column,
                        ' and BsLine falls back to 0 when no column is registered.
                        If Not String.IsNullOrEmpty(ioItemLocation.BsType) OrElse Not String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) Then
                            If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                                lsBsType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, Y)
                            Else
                                lsBsType = ioItemLocation.BsType
                            End If
                            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, Y), llBsEntry)
                            If Not String.IsNullOrEmpty(ioItemLocation.BsLineColUid) Then
                                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, Y), llBsLine)
                            Else
                                llBsLine = 0
                            End If
                        Else
                            lsBsType = String.Empty
                            llBsEntry = 0
                            llBsLine = 0
                        End If

                        Exit For
                    End If
                Next

                ' A bin row whose line is not found in the father matrix leaves lsItemCode empty
                ' and is left out of the XML.
                If Not String.IsNullOrEmpty(lsItemCode) Then
                    lsXmlRowDataStr &= String.Format(lsXmlRowTmp, lsItemCode, lsItemVer, lsLocCode, llItemLine.ToString, lsDistNumber,
                                                     llBinEntry.ToString, lcSltQty.ToString, lsBsType, llBsEntry.ToString, llBsLine.ToString, lsObjType)
                End If
            End If
Label_End_For:
        Next
        ' Single quotes are doubled so the XML fits inside a T-SQL string literal.
        lsSql = String.Format("exec B3_BtchBin_GetSelectedBinDtlForSelect '{0}'", Replace(lsXmlRowDataStr, "'", "''"))
        loSBO_SP.ExecuteQuery(lsSql)

        ' The result is copied only when its first row is not empty, so an empty result leaves
        ' ioDt_BinResult cleared.
        If Not loSBO_SP.IsRowEmpty(0) Then
            ExtMethods.CopyFromEx(ioDt_BinResult, loSBO_SP, 0, loSBO_SP.Rows.Count, False)
        End If


    End Sub

    ''' <summary>
    ''' The form opens in view mode when the father reports read-only and in OK mode otherwise.
    ''' </summary>
    Private Sub SetItemEnabled()
        If ibFormReadOnly Then
            Me.MyForm.Mode = boUIExt.BoFormMode.fm_VIEW_MODE
        Else
            Me.MyForm.Mode = boUIExt.BoFormMode.fm_OK_MODE
        End If
    End Sub

    ''' <summary>
    ''' Refills ioDt_ItemDetail from the procedure call built by GenItemDetailSql and reloads
    ''' ioMtx_10, all inside FreezeForm.
    ''' </summary>
    Private Sub LoadItemDetail()
        Dim lsSql As String
        Dim loSBO_SP As boUIExt.DataTable = Me.GetDataTable("B3_Sql")
        Me.MyForm.FreezeForm(
        Sub()
            ioDt_ItemDetail.Rows.Clear()
            lsSql = GenItemDetailSql()
            loSBO_SP.ExecuteQuery(lsSql)
            If Not loSBO_SP.IsRowEmpty(0) Then
                ExtMethods.CopyFromEx(ioDt_ItemDetail, loSBO_SP, 0, loSBO_SP.Rows.Count, False)
            End If
            ' Reloads even when the query returned nothing, so the matrix then shows no rows.
            ioMtx_10.LoadFromDataSource()
            ioMtx_10.AutoResizeColumns()
        End Sub)
    End Sub

    ''' <summary>
    ''' Builds the call that lists the father lines for ioMtx_10. A first pass totals the bin rows
    ''' per "ItemLine,DistNumber" key, both in quantity and in row count; a second pass sends each
    ''' father line with its quantity and those totals. For example, bin rows (2, B1, 3) and (2, B1,
    ''' 4) give key "2,B1" a total of 7 and a count of 2.
    ''' </summary>
    Private Function GenItemDetailSql() As String
        'Create total Qty and Obj
        Dim loSltdTotalQty As New SortedList(Of String, Decimal)
        Dim loSltdTotalObj As New SortedList(Of String, Integer)
        Dim lcQty As Decimal
        Dim llItemLine As Integer
        Dim lsDistNumber As String
        Dim lsMixKey As String
        ' Counts every bin row in the source, whatever its object type.
        For X As Integer = 0 To DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) - 1
            Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, X), lcQty)
            Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, X), llItemLine)
            lsDistNumber = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, X)
            lsMixKey = llItemLine.ToString & "," & lsDistNumber
            If loSltdTotalQty.ContainsKey(lsMixKey) Then
                loSltdTotalQty(lsMixKey) += lcQty
            Else
                loSltdTotalQty.Add(lsMixKey, lcQty)
            End If
            If loSltdTotalObj.ContainsKey(lsMixKey) Then
                loSltdTotalObj(lsMixKey) += 1
            Else
                loSltdTotalObj.Add(lsMixKey, 1)
            End If
        Next

        Dim lsSql As String
        Dim lcTotalQty As Decimal
        Dim liTotalObj As Integer
        Dim lsXmlRowDataStr As String = String.Empty
        Dim lsXmlRowTmp As String = "<Row><LineId>{0}</LineId><ItemCode>{1}</ItemCode><ItemVer>{2}</ItemVer>" _
                            & "<LocCode>{3}</LocCode>><DistNumber>{4}</DistNumber><Quantity>{5}</Quantity>" _
                            & "<SelectQty>{6}</SelectQty><TotalObj>{7}</TotalObj>" _
                            & "<BaseType>{8}</BaseType><BaseEntry>{9}</BaseEntry><BaseLine>{10}</BaseLine></Row>" & vbCrLf
        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lcNumPtMsr As Decimal
        Dim liBaseEntry As Integer
        Dim liBaseLine As Integer
        Dim lsBaseType As String
        For X As Integer = 1 To ioMtx_ItemDetail.VisualRowCount
            lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, X)
            ' Lines without an item code are skipped.
            If String.IsNullOrEmpty(lsItemCode) Then Continue For

            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, X), llItemLine)
            lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, X)
            lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)

            ' DistNumber is part of the key only for batches; for other types the key ends with a
            ' comma, e.g. "2,".
            If ioItemLocation.BinLocation.ObjType = B3070.B3_SnBObjType.Batch Then
                lsDistNumber = ioMtx_ItemDetail.GetValue(ioItemLocation.DistNumberColUid, X)
            Else
                lsDistNumber = String.Empty
            End If

            Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.QuantityColUid, X), lcQty)
            ' Lines with a zero or negative quantity are not offered.
            If lcQty <= 0 Then Continue For

            ' The quantity is scaled by NumPerMsr when that column is registered, with 0 treated
            ' as 1: quantity 5 at 12 per unit sends 60.
            If Not String.IsNullOrEmpty(ioItemLocation.NumPerMsrColUid) Then
                Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.NumPerMsrColUid, X), lcNumPtMsr)
                lcQty *= IIf(lcNumPtMsr = 0, 1, lcNumPtMsr)
            End If

            lsMixKey = llItemLine.ToString() & "," & lsDistNumber
            If loSltdTotalQty.ContainsKey(lsMixKey) Then
                lcTotalQty = loSltdTotalQty(lsMixKey)
            Else
                lcTotalQty = 0
            End If
            If loSltdTotalObj.ContainsKey(lsMixKey) Then
                liTotalObj = loSltdTotalObj(lsMixKey)
            Else
                liTotalObj = 0
            End If

            ' Here a BsType column takes precedence over the fixed BsType, the opposite order from
            ' CheckAndSetFormParams.
            If Not String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) Then
                lsBaseType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, X)
            ElseIf Not String.IsNullOrEmpty(ioItemLocation.BsType) Then
                lsBaseType = ioItemLocation.BsType
            Else
                lsBaseType = String.Empty
            End If

            If Not String.IsNullOrEmpty(ioItemLocation.BsEntryColUid) Then
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, X), liBaseEntry)
            Else
                liBaseEntry = 0
            End If

            If Not String.IsNullOrEmpty(ioItemLocation.BsLineColUid) Then
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, X), liBaseLine)
            Else
                liBaseLine = 0
            End If

            lsXmlRowDataStr &= String.Format(lsXmlRowTmp, llItemLine.ToString(), ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, X),
                                             lsItemVer, ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, X),
                                             lsDistNumber, lcQty.ToString, lcTotalQty.ToString, liTotalObj, lsBaseType, liBaseEntry.ToString, liBaseLine.ToString)
        Next

        ' The second procedure argument is "Y" for batches and "N" otherwise.
        Dim lsIsCreateSn As String = IIf(ioItemLocation.BinLocation.ObjType = B3070.B3_SnBObjType.Batch, "Y", "N")
        lsSql = String.Format("exec B3_BtchBin_GetBinItemDetailForSelect '{0}', '{1}'", Replace(lsXmlRowDataStr, "'", "''"), lsIsCreateSn)
        Return lsSql
    End Function

    ''' <summary>
    ''' Replaces the ioDt_BinResult rows for one ioMtx_10 row's line and batch with the current
    ''' ioMtx_30 contents. Removing before appending keeps repeated saves from duplicating rows.
    ''' </summary>
    Private Sub SaveSelectedBin(ByVal liRow As Integer)
        ' A row of 0 or below means no row, for example when OK is pressed with no active row.
        If liRow <= 0 Then Return

        Dim llItemLine As Integer
        Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), llItemLine)
        Dim lsDistNumber As String = ioMtx_10.GetValue("DistNumber", liRow)

        ' A line id of 0, or one that does not parse, saves nothing.
        If llItemLine > 0 Then
            Dim lsWhere As String = "[ItemLine]=" & llItemLine.ToString() & " and [DistNumber]=""" & lsDistNumber & """"
            ioDt_BinResult.RemoveRecords(lsWhere)

            ' Pulls edits made in ioMtx_30, such as a changed SelectQty, into ioDt_SelectBin.
            ioMtx_30.FlushToDataSource()

            ' Rows whose quantity was set to 0 or less are dropped before copying; editing the
            ' quantity this way clears a pick.
            lsWhere = "[SelectQty] <= 0"
            ioDt_SelectBin.RemoveRecords(lsWhere)
            ExtMethods.CopyFromEx(ioDt_BinResult, ioDt_SelectBin, 0, ioDt_SelectBin.Rows.Count, True)
        End If

    End Sub

    ''' <summary>
    ''' Refills ioDt_SelectBin and ioList_SelectedBin from the ioDt_BinResult rows for the given
    ''' row's line and batch, then reloads ioMtx_30.
    ''' </summary>
    Private Sub LoadSelectedBin(ByVal liRow As Integer)
        If liRow <= 0 Then Return

        Me.MyForm.FreezeForm(
        Sub()
            Dim llItemLine As Integer
            Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), llItemLine)
            Dim llBinEntry As Integer
            Dim lsKey As String
            Dim lsDistNumber As String = ioMtx_10.GetValue("DistNumber", liRow)

            ioDt_SelectBin.Rows.Clear()
            ioList_SelectedBin.Clear()

            Dim lsWhere As String = String.Format("[ItemLine]={0} and [DistNumber]=""{1}""", llItemLine.ToString(), lsDistNumber)
            Dim laRecIndx() As Integer = ioDt_BinResult.SelectRecords(lsWhere)
            For Each liTmpRow As Integer In laRecIndx
                ExtMethods.CopyFromEx(ioDt_SelectBin, ioDt_BinResult, liTmpRow, 1, True)
                ' LineId is renumbered 1, 2, 3 in copy order; AutoSelectBin clicks this column to
                ' select rows.
                ioDt_SelectBin.SetValue("LineId", ioDt_SelectBin.Rows.Count - 1, ioDt_SelectBin.Rows.Count)

                Integer.TryParse(ExtMethods.GetValueStr(ioDt_BinResult, "BinEntry", liTmpRow), llBinEntry)
                lsKey = llItemLine.ToString() & "," & lsDistNumber & "," & llBinEntry.ToString()
                ' The key points at the row just copied, at index Count - 1. SortedList.Add throws
                ' on a repeated key, so ioDt_BinResult must hold only one row per bin for a given
                ' line and batch.
                ioList_SelectedBin.Add(lsKey, ioDt_SelectBin.Rows.Count - 1)
            Next
            ioMtx_30.LoadFromDataSource()
        End Sub)

    End Sub

    ''' <summary>
    ''' Refills ioDt_AvaBin for the given row. Quantities already committed for the same item,
    ''' version and batch are summed per BinEntry and sent as XML, together with the item, location,
    ''' object type, batch and base document, to B3_BtchBin_GetAvailableBinDtl.
    ''' </summary>
    Private Sub LoadAvailableBin(ByVal liRow As Integer)
        If liRow <= 0 Then Return

        Me.MyForm.FreezeForm(
        Sub()
            Dim lsItemCode As String = ioMtx_10.GetValue("ItemCode", liRow)
            Dim lsItemVer As String = ioMtx_10.GetValue("ItemVer", liRow)
            Dim lsLocCode As String = ioMtx_10.GetValue("LocCode", liRow)
            Dim lsDistNumber As String = ioMtx_10.GetValue("DistNumber", liRow)
            Dim lsBsType As String = ioMtx_10.GetValue("BaseType", liRow)
            Dim liBsEntry As Integer
            Integer.TryParse(ioMtx_10.GetValue("BaseEntry", liRow), liBsEntry)
            Dim liBsLine As Integer
            Integer.TryParse(ioMtx_10.GetValue("BaseLine", liRow), liBsLine)

            Dim liItemLine As Integer
            Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liItemLine)

            Dim lcBinSltQty As Decimal
            Dim llBinEntry As Integer
            Dim loBinTotalQty As New SortedList(Of Integer, Decimal)
            ' An empty version becomes "0" to match how ioDt_BinResult was filled.
            If String.IsNullOrEmpty(lsItemVer) Then lsItemVer = "0"

            ioDt_AvaBin.Rows.Clear()
            ' Without an item or a location there is nothing to query; ioMtx_20 is reloaded empty
            ' and Return leaves only the lambda.
            If String.IsNullOrEmpty(lsItemCode) OrElse String.IsNullOrEmpty(lsLocCode) Then
                ioMtx_20.LoadFromDataSource()
                Return
            End If
            Dim lsSql As String
            Dim lsXmlRowDataStr As String = String.Empty
            Dim lsXmlRowTmp As String = "<Row><BinEntry>{0}</BinEntry><SelectQty>{1}</SelectQty></Row>" & vbCrLf
            ' Sums the picks of all lines for this item, version and batch, including the current
            ' line.
            Dim laRecIndx() As Integer = ioDt_BinResult.SelectRecords("[ItemCode]=""" & lsItemCode & """ and [ItemVer]=""" & lsItemVer _
                                & """ and [DistNumber]=""" & lsDistNumber & """")
            For Each liTmpRow As Integer In laRecIndx
                Decimal.TryParse(ExtMethods.GetValueStr(ioDt_BinResult, "SelectQty", liTmpRow), lcBinSltQty)
                Integer.TryParse(ExtMethods.GetValueStr(ioDt_BinResult, "BinEntry", liTmpRow), llBinEntry)
                If loBinTotalQty.ContainsKey(llBinEntry) Then
                    loBinTotalQty(llBinEntry) += lcBinSltQty
                Else
                    loBinTotalQty.Add(llBinEntry, lcBinSltQty)
                End If
            Next

            '重复批次号的情况
            If Not String.IsNullOrEmpty(lsDistNumber) Then
                ' For a batch, the father's own bin rows of other lines with the same item,
                ' version and batch are added as well; rows of the current line are skipped
                ' because its picks already come from ioDt_BinResult.
                Dim laTmpRow() As Integer = DbDtMethods.SelectRecords(ioDbds_Bin, ioDt_Bin, "[" & ioItemLocation.BinLocation.ItemCodeColUid & "]=""" & lsItemCode _
                    & """ and [" & ioItemLocation.BinLocation.ItemVerColUid & "]=""" & lsItemVer & """ and [" & ioItemLocation.BinLocation.DistNumberColUid & "]=""" & lsDistNumber _
                    & """")
                For Each liTmpRow As Integer In laTmpRow
                    If DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, liTmpRow) = liItemLine.ToString Then
                        Continue For
                    End If
                    Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, liTmpRow), lcBinSltQty)
                    Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, liTmpRow), llBinEntry)
                    If loBinTotalQty.ContainsKey(llBinEntry) Then
                        loBinTotalQty(llBinEntry) += lcBinSltQty
                    Else
                        loBinTotalQty.Add(llBinEntry, lcBinSltQty)
                    End If
                Next
            End If

            ' One XML row per bin with its total; for example, bin 12 with 3 and 4 picked gives
            ' SelectQty 7.
            For Each laKeyValue As KeyValuePair(Of Integer, Decimal) In loBinTotalQty
                lsXmlRowDataStr &= String.Format(lsXmlRowTmp, laKeyValue.Key.ToString(), laKeyValue.Value.ToString())
            Next
            ' Every text argument has its quotes doubled for the T-SQL literal.
            lsSql = String.Format("exec B3_BtchBin_GetAvailableBinDtl '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}', '{8}'",
                                        Replace(lsItemCode, "'", "''"), Replace(lsItemVer, "'", "''"), Replace(lsLocCode, "'", "''"),
                                        ioItemLocation.BinLocation.ObjType, Replace(lsDistNumber, "'", "''"),
                                        Replace(lsBsType, "'", "''"), liBsEntry.ToString, liBsLine.ToString, Replace(lsXmlRowDataStr, "'", "''"))
            Dim loSBO_SP As boUIExt.DataTable = Me.GetDataTable("B3_Sql")
            loSBO_SP.ExecuteQuery(lsSql)

            If Not loSBO_SP.IsRowEmpty(0) Then
                ExtMethods.CopyFromEx(ioDt_AvaBin, loSBO_SP, 0, loSBO_SP.Rows.Count, False)
            End If

            ioMtx_20.LoadFromDataSource()
        End Sub)

    End Sub

    ''' <summary>
    ''' Enables Select only when some selected ioMtx_20 row has a positive SelectQty; the walk stops
    ''' at the first such row.
    ''' </summary>
    Private Sub SetBtnSelectEnabled()
        Dim lbFlag As Boolean = False
        Dim lcQty As Decimal
        Dim llNxtRow As Integer = ioMtx_20.GetNextSelectedRow(0, boUIExt.BoOrderType.ot_SelectionOrder)
        Do While llNxtRow > 0
            Decimal.TryParse(ioMtx_20.GetValue("SelectQty", llNxtRow), lcQty)
            If lcQty > 0 Then
                lbFlag = True
                Exit Do
            End If
            llNxtRow = ioMtx_20.GetNextSelectedRow(llNxtRow, boUIExt.BoOrderType.ot_SelectionOrder)
        Loop

        If lbFlag Then
            ioBtn_Select.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Enable, -1, boUIExt.BoModeVisualBehavior.mvb_True)
        Else
            ioBtn_Select.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Enable, -1, boUIExt.BoModeVisualBehavior.mvb_False)
        End If
    End Sub

    ''' <summary>
    ''' Enables UnSelect when at least one ioMtx_30 row is selected.
    ''' </summary>
    Private Sub SetBtnUnSelectEnabled()
        Dim llNxtRow As Integer = ioMtx_30.GetNextSelectedRow(0, boUIExt.BoOrderType.ot_SelectionOrder)
        If llNxtRow > 0 Then
            ioBtn_UnSelect.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Enable, -1, boUIExt.BoModeVisualBehavior.mvb_True)
        Else
            ioBtn_UnSelect.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Enable, -1, boUIExt.BoModeVisualBehavior.mvb_False)
        End If
    End Sub

    ''' <summary>
    ''' Moves the SelectQty of each selected ioMtx_20 row into ioDt_SelectBin for the active
    ''' ioMtx_10 row. It never lets the line's total exceed DocQuan, and it lowers each bin's
    ''' OpenQty to match.
    ''' </summary>
    Private Sub SelectBin()
        Me.MyForm.FreezeForm(
        Sub()
            Dim lcDocQty As Decimal
            Dim llLineId As Integer
            Dim lsItemCode As String
            Dim lsLocCode As String
            Dim lsDistNumber As String

            Dim lcTotalQty As Decimal
            Dim lcSltQty As Decimal
            Dim llNxtRow As Integer

            Dim lcCurOpenQty As Decimal
            Dim llCurBinEntry As Integer
            Dim lsCurKey As String
            Dim lcSltOnHand As Decimal
            Dim loRedundantRow As List(Of Integer) = New List(Of Integer)

            ' ioDt_ItemDetail rows match ioMtx_10 rows shifted by one, so moving Offset here makes
            ' both the reads and the SetValue calls at the end use the active line.
            ioDt_ItemDetail.Rows.Offset = ioMtx_10.ActiveRow - 1
            Decimal.TryParse(ExtMethods.GetValueStr(ioDt_ItemDetail, "DocQuan"), lcDocQty)
            Integer.TryParse(ExtMethods.GetValueStr(ioDt_ItemDetail, "ItemLine"), llLineId)
            lsItemCode = ExtMethods.GetValueStr(ioDt_ItemDetail, "ItemCode")
            lsLocCode = ExtMethods.GetValueStr(ioDt_ItemDetail, "LocCode")
            lsDistNumber = ExtMethods.GetValueStr(ioDt_ItemDetail, "DistNumber")

            ' Starts from the quantity already picked for the line, so the cap below counts it.
            For X As Integer = 0 To ioDt_SelectBin.Rows.Count - 1
                ioDt_SelectBin.Rows.Offset = X
                Decimal.TryParse(ExtMethods.GetValueStr(ioDt_SelectBin, "SelectQty"), lcSltQty)
                '这个 累加值算的是 已经被选择了 
                lcTotalQty += lcSltQty
            Next
            ' Pulls the quantities typed in ioMtx_20 into ioDt_AvaBin before they are read.
            ioMtx_20.FlushToDataSource()
            llNxtRow = ioMtx_20.GetNextSelectedRow(0, boUIExt.BoOrderType.ot_SelectionOrder)
            '记录第一个选择的行
            Dim llNextRowSave As Integer = llNxtRow
            Do While llNxtRow > 0
                ioDt_AvaBin.Rows.Offset = llNxtRow - 1
                Decimal.TryParse(ExtMethods.GetValueStr(ioDt_AvaBin, "SelectQty"), lcSltQty)
                ' Caps the row so the total reaches DocQuan at most: DocQuan 10 with 6 already
                ' picked and 7 asked gives 4, and any later row then gets 0 and is only reset.
                If lcTotalQty + lcSltQty > lcDocQty Then
                    lcSltQty = lcDocQty - lcTotalQty
                End If

                If lcSltQty > 0 Then
                    Integer.TryParse(ExtMethods.GetValueStr(ioDt_AvaBin, "BinEntry"), llCurBinEntry)
                    lsCurKey = llLineId.ToString & "," & lsDistNumber & "," & llCurBinEntry.ToString()
                    ' If the same bin is already picked for this line and batch, its quantity is
                    ' increased instead of adding a second row.
                    If ioList_SelectedBin.ContainsKey(lsCurKey) Then
                        ioDt_SelectBin.Rows.Offset = ioList_SelectedBin.Item(lsCurKey)
                        Decimal.TryParse(ExtMethods.GetValueStr(ioDt_SelectBin, "SelectQty"), lcSltOnHand)
                        lcSltOnHand += lcSltQty
                        ioDt_SelectBin.SetValue("SelectQty", lcSltOnHand.ToString())
                    Else
                        ' Rows.Add(1, True) is relied on to leave Offset on the new row, because
                        ' the SetValue calls below and the index stored in ioList_SelectedBin both
                        ' use the current offset.
                        ioDt_SelectBin.Rows.Add(1, True)
                        ioDt_SelectBin.SetValue("BinCode", ExtMethods.GetValueStr(ioDt_AvaBin, "BinCode"))
                        ioDt_SelectBin.SetValue("SelectQty", lcSltQty.ToString())
                        ioDt_SelectBin.SetValue("OnHand", ExtMethods.GetValueStr(ioDt_AvaBin, "OnHand"))
                        ioDt_SelectBin.SetValue("BinEntry", llCurBinEntry.ToString())
                        ioDt_SelectBin.SetValue("DistNumber", lsDistNumber)
                        ioDt_SelectBin.SetValue("ItemLine", llLineId.ToString())
                        ioDt_SelectBin.SetValue("ItemCode", ioMtx_10.GetValue("ItemCode", ioMtx_10.ActiveRow))
                        ioDt_SelectBin.SetValue("ItemVer", ioMtx_10.GetValue("ItemVer", ioMtx_10.ActiveRow))
                        ioDt_SelectBin.SetValue("LocCode", ioMtx_10.GetValue("LocCode", ioMtx_10.ActiveRow))
                        ioDt_SelectBin.SetValue("BaseType", ioMtx_10.GetValue("BaseType", ioMtx_10.ActiveRow))
                        ioDt_SelectBin.SetValue("BaseEntry", ioMtx_10.GetValue("BaseEntry", ioMtx_10.ActiveRow))
                        ioDt_SelectBin.SetValue("BaseLine", ioMtx_10.GetValue("BaseLine", ioMtx_10.ActiveRow))
                        ioDt_SelectBin.SetValue("ObjType", ioItemLocation.BinLocation.ObjType)
                        '记录 已经选择过的库位信息 
                        ioList_SelectedBin.Add(lsCurKey, ioDt_SelectBin.Rows.Offset)
                    End If

                    ' OpenQty is lowered by the quantity taken; a bin brought to exactly 0 is
                    ' listed for removal after the loop.
                    Decimal.TryParse(ExtMethods.GetValueStr(ioDt_AvaBin, "OpenQty"), lcCurOpenQty)
                    '为什么要这么做 有可能某个库位的 数量不够分配。
                    lcCurOpenQty -= lcSltQty
                    ioDt_AvaBin.SetValue("OpenQty", lcCurOpenQty.ToString())
                    ' SelectQty is reset so the same quantity is not moved again by a later press.
                    ioDt_AvaBin.SetValue("SelectQty", "0")
                    If lcCurOpenQty = 0 Then
                        loRedundantRow.Add(ioDt_AvaBin.Rows.Offset)
                    End If

                    lcTotalQty += lcSltQty
                Else

                    ioDt_AvaBin.SetValue("SelectQty", "0")
                End If
                llNxtRow = ioMtx_20.GetNextSelectedRow(llNxtRow, boUIExt.BoOrderType.ot_SelectionOrder)
            Loop
            '记录 可用库存 中的 已经选择的库存 行   防止出现 前面的库存已经分配完了 
            '为什么要移除掉（已经分配光的库存）避免下次选择时反复计算
            For X As Integer = loRedundantRow.Count - 1 To 0 Step -1
                ' Emptied bins are removed only after the loop, because removing them inside it
                ' would shift the offsets still being read through llNxtRow.
                ioDt_AvaBin.Rows.Remove(loRedundantRow.Item(X))

            Next


            ' OpenQty is what remains of DocQuan, TotalCreat is the picked total and TotalObj is
            ' the number of picked bins; SetLineData then pushes these figures into the active
            ' ioMtx_10 row.
            ioDt_ItemDetail.SetValue("OpenQty", Convert.ToString(lcDocQty - lcTotalQty))
            ioDt_ItemDetail.SetValue("TotalCreat", lcTotalQty.ToString)
            ioDt_ItemDetail.SetValue("TotalObj", ioDt_SelectBin.Rows.Count)

            ioMtx_10.SetLineData(ioMtx_10.ActiveRow)
            ioMtx_20.LoadFromDataSource()
            ioMtx_30.LoadFromDataSource()
            ' Reselects the row above the first row that was selected, if there is one: a first
            ' selected row of 3 leads to row 2 being selected, while row 1 leads to no selection.
            llNextRowSave -= 1
            If llNextRowSave > 0 AndAlso llNextRowSave <= ioMtx_20.VisualRowCount Then
                ioMtx_20.SelectRow(llNextRowSave, True, False)
            End If
            ' Selections and quantities have changed, so both buttons are re-evaluated.
            SetBtnSelectEnabled()
            SetBtnUnSelectEnabled()
        End Sub)
    End Sub

    ''' <summary>
    ''' Returns the selected ioMtx_30 rows to the available bins, removes them from ioDt_SelectBin,
    ''' then recomputes the active line's figures.
    ''' </summary>
    Private Sub UnSelectBin()
        Me.MyForm.FreezeForm(
        Sub()
            Dim llNxtRow As Integer = ioMtx_30.GetNextSelectedRow(0, boUIExt.BoOrderType.ot_SelectionOrder)
            Dim laSltBinUnSelect As New List(Of Integer)

            Do While llNxtRow > 0
                ' Matrix rows are 1-based; they are stored here as zero-based ioDt_SelectBin
                ' indices.
                laSltBinUnSelect.Add(llNxtRow - 1)
                llNxtRow = ioMtx_30.GetNextSelectedRow(llNxtRow, boUIExt.BoOrderType.ot_SelectionOrder)
            Loop

            ioDt_ItemDetail.Rows.Offset = ioMtx_10.ActiveRow - 1
            Dim llLineId As Integer
            Integer.TryParse(ExtMethods.GetValueStr(ioDt_ItemDetail, "ItemLine"), llLineId)

            Dim llBinEntry As Integer
            Dim lcSltQty As Decimal
            Dim lsDistNumber As String
            Dim liAvaRowIndex As Integer
            Dim lcAvaOpenQty As Decimal
            Dim lsKey As String
            For X As Integer = laSltBinUnSelect.Count - 1 To 0 Step -1
                ioDt_SelectBin.Rows.Offset = laSltBinUnSelect.Item(X)
                Integer.TryParse(ExtMethods.GetValueStr(ioDt_SelectBin, "BinEntry"), llBinEntry)
                Decimal.TryParse(ExtMethods.GetValueStr(ioDt_SelectBin, "SelectQty"), lcSltQty)
                lsDistNumber = ExtMethods.GetValueStr(ioDt_SelectBin, "DistNumber")

                ' A row with BinEntry 0 is removed without returning any quantity to ioDt_AvaBin.
                If llBinEntry > 0 Then
                    ' SelectRecord gives -1 when the bin is no longer listed, which happens after
                    ' SelectBin has removed a bin emptied to 0; the row is then added back with
                    ' the returned quantity as its OpenQty.
                    liAvaRowIndex = ioDt_AvaBin.SelectRecord("[BinEntry]=" & llBinEntry.ToString)
                    If liAvaRowIndex > -1 Then
                        ioDt_AvaBin.Rows.Offset = liAvaRowIndex
                        Decimal.TryParse(ExtMethods.GetValueStr(ioDt_AvaBin, "OpenQty"), lcAvaOpenQty)
                        lcAvaOpenQty += lcSltQty
                        ioDt_AvaBin.SetValue("OpenQty", lcAvaOpenQty.ToString())
                    Else
                        ioDt_AvaBin.Rows.Add(1, True)
                        ioDt_AvaBin.SetValue("BinCode", ExtMethods.GetValueStr(ioDt_SelectBin, "BinCode"))
                        ioDt_AvaBin.SetValue("OpenQty", lcSltQty.ToString())
                        ioDt_AvaBin.SetValue("SelectQty", "0")
                        ioDt_AvaBin.SetValue("OnHand", ExtMethods.GetValueStr(ioDt_SelectBin, "OnHand"))
                        ioDt_AvaBin.SetValue("BinEntry", llBinEntry.ToString())
                    End If
                    lsKey = llLineId.ToString & "," & lsDistNumber & "," & llBinEntry.ToString()
                    ' SortedList.Remove does nothing when the key is missing.
                    ioList_SelectedBin.Remove(lsKey)
                End If
                ioDt_SelectBin.Rows.Remove(laSltBinUnSelect.Item(X))

                ' Removing a row shifts later rows up by one, so stored indices above the removed
                ' one are decreased: removing index 1 of 0, 1, 2 turns 2 into 1. Only values
                ' change, so iterating the keys by position stays valid.
                For y As Integer = 0 To ioList_SelectedBin.Keys.Count - 1
                    lsKey = ioList_SelectedBin.Keys.Item(y)
                    If ioList_SelectedBin.Item(lsKey) > laSltBinUnSelect.Item(X) Then
                        ioList_SelectedBin.Item(lsKey) -= 1
                    End If
                Next
            Next

            ' The line total is summed again from the rows that remain.
            Dim lcTotalQty As Decimal
            For X As Integer = 0 To ioDt_SelectBin.Rows.Count - 1
                ioDt_SelectBin.Rows.Offset = X
                Decimal.TryParse(ExtMethods.GetValueStr(ioDt_SelectBin, "SelectQty"), lcSltQty)
                lcTotalQty += lcSltQty
            Next

            ioDt_ItemDetail.Rows.Offset = ioMtx_10.ActiveRow - 1
            Dim lcDocQty As Decimal
            Decimal.TryParse(ExtMethods.GetValueStr(ioDt_ItemDetail, "DocQuan"), lcDocQty)
            ioDt_ItemDetail.SetValue("OpenQty", Convert.ToString(lcDocQty - lcTotalQty))
            ioDt_ItemDetail.SetValue("TotalCreat", lcTotalQty.ToString)
            ioDt_ItemDetail.SetValue("TotalObj", ioDt_SelectBin.Rows.Count)

            ioMtx_10.SetLineData(ioMtx_10.ActiveRow)
            ioMtx_20.LoadFromDataSource()
            ioMtx_30.LoadFromDataSource()
            SetBtnSelectEnabled()
            SetBtnUnSelectEnabled()
        End Sub)

    End Sub

    ''' <summary>
    ''' Replaces the active line's picks with an automatic fill. Every picked bin is first returned;
    ''' then available rows get their free quantity in matrix order until DocQuan is covered, and
    ''' SelectBin applies them with its DocQuan cap.
    ''' </summary>
    Private Sub AutoSelectBin()
        Dim liActRw = ioMtx_10.ActiveRow
        If liActRw <= 0 Then Return

        Dim lcSbSltQty As Decimal
        Dim lcDocQty As Decimal

        '选择全部未选择的计划库位
        For liRow As Integer = 1 To ioMtx_30.VisualRowCount
            ' A Ctrl click on the LineId cell adds the row to the selection without clearing the
            ' others, so every row ends up selected for UnSelectBin.
            If Not ioMtx_30.IsRowSelected(liRow) Then
                ioMtx_30.Columns("LineId").Cells(liRow).Click(boUIExt.BoCellClickType.ct_Regular, boUIExt.BoModifiersEnum.mt_CTRL)
            End If
        Next

        '取消全部已选库位
        UnSelectBin()

        ' lcSbSltQty counts down the quantity still to cover.
        Decimal.TryParse(ioMtx_10.GetValue("DocQuan", liActRw), lcSbSltQty)
        lcDocQty = lcSbSltQty

        Dim lcAvaQty As Decimal
        Dim lcAllocQty As Decimal
        Dim lcSltQty As Decimal

        '设置全部可用库位的选择数量
        For liRow As Integer = 1 To ioMtx_20.VisualRowCount
            Decimal.TryParse(ioMtx_20.GetValue("OpenQty", liRow), lcAvaQty)
            Decimal.TryParse(ioMtx_20.GetValue("AllocQty", liRow), lcAllocQty)
            ' A bin's free quantity is its OpenQty minus its AllocQty.
            lcSltQty = lcAvaQty - lcAllocQty
            ioMtx_20.SetValue("SelectQty", liRow, lcSltQty.ToString())
            lcSbSltQty -= lcSltQty

            If Not ioMtx_20.IsRowSelected(liRow) Then
                ioMtx_20.Columns("LineId").Cells(liRow).Click(boUIExt.BoCellClickType.ct_Regular, boUIExt.BoModifiersEnum.mt_CTRL)
            End If

            ' Stops once the chosen rows cover DocQuan: DocQuan 10 with free quantities 6 then 8
            ' picks both rows (10 - 6 - 8 = -4), and SelectBin then takes 6 and 4.
            If lcSbSltQty <= 0 Then Exit For
        Next

        SelectBin()
    End Sub

    ''' <summary>
    ''' Called by the father through B3_AutoSelectRowMtx10. It does nothing when ioMtx_10 is empty
    ''' or already has a selection. Otherwise it selects the row matching the father's active line
    ''' and batch, or row 1 when the father has no active row or its line is not listed.
    ''' </summary>
    Private Sub AutoSelectRowMtx10()
        If ioMtx_10 Is Nothing OrElse ioMtx_10.VisualRowCount <= 0 _
            OrElse ioMtx_10.GetNextSelectedRow(0, boUIExt.BoOrderType.ot_SelectionOrder) > 0 Then
            Return
        End If

        Dim liRow As Integer = ioMtx_ItemDetail.ActiveRow
        If liRow <= 0 Then
            liRow = 1
        Else
            Dim llLineId As Integer
            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRow), llLineId)
            Dim lsDistNumber As String
            If ioItemLocation.BinLocation.ObjType = B3070.B3_SnBObjType.Batch Then
                lsDistNumber = ioMtx_ItemDetail.GetValue(ioItemLocation.DistNumberColUid, liRow)
            Else
                lsDistNumber = String.Empty
            End If

            Dim llItemLine As Integer
            Dim lsDistNum As String
            liRow = 1
            For X As Integer = 1 To ioMtx_10.VisualRowCount
                Integer.TryParse(ioMtx_10.GetValue("ItemLine", X), llItemLine)
                lsDistNum = ioMtx_10.GetValue("DistNumber", X)
                ' For non-batch objects both batch values are empty, so only the line id decides
                ' the match.
                If llLineId = llItemLine AndAlso lsDistNumber = lsDistNum Then
                    liRow = X
                    Exit For
                End If
            Next
        End If

        If Not ioMtx_10.IsRowSelected(liRow) Then
            ioMtx_10.SelectRow(liRow, True, False)
        End If
    End Sub

End Class
