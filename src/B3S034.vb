' Lets the user assign storage bins, with quantities, to the lines of a parent form, and writes
' the result back into that parent's bin data source. On creation, CheckAndSetFormParams reads the
' ItemLocation registration and binds the parent form, its line matrix and its bin source. It then
' turns the parent's existing bin rows into the BinResult table through a stored procedure, and
' LoadItemDetail fills Mtx_10 with one row per parent line. BinResult holds the working allocation
' for every line, while SelectBin, shown in Mtx_20, holds only the rows of the active Mtx_10 line.
' SaveSelectedBin and LoadSelectedBin move rows between the two whenever the active line changes,
' and RefreshItemQty recomputes that line's totals. Automatic allocation calls a stored procedure
' per line. Pressing OK copies BinResult into the parent's bin source and asks the parent to
' refresh.
Imports Sap.Data.Hana
Imports Ti.Utils.HanaDAC
Imports Ti.Utils.HanaDAC.HanaObjects
Imports boUIExt
Imports B3070

''' <summary>
''' Form class driven entirely by the FormExt events it handles; all state lives in the fields below
''' and is filled once at creation.
''' </summary>
Public NotInheritable Class B3S034
    Inherits FormExt


    Public Sub New()
    End Sub

    Private WithEvents ioBtn_OK As Button
    Private WithEvents ioBtn_AutoAlloc As ButtonCombo

    ''' <summary>
    ''' Parent form found through the registration; it supplies the line matrix and the bin source,
    ''' and receives the result on OK.
    ''' </summary>
    Private ioForm_Father As Form

    Private WithEvents ioMtx_10 As Matrix
    Private WithEvents ioMtx_20 As Matrix
    ''' <summary>
    ''' The parent's line matrix, read only through the column uids held in ioItemLocation.
    ''' </summary>
    Private ioMtx_ItemDetail As Matrix

    Private ioStatic_LSltBin As StaticText

    ''' <summary>
    ''' For each location, exactly one of the DBDataSource and DataTable fields is set and the other
    ''' is Nothing; every DbDtMethods call below receives both.
    ''' </summary>
    Private ioDbds_Batch As DBDataSource
    Private ioDbds_Bin As DBDataSource


    ''' <summary>
    ''' Source of Mtx_10: one row per parent line (and batch) with DocQuan, OpenQty, TotalCreat and
    ''' TotalObj, which RefreshItemQty keeps current.
    ''' </summary>
    Private ioDt_ItemDetail As DataTable
    ''' <summary>
    ''' Source of Mtx_20; holds only the rows of the Mtx_10 line being edited, plus at most one
    ''' blank trailing row for the next entry.
    ''' </summary>
    Private ioDt_SelectBin As DataTable
    ''' <summary>
    ''' Working allocation for all lines, matched by ItemLine and DistNumber; OK copies it back to
    ''' the parent.
    ''' </summary>
    Private ioDt_BinResult As DataTable
    Private ioDt_Batch As DataTable
    Private ioDt_Bin As DataTable

    ''' <summary>
    ''' Overwritten in CheckAndSetFormParams, which first sets it to False and then takes the
    ''' parent's answer if it is a Boolean.
    ''' </summary>
    Private ibFormReadOnly As Boolean = True

    ''' <summary>
    ''' Registration object taken from the form params; it names the parent form, matrix, columns
    ''' and data sources used throughout.
    ''' </summary>
    Private ioItemLocation As ItemLocation

    ''' <summary>
    ''' The order of calls matters: CheckAndSetFormParams binds the parent's matrix and bin source
    ''' that GenItemDetailSql reads, and it sets ibFormReadOnly before SetItemEnabled uses it.
    ''' </summary>
    Private Sub B3S034_On_Form_Create( _
        ByVal BeforeAction As Boolean, _
        ByVal CreationParam As FormCreationParams, _
        ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create

        If BeforeAction = False Then
            ioBtn_OK = GetItemSpecific("1")
            ioBtn_AutoAlloc = GetItemSpecific("AutoAlloc")

            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_20 = GetItemSpecific("Mtx_20")

            ioStatic_LSltBin = GetItemSpecific("LSltBin")

            ioDt_ItemDetail = GetDataTable("ItemDetail")
            ioDt_SelectBin = GetDataTable("SelectBin")
            ioDt_BinResult = GetDataTable("BinResult")

            ' Entry "1" allocates the active line only and entry "2" allocates all lines; "2" is
            ' preselected, and PressAfterSelected makes choosing an entry fire the press handler.
            ioBtn_AutoAlloc.ValidValues.Add("1", "分配库位")
            ioBtn_AutoAlloc.ValidValues.Add("2", "批量分配库位")
            ioBtn_AutoAlloc.Select("2", BoSearchKey.psk_ByValue)
            ioBtn_AutoAlloc.PressAfterSelected = True

            ' Mtx_10 selects rows automatically so that the active row drives which line Mtx_20
            ' shows; Mtx_20 allows a single selection.
            ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
            ioMtx_10.AutoSelectRow = True
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            ioMtx_20.AutoSelectRow = True

            CheckAndSetFormParams()
            LoadItemDetail()
            SetItemEnabled()
        End If

    End Sub

    Private Sub B3S034_On_Form_Resize( _
        ByVal FormUID As String, _
        ByVal pVal As ItemEvent, _
        ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize

        ' The ioBtn_OK check skips resize events that arrive before B3S034_On_Form_Create has
        ' bound the controls.
        If pVal.BeforeAction = False AndAlso ioBtn_OK IsNot Nothing Then
            ' Mtx_10 fills down to 20 units above the label and across the form with equal
            ' margins; Mtx_20 takes the same width and fills down to 20 units above the OK button.
            ioMtx_10.Item.Height = ioStatic_LSltBin.Item.Top - ioMtx_10.Item.Top - 20
            ioMtx_10.Item.Width = MyForm.Width - 2 * ioMtx_10.Item.Left - 20

            ioMtx_20.Item.Width = ioMtx_10.Item.Width
            ioMtx_20.Item.Height = ioBtn_OK.Item.Top - ioMtx_20.Item.Top - 20
        End If
    End Sub

    Private Sub ioBtn_AutoAlloc_On_Pressed(ByVal FormUID As String, _
         ByVal pVal As ItemEvent, _
         ByRef BubbleEvent As Boolean) Handles ioBtn_AutoAlloc.On_Pressed
        If pVal.BeforeAction = False Then


            ' The chosen entry's value is one of the keys added at form creation: "1" for the
            ' active row, "2" for all rows.
            Select Case ioBtn_AutoAlloc.Selected.Value
                Case "1"
                    ' The single-line case: AllocBin replaces this line's rows in BinResult,
                    ' LoadSelectedBin shows them in Mtx_20, and RefreshItemQty recomputes totals
                    ' from the rows just loaded.
                    Dim liActiveRow As Integer = ioMtx_10.ActiveRow
                    Dim liItemLine As Integer
                    Dim lsDistNumber As String

                    If liActiveRow > 0 Then
                        ' A failed parse leaves liItemLine at 0, and AllocBin exits without change
                        ' for any line number of 0 or less.
                        Integer.TryParse(ioMtx_10.GetValue("ItemLine", liActiveRow), liItemLine)
                        lsDistNumber = ioMtx_10.GetValue("DistNumber", liActiveRow)
                        AllocBin(liItemLine, lsDistNumber)
                        LoadSelectedBin(liActiveRow)
                        RefreshItemQty(liActiveRow)
                    Else
                        Throw New UIException("B3", "B3S034", "没有选中行", Nothing)
                    End If

                Case "2"
                    Dim liActiveRow As Integer
                    Dim liItemLine As Integer
                    Dim lsDistNumber As String

                    If ioMtx_10.VisualRowCount = 0 Then Throw New UIException("B3", "B3S034", "单据行为空", Nothing)

                    ' A non-empty BinResult means some line already has bins; the user must
                    ' confirm with the first button, otherwise an empty UIException stops the
                    ' action.
                    If ioDt_BinResult.IsEmpty = False Then
                        If MessageBox("B3S0120001", "部分行已分配库位，批量分配库位会删除已分配信息，是否继续？", Nothing, 1, "是", "否", "") <> 1 Then
                            Throw New UIException("")
                        End If
                    End If

                    ' The active row is remembered so that, after the loop has left Mtx_20 showing
                    ' the last line, the user's line is shown again; row 1 is used when none is
                    ' active.
                    liActiveRow = ioMtx_10.ActiveRow
                    If liActiveRow <= 0 Then
                        liActiveRow = 1
                    End If
                    ' The per-row order is needed: RefreshItemQty sums SelectBin, which
                    ' LoadSelectedBin has just filled with row X's new rows.
                    For X As Integer = 1 To ioMtx_10.VisualRowCount
                        Integer.TryParse(ioMtx_10.GetValue("ItemLine", X), liItemLine)
                        lsDistNumber = ioMtx_10.GetValue("DistNumber", X)
                        AllocBin(liItemLine, lsDistNumber)

                        LoadSelectedBin(X)
                        RefreshItemQty(X)
                    Next

                    LoadSelectedBin(liActiveRow)
                    SetStatusBarMessage("B3S0120002", "分配完成", Nothing, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Success)
            End Select
        End If
    End Sub

    Private Sub ioBtn_OK_On_Pressed(ByVal FormUID As String, _
     ByVal pVal As ItemEvent, _
     ByRef BubbleEvent As Boolean) Handles ioBtn_OK.On_Pressed
        ' Runs on the before pass, so the parent is updated before the form's default OK handling.
        If pVal.BeforeAction = True Then
            Dim llItemLine As Integer
            Dim llDest As Integer
            Dim ldQuantity As Decimal

            Dim lsRowFilter As String

            ' Saving first moves the active line's pending Mtx_20 edits into BinResult before it
            ' is copied.
            SaveSelectedBin(ioMtx_10.ActiveRow)

            ' In read-only mode, or with no lines, nothing is written back and the parent is not
            ' notified.
            If ibFormReadOnly = False AndAlso ioMtx_10.VisualRowCount > 0 Then
                Dim llOnlyLine As Integer = -1
                ' A bin source holding one row with an empty bin code is treated as a blank
                ' placeholder and cleared entirely rather than filtered.
                If DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) = 1 AndAlso String.IsNullOrEmpty(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, 0)) Then
                    DbDtMethods.Clear(ioDbds_Bin, ioDt_Bin)
                Else
                    ' Only rows of this registration's object type are removed, so rows of other
                    ' object types in the same source stay untouched.
                    lsRowFilter = String.Format("[{0}]=""{1}""", ioItemLocation.BinLocation.ObjTypeColUid, ioItemLocation.BinLocation.ObjType)
                    ' For Create and Update, and for the new batches of one line (NewBin, IB),
                    ' removal is further limited to the item line in the first row of Mtx_10. Rows
                    ' of other item lines stay in the bin source.
                    If ioItemLocation.FormOpType = B3_FormOpType.Create OrElse ioItemLocation.FormOpType = B3_FormOpType.Update _
                        OrElse ioItemLocation.FormOpType = B3_FormOpType.NewBin OrElse ioItemLocation.FormOpType = B3_FormOpType.IB Then
                        lsRowFilter = lsRowFilter & String.Format(" and [{0}]={1}", ioItemLocation.BinLocation.ItemLineColUid, ioMtx_10.GetValue("ItemLine", 1))
                        Integer.TryParse(ioMtx_10.GetValue("ItemLine", 1), llOnlyLine)
                    End If

                    DbDtMethods.RemoveRecords(ioDbds_Bin, ioDt_Bin, lsRowFilter)
                End If

                ' Every row of BinResult is appended, not just the active line's, except where
                ' removal was limited to one item line above: then only that line's rows. That is
                ' why SaveSelectedBin must run first, so the active row's latest edits are included.
                For X As Integer = 0 To ioDt_BinResult.Rows.Count - 1
                    ' Offset positions the current row that the GetValueStr calls without an index
                    ' read.
                    ioDt_BinResult.Rows.Offset = X
                    Integer.TryParse(ioDt_BinResult.GetValueStr("ItemLine"), llItemLine)
                    ' llOnlyLine stays -1 when removal was not limited to one line, so no row is
                    ' skipped.
                    If llOnlyLine >= 0 AndAlso llItemLine <> llOnlyLine Then Continue For
                    ' A record is inserted at the current end, and GetOffset then gives the index
                    ' of that new record for the SetValue calls.
                    DbDtMethods.InsertRecord(ioDbds_Bin, ioDt_Bin, DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin), True)
                    llDest = DbDtMethods.GetOffset(ioDbds_Bin, ioDt_Bin)

                    Decimal.TryParse(ioDt_BinResult.GetValueStr("Quantity"), ldQuantity)
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, llDest, llItemLine.ToString())
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, llDest, ldQuantity.ToString())
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, llDest, ioDt_BinResult.GetValueStr("BinEntry"))
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, llDest, ioDt_BinResult.GetValueStr("DistNumber"))
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, llDest, ioItemLocation.BinLocation.ObjType)

                    ' The optional columns are written only when the registration names them, so
                    ' sources without those columns still work.
                    If String.IsNullOrEmpty(ioItemLocation.BinLocation.BinCodeUid) = False Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, llDest, ioDt_BinResult.GetValueStr("BinCode"))
                    End If
                    If String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) = False Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, llDest, ioDt_BinResult.GetValueStr("ItemCode"))
                    End If
                    If String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemVerColUid) = False Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, llDest, ioDt_BinResult.GetValueStr("ItemVer"))
                    End If
                    If String.IsNullOrEmpty(ioItemLocation.BinLocation.LocCodeColUid) = False Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, llDest, ioDt_BinResult.GetValueStr("LocCode"))
                    End If
                Next

                ' The parent refreshes its view of the allocation for this registration key, and a
                ' parent in OK mode is moved to Update mode so it treats the document as changed.
                ioForm_Father.InvokeMethod("B3_RefreshBinAlloc", ioItemLocation.RegKey)
                If ioForm_Father.Mode = BoFormMode.fm_OK_MODE Then
                    ioForm_Father.Mode = BoFormMode.fm_UPDATE_MODE
                End If
            End If
        End If
    End Sub

    Private Sub B3S034_On_InvokeMethod(ByVal MethodName As String, ByVal Params() As Object, ByRef Result As Object) _
        Handles Me.On_InvokeMethod

        ' Lets the parent ask this form to choose a row in Mtx_10 through InvokeMethod.
        Select Case MethodName
            Case "B3_AutoSelectRowMtx10"
                AutoSelectRowMtx10()
        End Select
    End Sub

    Private Sub ioMtx_10_On_RowChange(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowChange
        ' SelectBin is saved into BinResult on the before pass and rebuilt on the after pass, so
        ' edits in Mtx_20 are kept before the rows shown change.
        If pVal.BeforeAction = True Then
            SaveSelectedBin(pVal.Row)
        Else
            LoadSelectedBin(pVal.Row)
        End If
    End Sub

    Private Sub ioMtx_20_On_ChooseFromList(ByVal FormUID As String, ByVal pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_ChooseFromList
        ' Only a completed choice on the BinCode column that returned at least one object is
        ' handled.
        If pVal.BeforeAction = False AndAlso pVal.AffectsRowCount > 0 Then
            If pVal.ColUID = "BinCode" Then
                Dim liItemActiveRow As Integer
                Dim ldOldQty As Decimal
                Dim ldNewQty As Decimal

                liItemActiveRow = ioMtx_10.ActiveRow
                If liItemActiveRow > 0 Then
                    ' Positioning SelectBin on the matrix row and pulling the row's data in keeps
                    ' the table in step with what the list just filled into the matrix.
                    ioDt_SelectBin.Rows.Offset = pVal.Row - 1
                    ioMtx_20.GetLineData(pVal.Row)
                    ' The list fills in the bin code; its entry comes with the chosen bin.
                    ioDt_SelectBin.SetValue("BinEntry", pVal.SelectedObjects.GetValue("AbsEntry", 0))

                    Decimal.TryParse(ioDt_SelectBin.GetValueStr("Quantity"), ldOldQty)

                    ' A bin picked on a row without a quantity gets the line's whole open
                    ' quantity: with OpenQty 10, the row gets 10 and RefreshItemQty then brings
                    ' OpenQty to 0.
                    If ldOldQty <= 0 Then
                        ioDt_ItemDetail.Rows.Offset = liItemActiveRow - 1
                        ioMtx_10.GetLineData(liItemActiveRow)
                        Decimal.TryParse(ioDt_ItemDetail.GetValueStr("OpenQty"), ldNewQty)
                        ioDt_SelectBin.SetValue("Quantity", ldNewQty.ToString())
                        ioMtx_20.SetLineData(pVal.Row)

                        RefreshItemQty(liItemActiveRow)
                    End If

                    ' OpenQty is read again after any refresh; a blank row is added only while
                    ' quantity remains open and the last row already has a bin, so at most one
                    ' blank row trails.
                    Decimal.TryParse(ioMtx_10.GetValue("OpenQty", ioMtx_10.ActiveRow), ldNewQty)

                    If ldNewQty > 0 AndAlso String.IsNullOrEmpty(ioDt_SelectBin.GetValueStr("BinCode", ioDt_SelectBin.Rows.Count - 1)) = False Then
                        ioDt_SelectBin.Rows.Add(1, True)
                        ioMtx_20.AddRow(1, ioMtx_20.VisualRowCount)
                    End If

                End If
            End If
        End If
    End Sub

    Private Sub ioMtx_20_On_RowAdd(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowAdd
        ' Fills a newly added Mtx_20 row with the identity of the active Mtx_10 line, so every
        ' SelectBin row carries the ItemLine and DistNumber that SaveSelectedBin and
        ' LoadSelectedBin match on.
        Dim liItemActiveRow As Integer
        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lsLocCode As String
        Dim lsBaseType As String
        Dim llBaseEntry As Integer
        Dim llBaseLine As Integer
        Dim llItemLine As Integer
        Dim lsDistNumber As String

        If BeforeAction = False Then

            liItemActiveRow = ioMtx_10.ActiveRow
            ' Without an active Mtx_10 line the new row is left as the matrix created it.
            If liItemActiveRow > 0 Then
                lsItemCode = ioMtx_10.GetValue("ItemCode", liItemActiveRow)
                lsItemVer = ioMtx_10.GetValue("ItemVer", liItemActiveRow)
                lsLocCode = ioMtx_10.GetValue("LocCode", liItemActiveRow)
                lsDistNumber = ioMtx_10.GetValue("DistNumber", liItemActiveRow)
                lsBaseType = ioMtx_10.GetValue("BaseType", liItemActiveRow)
                Integer.TryParse(ioMtx_10.GetValue("BaseEntry", liItemActiveRow), llBaseEntry)
                Integer.TryParse(ioMtx_10.GetValue("BaseLine", liItemActiveRow), llBaseLine)
                Integer.TryParse(ioMtx_10.GetValue("ItemLine", liItemActiveRow), llItemLine)

                ioDt_SelectBin.Rows.Offset = StartRow - 1
                ioMtx_20.GetLineData(StartRow)

                ' The new LineId is one above the highest LineId already in SelectBin.
                ioDt_SelectBin.SetValue("LineId", Convert.ToString(ioDt_SelectBin.GetMaxId("LineId") + 1))
                ioDt_SelectBin.SetValue("ItemLine", llItemLine.ToString())
                ioDt_SelectBin.SetValue("ItemCode", lsItemCode)
                ioDt_SelectBin.SetValue("ItemVer", lsItemVer)
                ioDt_SelectBin.SetValue("LocCode", lsLocCode)
                ioDt_SelectBin.SetValue("DistNumber", lsDistNumber)
                ioDt_SelectBin.SetValue("BaseType", lsBaseType)
                ioDt_SelectBin.SetValue("BaseEntry", llBaseEntry.ToString())
                ioDt_SelectBin.SetValue("BaseLine", llBaseLine.ToString())

                ioMtx_20.SetLineData(StartRow)
            End If
        End If
    End Sub


    Private Sub ioMtx_20_On_Validate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Validate
        ' Only a changed value in the Quantity column is checked, and only on the before pass.
        If pVal.BeforeAction = True AndAlso pVal.ItemChanged = True AndAlso pVal.ColUID = "Quantity" Then
            If pVal.Row > 0 Then
                Dim ldCurrQty As Decimal
                Dim ldOpenQty As Decimal

                ioDt_SelectBin.Rows.Offset = pVal.Row - 1
                ioMtx_20.GetLineData(pVal.Row)

                Decimal.TryParse(ioDt_SelectBin.GetValueStr("Quantity"), ldCurrQty)
                ' A quantity of zero or less raises an exception, so a positive quantity is
                ' required on every edited bin row.
                If ldCurrQty <= 0 Then
                    Throw New Exception("库位数量必须大于0")
                End If

                ' RefreshItemQty raises its own exception when the bin quantities add up to more
                ' than the line's document quantity.
                RefreshItemQty(ioMtx_10.ActiveRow)

                Decimal.TryParse(ioMtx_10.GetValue("OpenQty", ioMtx_10.ActiveRow), ldOpenQty)

                ' Same rule as after a bin choice: append one blank row only while quantity stays
                ' open and the last row has a bin code.
                If ldOpenQty > 0 AndAlso String.IsNullOrEmpty(ioDt_SelectBin.GetValueStr("BinCode", ioDt_SelectBin.Rows.Count - 1)) = False Then
                    ioDt_SelectBin.Rows.Add(1, True)
                    ioMtx_20.AddRow(1, ioMtx_20.VisualRowCount)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the registration, binds the parent's objects, settles read-only mode and builds
    ''' BinResult from the parent's existing bin rows; an absent ItemLocation param stops form
    ''' creation with an exception.
    ''' </summary>
    Private Sub CheckAndSetFormParams()
        Dim lioDt_Sql As DataTable

        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lsLocCode As String

        Dim lsItemRow As String

        Dim liBinEntry As Integer
        Dim ldQuantity As Decimal
        Dim llItemLine As Integer
        Dim llDetailIdx As Integer

        Dim lsDistNumber As String
        Dim lsObjType As String

        Dim liBaseEntry As Integer
        Dim liBaseLine As Integer
        Dim lsBaseType As String

        Dim lsSql As String

        lioDt_Sql = GetDataTable("B3_Sql")

        'Get and check the form params
        If MyForm.Params.Contains("ItemLocation") Then
            ioItemLocation = MyForm.Params("ItemLocation").Value
        Else
            Throw New UIException("B3", "B3S034", "缺少注册信息！", Nothing)
        End If

        ioForm_Father = MyApplication.Forms.Item(ioItemLocation.FatherFormUid)

        'bug#1343, 这一个控件在某些情况下无法count到
        ioMtx_ItemDetail = ioForm_Father.Items.Item(ioItemLocation.MatrixUid).Specific

        'batch
        If ioItemLocation.BatchLocation IsNot Nothing Then
            If ioItemLocation.BatchLocation.DataSourceType = B3_DataSourceType.DBDataSource Then
                ioDbds_Batch = ioForm_Father.DataSources.DBDataSources(ioItemLocation.BatchLocation.DbdsBatchUid)
                ioDt_Batch = Nothing
            Else
                ioDbds_Batch = Nothing
                ioDt_Batch = ioForm_Father.DataSources.DataTables(ioItemLocation.BatchLocation.DtBatchUid)
            End If
        End If


        ' The registration's data source type decides whether the bin rows are read from a
        ' DBDataSource or a DataTable of the parent.
        If ioItemLocation.BinLocation.DataSourceType = B3_DataSourceType.DBDataSource Then
            ioDbds_Bin = ioForm_Father.DataSources.DBDataSources(ioItemLocation.BinLocation.DbdsBinUid)
            ioDt_Bin = Nothing
        Else
            ioDbds_Bin = Nothing
            ioDt_Bin = ioForm_Father.DataSources.DataTables(ioItemLocation.BinLocation.DtBinUid)
        End If

        ' The batch number column is shown only when bins are assigned per batch.
        If ioItemLocation.BinLocation.ObjType = B3_SnBObjType.Batch Then
            ioMtx_10.Columns("DistNumber").Visible = True
        Else
            ioMtx_10.Columns("DistNumber").Visible = False
        End If


        ibFormReadOnly = False
        Dim lvFormReadOnly As Object
        ' The parent may answer B3_IsBtchBinReadOnly; any result that is not a Boolean, including
        ' Nothing, leaves the form editable.
        lvFormReadOnly = ioForm_Father.InvokeMethod("B3_IsBtchBinReadOnly", Nothing)
        If lvFormReadOnly IsNot Nothing AndAlso ibFormReadOnly.GetType Is lvFormReadOnly.GetType Then
            ibFormReadOnly = lvFormReadOnly
        End If

        ' BinResult is rebuilt from scratch from the parent's current bin rows.
        ioDt_BinResult.Rows.Clear()


        lsItemRow = String.Empty

        Dim lsItemRowTemplate As String = "<Row><ItemCode>{0}</ItemCode><ItemVer>{1}</ItemVer><LocCode>{2}</LocCode>" & _
                                "<ItemLine>{3}</ItemLine><DistNumber>{4}</DistNumber><BinEntry>{5}</BinEntry><CreatedQty>{6}</CreatedQty>" & _
                                "<BaseType>{7}</BaseType><BaseEntry>{8}</BaseEntry><BaseLine>{9}</BaseLine><ObjType>{10}</ObjType></Row>" & ControlChars.NewLine

        ' The loop runs backwards because RemoveRecord at the mismatch check deletes rows from the
        ' source, and going from the end keeps the indexes of unvisited rows valid.
        For X As Integer = DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) - 1 To 0 Step -1
            lsObjType = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, X)
            ' Rows of other object types are ignored and never removed.
            If lsObjType = ioItemLocation.BinLocation.ObjType Then
                Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, X), ldQuantity)
                Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, X), llItemLine)
                Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, X), liBinEntry)
                lsDistNumber = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, X)

                llDetailIdx = 1
                lsItemCode = String.Empty
                lsItemVer = String.Empty
                lsLocCode = String.Empty
                lsBaseType = String.Empty

                ' Linear search for the parent matrix row whose line id equals the bin row's item
                ' line; with no match lsItemCode stays empty and the bin row is left out of the
                ' XML.
                Do While llDetailIdx <= ioMtx_ItemDetail.VisualRowCount
                    If (llItemLine.ToString() = ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, llDetailIdx)) Then
                        lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, llDetailIdx)
                        lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, llDetailIdx)
                        ' An empty item version becomes "0", the same default GenItemDetailSql
                        ' sends for the line.
                        lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)
                        lsLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, llDetailIdx)

                        If String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) = False Then
                            ' When the registration names an item code column, a bin row whose
                            ' item, version or location no longer match its parent line is deleted
                            ' from the parent's source and skipped.
                            If lsItemCode <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, X) OrElse _
                               lsItemVer <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, X) OrElse _
                               lsLocCode <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, X) Then
                                DbDtMethods.RemoveRecord(ioDbds_Bin, ioDt_Bin, X)
                                Continue For
                            End If
                        End If

                        ' Base document data is sent when either a fixed base type or a base type
                        ' column is registered; here the fixed type wins, and the entry and line
                        ' come from the parent matrix.
                        If String.IsNullOrEmpty(ioItemLocation.BsType) = False OrElse String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) = False Then
                            If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                                lsBaseType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, llDetailIdx)
                            Else
                                lsBaseType = ioItemLocation.BsType
                            End If

                            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, llDetailIdx), liBaseEntry)

                            If String.IsNullOrEmpty(ioItemLocation.BsLineColUid) = False Then
                                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, llDetailIdx), liBaseLine)
                            Else
                                liBaseLine = 0
                            End If
                        Else
                            lsBaseType = String.Empty
                            liBaseEntry = 0
                            liBaseLine = 0
                        End If

                        Exit Do
                    End If
                    llDetailIdx += 1
                Loop

                If String.IsNullOrEmpty(lsItemCode) = False Then
                    ' Each kept bin row becomes one Row element; because of the backward loop the
                    ' rows appear in reverse source order.
                    lsItemRow = lsItemRow & String.Format( _
                        lsItemRowTemplate, lsItemCode, lsItemVer, lsLocCode, llItemLine.ToString(), lsDistNumber, liBinEntry.ToString(), ldQuantity.ToString(), lsBaseType, liBaseEntry.ToString(), liBaseLine.ToString(), lsObjType)
                End If
            End If
        Next

        ' The whole XML is passed as one quoted literal, so EscapeSqlString doubles any single
        ' quote in it.
        lsSql = String.Format("exec B3_BtchBin_GetSelectedBinDtlForCreate '{0}'", EscapeSqlString(lsItemRow))
        lioDt_Sql.ExecuteQuery(lsSql)
        ' Only a non-empty result is copied, leaving BinResult empty when the procedure returns no
        ' rows.
        If lioDt_Sql.IsRowEmpty(0) = False Then
            ioDt_BinResult.CopyFromEx(lioDt_Sql, 0, lioDt_Sql.Rows.Count, False)
        End If
    End Sub

    Private Sub SetItemEnabled()
        ' View mode blocks edits in read-only mode; otherwise the form starts in OK mode.
        If ibFormReadOnly = True Then
            MyForm.Mode = BoFormMode.fm_VIEW_MODE
        Else
            MyForm.Mode = BoFormMode.fm_OK_MODE
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds ItemDetail from the query that GenItemDetailSql returns and reloads Mtx_10, all
    ''' inside FreezeForm so the form redraws once.
    ''' </summary>
    Private Sub LoadItemDetail()
        Dim lioDt_Sql As DataTable
        Dim lsSql As String


        lioDt_Sql = GetDataTable("B3_Sql")

        MyForm.FreezeForm(Sub()

                              ioDt_ItemDetail.Rows.Clear()

                              lsSql = GenItemDetailSql()
                              lioDt_Sql.ExecuteQuery(lsSql)
                              If lioDt_Sql.IsRowEmpty(0) = False Then
                                  ioDt_ItemDetail.CopyFromEx(lioDt_Sql, 0, lioDt_Sql.Rows.Count, False)
                              End If

                              ioMtx_10.LoadFromDataSource()
                              ioMtx_10.AutoResizeColumns()
                          End Sub)
    End Sub

    ''' <summary>
    ''' Builds the procedure call that yields Mtx_10's lines; the first pass totals the parent's bin
    ''' rows and the second describes each parent line with those totals.
    ''' </summary>
    Private Function GenItemDetailSql() As String
        Dim lsSql As String
        Dim lsUpdRowTemplate As String

        Dim lioBinQty As SortedList(Of String, Decimal)
        Dim lioBinTotal As SortedList(Of String, Integer)

        Dim ldDocQty As Decimal
        Dim ldSelectQty As Decimal
        Dim ldNumPerMsr As Decimal
        Dim liBinTotal As Integer
        Dim llItemLine As Integer
        Dim liBaseEntry As Integer
        Dim liBaseLine As Integer

        Dim lsDistNumber As String
        Dim lsBaseType As String
        Dim lsBinKey As String
        Dim lsItemCode As String
        '记录当前物料行，以及所绑定的批次的合计数
        Dim lsSlcRow As String

        lioBinQty = New SortedList(Of String, Decimal)
        lioBinTotal = New SortedList(Of String, Integer)


        For X As Integer = 0 To DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) - 1
            Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, X), ldSelectQty)
            Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, X), llItemLine)
            lsDistNumber = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, X)

            lsBinKey = llItemLine.ToString() & "," & lsDistNumber

            If lioBinQty.ContainsKey(lsBinKey) Then
                lioBinQty(lsBinKey) += ldSelectQty
            Else
                lioBinQty.Add(lsBinKey, ldSelectQty)
            End If

            If lioBinTotal.ContainsKey(lsBinKey) Then
                lioBinTotal(lsBinKey) += 1
            Else
                lioBinTotal.Add(lsBinKey, 1)
            End If
        Next


        lsSql = String.Empty

        lsUpdRowTemplate = "<Row><LineId>{0}</LineId><ItemCode>{1}</ItemCode><ItemVer>{2}</ItemVer><LocCode>{3}</LocCode>" & _
                ">" & _
                "<DistNumber>{4}</DistNumber><Quantity>{5}</Quantity><SelectQty>{6}</SelectQty><TotalObj>{7}</TotalObj>" & _
                "<BaseType>{8}</BaseType><BaseEntry>{9}</BaseEntry><BaseLine>{10}</BaseLine></Row>" & ControlChars.NewLine

        ' Lines without an item code, without a positive quantity, or, for batches, without a
        ' batch number are skipped.
        For X As Integer = 1 To ioMtx_ItemDetail.VisualRowCount
            lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, X)

            If String.IsNullOrEmpty(lsItemCode) = False Then
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, X), llItemLine)
                Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.QuantityColUid, X), ldDocQty)

                If ldDocQty <= 0 Then
                    Continue For
                End If

                ' When a units-per-measure column is registered, the quantity is scaled by it,
                ' with 0 treated as 1: quantity 5 with 12 per unit gives 60.
                If String.IsNullOrEmpty(ioItemLocation.NumPerMsrColUid) = False Then
                    Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.NumPerMsrColUid, X), ldNumPerMsr)
                    ldDocQty = ldDocQty * IIf(ldNumPerMsr = 0, 1, ldNumPerMsr)
                End If

                If ioItemLocation.BinLocation.ObjType = B3_SnBObjType.Batch Then
                    lsDistNumber = ioMtx_ItemDetail.GetValue(ioItemLocation.DistNumberColUid, X)
                    If String.IsNullOrEmpty(lsDistNumber) Then
                        Continue For
                    End If
                Else
                    ' Non-batch lines use an empty batch number, matching the "line," keys formed
                    ' in the first pass.
                    lsDistNumber = String.Empty
                End If

                lsSlcRow = llItemLine.ToString() & "," & lsDistNumber
                If lioBinQty.ContainsKey(lsSlcRow) Then
                    ldSelectQty = lioBinQty(lsSlcRow)
                Else
                    ldSelectQty = 0
                End If

                If lioBinTotal.ContainsKey(lsSlcRow) Then
                    liBinTotal = lioBinTotal(lsSlcRow)
                Else
                    liBinTotal = 0
                End If

                ' Here a base type column takes precedence over a fixed base type.
                If String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) = False Then
                    lsBaseType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, X)
                ElseIf String.IsNullOrEmpty(ioItemLocation.BsType) = False Then
                    lsBaseType = ioItemLocation.BsType
                Else
                    lsBaseType = String.Empty
                End If

                If String.IsNullOrEmpty(ioItemLocation.BsEntryColUid) = False Then
                    Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, X), liBaseEntry)
                Else
                    liBaseEntry = 0
                End If

                If String.IsNullOrEmpty(ioItemLocation.BsLineColUid) = False Then
                    Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, X), liBaseLine)
                Else
                    liBaseLine = 0
                End If

                lsSql = lsSql & String.Format( _
                     lsUpdRowTemplate, _
                     llItemLine.ToString(), _
                     ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, X), _
                     IIf(String.IsNullOrEmpty(ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, X)), "0", ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, X)), _
                     ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, X), _
                     lsDistNumber, _
                     ldDocQty.ToString(), _
                     ldSelectQty.ToString(), _
                     liBinTotal, _
                     lsBaseType, _
                     liBaseEntry.ToString(), _
                     liBaseLine.ToString())
            End If
        Next

        ' The second argument is Y for batch allocation and N otherwise.
        GenItemDetailSql = String.Format("exec B3_BtchBin_GetBinItemDetailForCreate '{0}', '{1}'", EscapeSqlString(lsSql), IIf(ioItemLocation.BinLocation.ObjType = B3_SnBObjType.Batch, "Y", "N"))
    End Function

    ''' <summary>
    ''' Moves the Mtx_20 rows of the given Mtx_10 line into BinResult, replacing that line's earlier
    ''' rows; a row of 0 or less, or a line number that is not positive, is ignored.
    ''' </summary>
    Private Sub SaveSelectedBin(ByVal liRow As Integer)
        Dim llItemLine As Integer
        Dim lsDistNumber As String
        Dim lsSql As String
        Dim ldQuantity As Decimal

        If liRow <= 0 Then
            Exit Sub
        End If

        Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), llItemLine)
        lsDistNumber = ioMtx_10.GetValue("DistNumber", liRow)

        If llItemLine > 0 Then
            lsSql = "[ItemLine]=" & llItemLine.ToString() & " and [DistNumber]=""" & lsDistNumber & """"
            ' The line's old rows are removed first, so saving the same line twice never
            ' duplicates rows.
            ioDt_BinResult.RemoveRecords(lsSql)

            ' Flushing pulls unsaved matrix edits into SelectBin before it is read.
            ioMtx_20.FlushToDataSource()

            lsSql = "[Quantity] <= 0"
            ioDt_SelectBin.RemoveRecords(lsSql)

            ' Only rows with a positive quantity and a bin code are copied, so the blank trailing
            ' row never reaches BinResult.
            For X As Integer = 0 To ioDt_SelectBin.Rows.Count - 1
                Decimal.TryParse(ioDt_SelectBin.GetValueStr("Quantity", X), ldQuantity)
                If ldQuantity > 0 AndAlso String.IsNullOrEmpty(ioDt_SelectBin.GetValueStr("BinCode", X)) = False Then
                    ioDt_BinResult.CopyFromEx(ioDt_SelectBin, X, 1, True)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds SelectBin and Mtx_20 from the BinResult rows of the given Mtx_10 line; a row of 0
    ''' or less is ignored.
    ''' </summary>
    Private Sub LoadSelectedBin(ByVal liRow As Integer)
        If liRow <= 0 Then
            Exit Sub
        End If


        MyForm.FreezeForm(Sub()
                              Dim liItemLine As Integer
                              Dim lsDistNumber As String
                              Dim lsSql As String
                              Dim ldQuantity As Decimal

                              Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liItemLine)
                              lsDistNumber = ioMtx_10.GetValue("DistNumber", liRow)
                              ioDt_SelectBin.Rows.Clear()

                              'BinResult
                              'SelectBin
                              lsSql = "[ItemLine]=" & liItemLine.ToString() & " and [DistNumber]=""" & lsDistNumber & """"
                              For Each llBinResult As Integer In ioDt_BinResult.SelectRecords(lsSql)
                                  ioDt_SelectBin.CopyFromEx(ioDt_BinResult, llBinResult, 1, True)
                                  ' Copied rows get LineId 1, 2, 3 and so on in copy order.
                                  ioDt_SelectBin.SetValue("LineId", ioDt_SelectBin.Rows.Count - 1, ioDt_SelectBin.Rows.Count)
                              Next

                              ioMtx_20.LoadFromDataSource()


                              Decimal.TryParse(ioMtx_10.GetValue("OpenQty", liRow), ldQuantity)
                              ' A blank row for the next entry is appended only while the line
                              ' still has open quantity.
                              If ldQuantity > 0 Then
                                  ioDt_SelectBin.Rows.Add(1, True)
                                  ioMtx_20.AddRow(1, ioMtx_20.VisualRowCount)
                              End If
                          End Sub)
    End Sub

    ''' <summary>
    ''' Selects one Mtx_10 row when none is selected, matching the parent's active line and batch.
    ''' </summary>
    Private Sub AutoSelectRowMtx10()
        Dim llMtx10Row As Integer
        Dim llMtx10ItemLine As Integer
        Dim llItemLine As Integer

        Dim lsMtx10Dist As String
        Dim lsDistNum As String

        If ioMtx_10 Is Nothing Then
            Exit Sub
        End If

        If ioMtx_10.VisualRowCount <= 0 Then
            Exit Sub
        End If

        ' An existing selection is kept. Only when nothing is selected does the parent's active
        ' line and batch choose the row, and row 1 is the fallback when the parent has no active
        ' row or its line is not listed.
        If ioMtx_10.GetNextSelectedRow(0, BoOrderType.ot_RowOrder) > 0 Then
            'Already has select row
            Exit Sub
        End If

        ' llMtx10Row first holds the parent's active row and is reused as the Mtx_10 row to
        ' select.
        llMtx10Row = ioMtx_ItemDetail.ActiveRow
        If llMtx10Row <= 0 Then
            llMtx10Row = 1
        Else
            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, llMtx10Row), llItemLine)
            If ioItemLocation.BinLocation.ObjType = B3_SnBObjType.Batch Then
                lsDistNum = ioMtx_ItemDetail.GetValue(ioItemLocation.DistNumberColUid, llMtx10Row)
            Else
                lsDistNum = String.Empty
            End If

            llMtx10Row = 1
            For X As Integer = 1 To ioMtx_10.VisualRowCount
                Integer.TryParse(ioMtx_10.GetValue("ItemLine", X), llMtx10ItemLine)
                lsMtx10Dist = ioMtx_10.GetValue("DistNumber", X)

                ' A line matches on both item line and batch number; for non-batch lines both
                ' batch values are empty.
                If llMtx10ItemLine = llItemLine AndAlso lsDistNum = lsMtx10Dist Then
                    llMtx10Row = X
                    Exit For
                End If
            Next
        End If

        ' Selecting only a row not already selected avoids firing selection events for no change.
        If ioMtx_10.IsRowSelected(llMtx10Row) = False Then
            ioMtx_10.SelectRow(llMtx10Row, True, False)
        End If
    End Sub


    ''' <summary>
    ''' Recomputes a line's totals from the rows now in SelectBin, so SelectBin must hold that
    ''' line's rows: DocQuan 10 with bin rows of 4 and 3 gives TotalCreat 7, OpenQty 3 and TotalObj
    ''' 2.
    ''' </summary>
    Private Sub RefreshItemQty(ByVal liRow As Integer)
        Dim ldQuantity As Decimal
        Dim ldOpenQty As Decimal
        Dim ldCreatedQty As Decimal
        Dim liTotalObj As Integer
        Dim ldTotalQty As Decimal

        If liRow <= 0 Then
            Exit Sub
        End If

        ioDt_ItemDetail.Rows.Offset = liRow - 1
        Decimal.TryParse(ioDt_ItemDetail.GetValueStr("DocQuan"), ldQuantity)

        ' Flushing first makes the sum include quantities typed but not yet written to SelectBin.
        ioMtx_20.FlushToDataSource()

        ldCreatedQty = 0
        liTotalObj = 0
        For X As Integer = 0 To ioDt_SelectBin.Rows.Count - 1
            ioDt_SelectBin.Rows.Offset = X

            ' Rows without a bin code, such as the blank trailing row, are not counted.
            If String.IsNullOrEmpty(ioDt_SelectBin.GetValueStr("BinCode")) = False Then
                Decimal.TryParse(ioDt_SelectBin.GetValueStr("Quantity"), ldTotalQty)
                ldCreatedQty += ldTotalQty

                liTotalObj += 1
            End If
        Next

        ldOpenQty = ldQuantity - ldCreatedQty

        ' An over-allocation raises an exception before any total is written, so the line keeps
        ' its previous values.
        If ldOpenQty < 0 Then
            Throw New UIException("B3", "B3S032", "分配数量不能大于未清数量")
        End If


        ioDt_ItemDetail.SetValue("TotalCreat", ldCreatedQty.ToString())
        ioDt_ItemDetail.SetValue("OpenQty", ldOpenQty.ToString())
        ioDt_ItemDetail.SetValue("TotalObj", liTotalObj.ToString())

        ' Pushes the updated ItemDetail row to the visible Mtx_10 row.
        ioMtx_10.SetLineData(liRow)
    End Sub


    ''' <summary>
    ''' Replaces one line's rows in BinResult with the bins a stored procedure proposes; a line
    ''' number of 0 or less, or a batch line without a batch number, leaves everything unchanged.
    ''' </summary>
    Private Sub AllocBin(ByVal liItemLine As Integer, _
                         ByVal lsDistNumber As String)
        Dim lsSql As String
        Dim lioDt_Sql As DataTable
        Dim llBaseEntry As Integer
        Dim llBaseLine As Integer
        Dim liRow As Integer

        Dim ldOpenQty As Decimal
        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lsLocCode As String
        Dim lsBaseType As String

        lioDt_Sql = GetDataTable("B3_Sql")

        If liItemLine <= 0 Then
            Exit Sub
        End If

        If (ioItemLocation.BinLocation.ObjType = B3_SnBObjType.Batch AndAlso String.IsNullOrEmpty(lsDistNumber) = False) _
            Or ioItemLocation.BinLocation.ObjType <> B3_SnBObjType.Batch Then
            If String.IsNullOrEmpty(lsDistNumber) Then
                lsDistNumber = String.Empty
            End If
            ' A BinResult holding a single blank row is cleared completely; otherwise only this
            ' line and batch's rows are removed.
            If ioDt_BinResult.Rows.Count = 1 AndAlso String.IsNullOrEmpty(ioDt_BinResult.GetValueStr("BinCode", 0)) Then
                ioDt_BinResult.Rows.Clear()
            Else
                lsSql = String.Format("[ItemLine]={0} and [DistNumber]=""{1}""", liItemLine.ToString(), lsDistNumber)
                ioDt_BinResult.RemoveRecords(lsSql)
            End If

            lsSql = String.Format("[ItemLine]={0} and [DistNumber]=""{1}""", liItemLine.ToString(), lsDistNumber)
            ' The line must exist in ItemDetail; otherwise an exception reports the line and
            ' batch.
            liRow = ioDt_ItemDetail.SelectRecord(lsSql)
            If liRow >= 0 Then
                lsItemCode = ioDt_ItemDetail.GetValueStr("ItemCode", liRow)
                lsItemVer = ioDt_ItemDetail.GetValueStr("ItemVer", liRow)
                lsLocCode = ioDt_ItemDetail.GetValueStr("LocCode", liRow)
                lsBaseType = ioDt_ItemDetail.GetValueStr("BaseType", liRow)
                ' The full document quantity is requested, because the line's previous rows were
                ' removed just above.
                Decimal.TryParse(ioDt_ItemDetail.GetValueStr("DocQuan", liRow), ldOpenQty)
                Integer.TryParse(ioDt_ItemDetail.GetValueStr("BaseEntry", liRow), llBaseEntry)
                Integer.TryParse(ioDt_ItemDetail.GetValueStr("BaseLine", liRow), llBaseLine)

                'BUG 1346 传入的要分配的数量为xxxx分配的数量 
                lsSql = String.Format("exec B3_BtchBin_AllocBin '{0}', '{1}', '{2}' ,'{3}', {4}, '{5}', {6}, {7}", _
                               EscapeSqlString(lsItemCode), EscapeSqlString(lsItemVer), EscapeSqlString(lsLocCode), EscapeSqlString(lsDistNumber), ldOpenQty.ToString(), EscapeSqlString(lsBaseType), llBaseEntry, llBaseLine)
                lioDt_Sql.ExecuteQuery(lsSql)

                If lioDt_Sql.IsEmpty = False Then
                    ' The result is appended and then the appended rows, counted back from the end
                    ' by the result's row count, are stamped with the line's identity so the line
                    ' filters find them.
                    ioDt_BinResult.CopyFromEx(lioDt_Sql, 0, lioDt_Sql.Rows.Count, True)
                    For X As Integer = ioDt_BinResult.Rows.Count - lioDt_Sql.Rows.Count To ioDt_BinResult.Rows.Count - 1
                        ioDt_BinResult.SetValue("ItemLine", X, liItemLine.ToString())
                        ioDt_BinResult.SetValue("ItemCode", X, lsItemCode)
                        ioDt_BinResult.SetValue("ItemVer", X, lsItemVer)
                        ioDt_BinResult.SetValue("LocCode", X, lsLocCode)
                        ioDt_BinResult.SetValue("DistNumber", X, lsDistNumber)
                        ioDt_BinResult.SetValue("BaseType", X, lsBaseType)
                        ioDt_BinResult.SetValue("BaseEntry", X, llBaseEntry.ToString())
                        ioDt_BinResult.SetValue("BaseLine", X, llBaseLine.ToString())
                        ioDt_BinResult.SetValue("ObjType", X, B3_SnBObjType.Batch)
                    Next
                End If
            Else
                Throw New UIException("B3", "B3032", "物料行：%0, 批次：%1 不存在，重新创建该批次！", liItemLine.ToString(), lsDistNumber)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value fits inside a quoted literal: O'Neil becomes O''Neil.
    ''' Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlString(ByVal lsValue As String) As String
        If lsValue Is Nothing Then
            Return lsValue
        End If
        Return lsValue.Replace("'", "''")
    End Function
End Class
