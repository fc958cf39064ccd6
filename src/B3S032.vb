' Lets a user create batch numbers, with quantities and optional bin allocations, for the item
' lines of a father form, and writes the result back into the father's batch and bin sources when
' OK is pressed. Mtx_10 lists the item lines from the ItemDetail table. Mtx_20 shows the batches
' of the selected line from the NewBatch table. Two working tables, BtchResult and BinResult, hold
' the batches and bin rows of all lines. On creation the father's registration is read, existing
' allocations are loaded into the working tables, and the item lines are built by a stored
' procedure; after that, each row change in Mtx_10 saves Mtx_20 into BtchResult and then loads the
' next line's batches. Auto-create replaces all batches and bins with stored-procedure results,
' and OK replaces the father's batch-type records with the working tables.
Imports boUIExt
Imports Ti.Utils
Imports B3070

''' <summary>
''' Needs a form parameter named ItemLocation, supplied by the father form, or creation fails in
''' CheckAndSetFormParams; the Handles clauses below subscribe to events raised through FormExt.
''' </summary>
Public NotInheritable Class B3S032
    Inherits FormExt

    ''' <summary>
    ''' Item "1"; its before-action handler is where the working tables are written to the father.
    ''' </summary>
    Private WithEvents ioBtn_OK As Button
    Private WithEvents ioBtn_AutoCreate As Button

    ''' <summary>
    ''' Set in CheckAndSetFormParams from ItemLocation.FatherFormUid; it owns the batch and bin data
    ''' sources that OK writes to and receives the refresh calls.
    ''' </summary>
    Private ioForm_Father As Form

    ''' <summary>
    ''' Item lines, one per line of the father's matrix with a positive quantity; its active row
    ''' decides which line's batches Mtx_20 shows.
    ''' </summary>
    Private WithEvents ioMtx_10 As Matrix
    ''' <summary>
    ''' Batches of the active Mtx_10 line, bound to ioDt_NewBatch; rows are edited here and copied
    ''' into ioDt_BtchResult by SaveCreatedBatch.
    ''' </summary>
    Private WithEvents ioMtx_20 As Matrix
    ''' <summary>
    ''' The father's item matrix named by ItemLocation.MatrixUid; batch and bin rows are matched to
    ''' its lines by comparing their ItemLine with its LineId column.
    ''' </summary>
    Private ioMtx_ItemDetail As Matrix

    ''' <summary>
    ''' Its top edge is the lower limit used when Mtx_10 is resized.
    ''' </summary>
    Private ioStatic_LAvaBatch As StaticText

    ''' <summary>
    ''' For each of batch and bin, CheckAndSetFormParams sets either the DBDataSource or the
    ''' DataTable and leaves the other Nothing; every DbDtMethods call is passed both, so the pair
    ''' must stay in step.
    ''' </summary>
    Private ioDbds_Batch As DBDataSource
    Private ioDbds_Bin As DBDataSource

    ''' <summary>
    ''' Rows behind Mtx_10, row offset = matrix row - 1; holds DocQuan, TotalCreat, OpenQty and
    ''' TotalObj per line.
    ''' </summary>
    Private ioDt_ItemDetail As DataTable
    ''' <summary>
    ''' Rows behind Mtx_20 for the current line only; cleared and refilled on each row change.
    ''' </summary>
    Private ioDt_NewBatch As DataTable
    ''' <summary>
    ''' Batches of all item lines, keyed by ItemLine and DistNumber; this is what OK writes to the
    ''' father's batch source.
    ''' </summary>
    Private ioDt_BtchResult As DataTable
    ''' <summary>
    ''' Father's batch DataTable, used when the batch location is not a DBDataSource.
    ''' </summary>
    Private ioDt_Batch As DataTable

    ''' <summary>
    ''' Father's bin DataTable, used when the bin location is not a DBDataSource.
    ''' </summary>
    Private ioDt_Bin As DataTable
    ''' <summary>
    ''' Bin allocations of all lines, keyed by ItemLine and DistNumber; OK writes these to the
    ''' father's bin source.
    ''' </summary>
    Private ioDt_BinResult As DataTable

    ''' <summary>
    ''' Starts as True, so the form is read-only until CheckAndSetFormParams resets it and asks the
    ''' father.
    ''' </summary>
    Private ibFormReadOnly As Boolean = True

    Private ioList_CreatedBatch As New SortedList(Of String, Integer)

    ''' <summary>
    ''' Registration taken from the form parameters; it names the father form, its matrix and column
    ''' UIDs, the batch and bin locations, and the operation type.
    ''' </summary>
    Private ioItemLocation As ItemLocation

    ''' <summary>
    ''' The before phase edits the form XML before the form exists; the after phase wires up items
    ''' and loads the data.
    ''' </summary>
    Private Sub B3S032_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If BeforeAction Then
            ' Dynamic Create Matrix Column For LotNumber
            Dim lsSql As String = "
                select t10.AliasID, t10.Descr, t10.FieldID
                from CUFD t10, [@A0000] t11
                where t10.TableID = 'OBTN' and t11.Code <> 'B3' and t10.AliasID <> 'M0_ItemVer' and t10.AliasID like t11.Code + '%'"

            ' A temporary table used only to run this query; the Finally block clears it.
            Dim loDt_Temp As DataTable = DataTable.GetDataTable(False)
            Try
                loDt_Temp.ExecuteQuery(lsSql)

                Dim lsColXml As String = ""

                If Not loDt_Temp.IsEmpty Then
                    ' Each returned field becomes one Mtx_20 column definition, appended to a
                    ' single XML string.
                    For liIndex As Integer = 0 To loDt_Temp.Rows.Count - 1
                        'BinLotCode_2 , Bin分配批次扩充字段处理
                        lsColXml += "<column uid=""U_F" + Convert.ToString(loDt_Temp.GetValue("FieldID", liIndex)) +
                                              """ type=""16"" title=""" + loDt_Temp.GetValue("Descr", liIndex) +
                                              """ description="""" visible=""1"" AffectsFormMode=""1"" width=""80"" " +
                                              "disp_desc=""0"" editable=""1"" right_just=""0"" val_on=""Y"" val_off=""N"" " +
                                              "backcolor=""-1"" forecolor=""-1"" text_style=""0"" font_size=""-1"" sortable=""1"">
                                                  <databind>
                                                    <DataTable UniqueId=""NewBatch"" ColumnUID=""U_" + loDt_Temp.GetValue("AliasID", liIndex) + """/>
                                                  </databind>
                                                  <ExtendedObject/>
                                                </column>" + vbNewLine
                    Next
                End If

                ' Puts the generated columns where the form XML holds "[%0]"; with no matching
                ' fields the placeholder is replaced by an empty string.
                CreationParam.XmlData = CreationParam.XmlData.Replace("[%0]", lsColXml)
            Catch ex As Exception
                Throw ex
            Finally
                loDt_Temp.Clear()
            End Try
        End If

        ' Runs once the form exists, so items and data tables can be fetched.
        If Not BeforeAction Then

            ioBtn_OK = GetItemSpecific("1")
            ioBtn_AutoCreate = GetItemSpecific("AutoCreate")

            ioMtx_10 = GetItemSpecific("Mtx_10")
            ' Mtx_10 rows are selected by clicking; row deletion is blocked because the lines come
            ' from the father.
            ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
            ioMtx_10.AutoSelectRow = True
            ioMtx_10.CanDeleteRow = False

            ioMtx_20 = GetItemSpecific("Mtx_20")
            ' Mtx_20 allows one selected row and row deletion, which triggers the RowDelete
            ' handler below.
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.CanDeleteRow = True

            ' Footer shows the total batch quantity of the current line.
            ioMtx_20.Columns("Quantity").ColumnSetting.SumType = BoColumnSumType.st_Sum

            ioStatic_LAvaBatch = GetItemSpecific("LAvaBatch")

            ioDt_ItemDetail = GetDataTable("ItemDetail")
            ioDt_NewBatch = GetDataTable("NewBatch")
            ioDt_BtchResult = GetDataTable("BtchResult")
            ioDt_BinResult = GetDataTable("BinResult")

            ' Order matters: registration first, then CheckAndSetFormParams sets ioItemLocation
            ' and the data sources that LoadItemDetail reads, and SetItemEnabled needs both
            ' ioItemLocation and the loaded Mtx_10.
            RegFormForBatchOrBinSelect()
            CheckAndSetFormParams()
            LoadItemDetail()
            SetItemEnabled()
        End If
    End Sub

    Private Sub B3S032_On_Form_Resize(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
        ' The Nothing check skips resize events that arrive before the after-create phase has
        ' fetched the items.
        If Not pVal.BeforeAction AndAlso ioMtx_10 IsNot Nothing Then
            ' Mtx_10 fills down to 20 pixels above the label, e.g. label top 300 and matrix top 50
            ' give height 230; Mtx_20 takes the same width and fills down to 20 pixels above the
            ' OK button.
            ioMtx_10.Item.Height = ioStatic_LAvaBatch.Item.Top - ioMtx_10.Item.Top - 20
            ioMtx_10.Item.Width = MyForm.Width - 2 * ioMtx_10.Item.Left - 20
            ioMtx_20.Item.Width = ioMtx_10.Item.Width
            ioMtx_20.Item.Height = ioBtn_OK.Item.Top - ioMtx_20.Item.Top - 20
        End If
    End Sub

    ''' <summary>
    ''' Method names this form answers when InvokeMethod is called on it.
    ''' </summary>
    Private Sub B3S032_On_InvokeMethod(ByVal MethodName As String, ByVal Params() As Object, ByRef Result As Object) Handles Me.On_InvokeMethod
        Select Case MethodName
            Case "B3_AutoSelectRowMtx10"
                AutoSelectRowMtx10()
            ' Reloads Mtx_20 from NewBatch, picking up changes made to the table without going
            ' through the matrix.
            Case "B3_RefreshBtchResult"
                '更新矩阵显示
                ioMtx_20.LoadFromDataSource()
            ' Returns the flag as a Boolean; CheckAndSetFormParams asks the father the same
            ' question.
            Case "B3_IsBtchBinReadOnly"
                Result = ibFormReadOnly
            Case "B3_NeedBatchOrBin" '如果输出结果需要批次或仓位管理,只能是需求或交货.
                Result = True
        End Select
    End Sub

    ''' <summary>
    ''' Any switch into update mode is turned back to OK mode at once, so edits in the matrices do
    ''' not leave this form in update mode.
    ''' </summary>
    Private Sub B3S032_On_Form_ModeChange(ByVal BeforeAction As Boolean, ByVal Mode As BoFormMode, ByRef BubbleEvent As Boolean) Handles Me.On_Form_ModeChange
        If Not BeforeAction AndAlso Mode = BoFormMode.fm_UPDATE_MODE Then
            ' The write to the father happens in the OK handler.
            MyForm.Mode = BoFormMode.fm_OK_MODE
        End If
    End Sub

    Private Sub ioBtn_AutoCreate_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_AutoCreate.On_Pressed
        If Not pVal.BeforeAction Then
            ' Runs after the press, so a UIException thrown inside AutoCreateBatch, such as when
            ' the user declines the prompt, ends the creation run.
            AutoCreateBatch()
        End If
    End Sub

    ''' <summary>
    ''' Works in the before phase: it saves the shown line, then for each location replaces the
    ''' father's batch-type records with the working tables.
    ''' </summary>
    Private Sub ioBtn_OK_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_OK.On_Pressed
        If pVal.BeforeAction Then
            ' Gets the index of each record appended to the father's source, so the following
            ' SetValue calls fill that record.
            Dim liAlocRow As Integer

            '1. 更新创建批次到批次结果中
            SaveCreatedBatch(ioMtx_10.ActiveRow)

            '2. 更新批次结果到Batch/Bin分配(可能需要更新父窗体中的项目内容)
            If ibFormReadOnly Then
                ' In read-only mode the batches are still saved to BtchResult, but nothing is
                ' written to the father.
                Return
            End If

            '2.1 更新Batch分配
            Dim lsCon As String

            ' For IC operations the batch source is left untouched and only the bin part below
            ' runs.
            If ioItemLocation.FormOpType <> B3_FormOpType.IC Then
                ' One record with an empty object type is treated as a blank row and cleared
                ' rather than filtered.
                If DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch) = 1 AndAlso
                    String.IsNullOrEmpty(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ObjTypeColUid, 0)) Then

                    DbDtMethods.Clear(ioDbds_Batch, ioDt_Batch)
                Else
                    ' Filter text has the form [ObjTypeCol]="<Batch>"; only records of the batch
                    ' object type are removed, so records of other types stay.
                    lsCon = "[" & ioItemLocation.BatchLocation.ObjTypeColUid & "]=""" & B3_SnBObjType.Batch & """"
                    DbDtMethods.RemoveRecords(ioDbds_Batch, ioDt_Batch, lsCon)
                End If

                Dim lsColUid As String
                ' Each BtchResult row becomes one new record at the end of the father's batch
                ' source.
                For liIndex As Integer = 0 To ioDt_BtchResult.Rows.Count - 1
                    ioDt_BtchResult.Rows.Offset = liIndex

                    ' Inserts at position GetSize, i.e. after the last record; GetOffset then
                    ' returns that new record's index.
                    DbDtMethods.InsertRecord(ioDbds_Batch, ioDt_Batch, DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch), True)
                    liAlocRow = DbDtMethods.GetOffset(ioDbds_Batch, ioDt_Batch)

                    DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ObjTypeColUid, liAlocRow, B3_SnBObjType.Batch)
                    DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemLineColUid, liAlocRow, ioDt_BtchResult.GetValueStr("ItemLine"))
                    DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.QuantityColUid, liAlocRow, ioDt_BtchResult.GetValueStr("Quantity"))
                    DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.DistNumberColUid, liAlocRow, ioDt_BtchResult.GetValueStr("DistNumber"))

                    ' Optional fields are written only when the registration names a column for
                    ' them.
                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.Quantity2ColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.Quantity2ColUid, liAlocRow, ioDt_BtchResult.GetValueStr("Quantity2"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfSerialColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfSerialColUid, liAlocRow, ioDt_BtchResult.GetValueStr("MnfSerial"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.LotNumberColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LotNumberColUid, liAlocRow, ioDt_BtchResult.GetValueStr("LotNumber"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.ExpDateColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ExpDateColUid, liAlocRow, ioDt_BtchResult.GetValueStr("ExpDate"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfDateColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfDateColUid, liAlocRow, ioDt_BtchResult.GetValueStr("MnfDate"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.InDateColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.InDateColUid, liAlocRow, ioDt_BtchResult.GetValueStr("InDate"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.StatusColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.StatusColUid, liAlocRow, ioDt_BtchResult.GetValueStr("Status"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.NotesColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.NotesColUid, liAlocRow, ioDt_BtchResult.GetValueStr("Notes"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.LocationColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocationColUid, liAlocRow, ioDt_BtchResult.GetValueStr("Location"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.ItemCodeColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemCodeColUid, liAlocRow, ioDt_BtchResult.GetValueStr("ItemCode"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.ItemVerColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemVerColUid, liAlocRow, ioDt_BtchResult.GetValueStr("ItemVer"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.LocCodeColUid) Then
                        DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocCodeColUid, liAlocRow, ioDt_BtchResult.GetValueStr("LocCode"))
                    End If

                    ' Every BtchResult column whose name starts with U_ and that also exists in
                    ' the father's batch source is copied, matching the user-field columns
                    ' generated at form creation.
                    For liCol As Integer = 0 To ioDt_BtchResult.Columns.Count - 1
                        lsColUid = ioDt_BtchResult.Columns(liCol).Name
                        If lsColUid.StartsWith("U_") AndAlso DbDtMethods.FieldExists(ioDbds_Batch, ioDt_Batch, lsColUid) Then
                            DbDtMethods.SetValue(ioDbds_Batch, ioDt_Batch, lsColUid, liAlocRow, ioDt_BtchResult.GetValueStr(lsColUid))
                        End If
                    Next
                Next
            End If

            ' The father shows its batches again before the bins are written and its BinAlloc refreshed.
            ioForm_Father.InvokeMethod("B3_RefreshBtchResult", Nothing)

            '2.2 更新Bin分配
            If ioItemLocation.BinLocation IsNot Nothing Then
                ' Same blank-row rule as for batches, here judged by an empty bin code in the
                ' single record.
                If DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) = 1 AndAlso
                   String.IsNullOrEmpty(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, 0)) Then

                    DbDtMethods.Clear(ioDbds_Bin, ioDt_Bin)
                Else
                    ' Only bin records of the batch object type are removed before the BinResult
                    ' rows are appended.
                    lsCon = "[" & ioItemLocation.BinLocation.ObjTypeColUid & "]=""" & B3_SnBObjType.Batch & """"
                    DbDtMethods.RemoveRecords(ioDbds_Bin, ioDt_Bin, lsCon)
                End If

                For liIndex As Integer = 0 To ioDt_BinResult.Rows.Count - 1
                    ioDt_BinResult.Rows.Offset = liIndex

                    DbDtMethods.InsertRecord(ioDbds_Bin, ioDt_Bin, DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin), True)
                    liAlocRow = DbDtMethods.GetOffset(ioDbds_Bin, ioDt_Bin)

                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, liAlocRow, ioDt_BinResult.GetValueStr("ItemLine"))
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, liAlocRow, ioDt_BinResult.GetValueStr("Quantity"))
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, liAlocRow, ioDt_BinResult.GetValueStr("BinEntry"))
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, liAlocRow, ioDt_BinResult.GetValueStr("DistNumber"))
                    ' ObjType comes from each BinResult row; AllocBin sets it to the batch type
                    ' for the rows it adds.
                    DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, liAlocRow, ioDt_BinResult.GetValueStr("ObjType"))

                    If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.BinCodeUid) Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinCodeUid, liAlocRow, ioDt_BinResult.GetValueStr("BinCode"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, liAlocRow, ioDt_BinResult.GetValueStr("ItemCode"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemVerColUid) Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, liAlocRow, ioDt_BinResult.GetValueStr("ItemVer"))
                    End If

                    If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.LocCodeColUid) Then
                        DbDtMethods.SetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, liAlocRow, ioDt_BinResult.GetValueStr("LocCode"))
                    End If
                Next

                ' For IR operations the father is not asked to refresh its bin allocation.
                If ioItemLocation.FormOpType <> B3_FormOpType.IR Then
                    '收货仓位分配不需要刷新
                    ioForm_Father.InvokeMethod("B3_RefreshBinAlloc", New Object() {ioItemLocation.RegKey})
                End If
            End If

            ' The father is moved from OK to update mode so that it treats the new allocations as
            ' a change.
            If MyForm.Father.Mode = BoFormMode.fm_OK_MODE Then
                MyForm.Father.Mode = BoFormMode.fm_UPDATE_MODE
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mtx_20 holds only one line's batches, so they are copied into BtchResult in the before
    ''' phase, before LoadCreatedBatch clears NewBatch in the after phase and fills it for the new
    ''' row.
    ''' </summary>
    Private Sub ioMtx_10_On_RowChange(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowChange
        If pVal.BeforeAction Then
            SaveCreatedBatch(pVal.Row)
        Else
            LoadCreatedBatch(pVal.Row)
            SetItemEnabled()
        End If
    End Sub

    Private Sub ioMtx_20_On_RowAdd(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowAdd
        If Not BeforeAction Then
            ' Read before the flush; with no active item line the new row is flushed but left
            ' without item data.
            Dim liRow As Integer = ioMtx_10.ActiveRow

            ioMtx_20.FlushToDataSource()

            If liRow <= 0 Then
                Return
            End If

            Dim lsItemCode As String = ioMtx_10.GetValue("ItemCode", liRow)
            Dim lsItemVer As String = ioMtx_10.GetValue("ItemVer", liRow)
            Dim lsLocCode As String = ioMtx_10.GetValue("LocCode", liRow)
            Dim lsBaseType As String = ioMtx_10.GetValue("BaseType", liRow)
            Dim liBaseEntry As Integer
            Dim liBaseLine As Integer
            Dim liItemLine As Integer
            Integer.TryParse(ioMtx_10.GetValue("BaseEntry", liRow), liBaseEntry)
            Integer.TryParse(ioMtx_10.GetValue("BaseLine", liRow), liBaseLine)
            Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liItemLine)

            Dim lsInDate As String = String.Empty
            ' The receipt date is copied only when the registration names a date field on the
            ' father and that field is not empty.
            Dim lbInDate As Boolean = (Not String.IsNullOrEmpty(ioItemLocation.InDateUid))

            If lbInDate Then
                ' Reads the date straight from the father form's edit text item.
                Dim loEditText As EditText = MyApplication.Forms.Item(ioItemLocation.FatherFormUid).Items.Item(ioItemLocation.InDateUid).Specific
                lsInDate = loEditText.Value
                If String.IsNullOrEmpty(lsInDate) Then lbInDate = False
            End If

            ' Matrix rows are 1-based and table rows 0-based, so row StartRow is offset StartRow -
            ' 1; GetLineData loads the matrix row into that offset before the values are set.
            ioDt_NewBatch.Rows.Offset = StartRow - 1
            ioMtx_20.GetLineData(StartRow)
            ' The new row gets the value returned by GetMaxId plus one as its LineId.
            ioDt_NewBatch.SetValue("LineId", Convert.ToString(ioDt_NewBatch.GetMaxId("LineId") + 1))
            ' Every new batch row carries the active line's ItemLine and base document fields,
            ' which SaveCreatedBatch and OK rely on.
            ioDt_NewBatch.SetValue("ItemLine", liItemLine.ToString)
            ioDt_NewBatch.SetValue("ItemCode", lsItemCode)
            ioDt_NewBatch.SetValue("ItemVer", lsItemVer)
            ioDt_NewBatch.SetValue("LocCode", lsLocCode)
            ioDt_NewBatch.SetValue("BaseType", lsBaseType)
            ioDt_NewBatch.SetValue("BaseEntry", liBaseEntry.ToString)
            ioDt_NewBatch.SetValue("BaseLine", liBaseLine.ToString)
            If lbInDate Then
                ioDt_NewBatch.SetValue("InDate", lsInDate)
            End If
            ' Writes the filled table row back into the matrix row.
            ioMtx_20.SetLineData(StartRow)
        End If
    End Sub

    ''' <summary>
    ''' Only changed cells are handled, and only while an item line is active.
    ''' </summary>
    Private Sub ioMtx_20_On_Validate(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Validate
        If pVal.BeforeAction Then
            If Not pVal.ItemChanged Then
                Return
            End If

            Dim liHeadRow As Integer = ioMtx_10.ActiveRow
            If liHeadRow <= 0 Then
                Return
            End If

            ' A new batch number with no quantity takes the line's open quantity, e.g. DocQuan 10
            ' with 4 already given sets 6.
            If pVal.ColUID = "DistNumber" Then
                ioDt_NewBatch.Rows.Offset = pVal.Row - 1
                ioMtx_20.GetLineData(pVal.Row)

                Dim lnQty As Decimal
                Dim lnOpenQty As Decimal

                Decimal.TryParse(ioDt_NewBatch.GetValueStr("Quantity"), lnQty)
                ' Reads OpenQty through the matrix row, so the value is the one currently shown
                ' for the line.
                If lnQty <= 0 Then
                    ioDt_ItemDetail.Rows.Offset = liHeadRow - 1
                    ioMtx_10.GetLineData(liHeadRow)

                    Decimal.TryParse(ioDt_ItemDetail.GetValueStr("OpenQty"), lnOpenQty)
                    ioDt_NewBatch.SetValue("Quantity", lnOpenQty.ToString)
                    ioMtx_20.SetLineData(pVal.Row)
                End If
                ' The totals count rows with a batch number, so they follow a quantity typed first too.
                RefreshItemQty(liHeadRow)

                ' Reread after RefreshItemQty, so it reflects the quantity just set.
                Decimal.TryParse(ioMtx_10.GetValue("OpenQty", ioMtx_10.ActiveRow), lnOpenQty)

                '当数量大于0且最后一行有批次号时，添加一行新行记录
                If lnOpenQty > 0 AndAlso (ioDt_NewBatch.Rows.Count = 0 OrElse
                                          Not String.IsNullOrEmpty(ioDt_NewBatch.GetValueStr("DistNumber", ioDt_NewBatch.Rows.Count - 1))) Then
                    ' A blank row is added only while quantity is still open and the last row
                    ' already has a batch number, so there is never more than one empty trailing
                    ' row.
                    ioDt_NewBatch.Rows.Add(1, True)
                    ioMtx_20.AddRow(1, ioMtx_20.VisualRowCount)
                End If
            ElseIf pVal.ColUID = "Quantity" Then
                ioDt_NewBatch.Rows.Offset = pVal.Row - 1
                ioMtx_20.GetLineData(pVal.Row)

                Dim lnQty As Decimal
                Decimal.TryParse(ioDt_NewBatch.GetValueStr("Quantity"), lnQty)

                ' Throwing here stops the validation, so a zero or negative quantity is not
                ' accepted.
                If lnQty <= 0 Then
                    Throw New UIException("B3", "B3S032001", "批次数量必须大于0", Nothing)
                End If

                ' Also raises an error when the total would exceed DocQuan.
                RefreshItemQty(liHeadRow)

                Dim lnOpenQty As Decimal
                Decimal.TryParse(ioMtx_10.GetValue("OpenQty", ioMtx_10.ActiveRow), lnOpenQty)

                '当数量大于0且最后一行有批次号时，添加一行新行记录
                If lnOpenQty > 0 AndAlso (ioDt_NewBatch.Rows.Count = 0 OrElse
                                          Not String.IsNullOrEmpty(ioDt_NewBatch.GetValueStr("DistNumber", ioDt_NewBatch.Rows.Count - 1))) Then
                    ioDt_NewBatch.Rows.Add(1, True)
                    ioMtx_20.AddRow(1, ioMtx_20.VisualRowCount)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Before the row goes, bin allocations for that line and batch are removed; after it goes, the
    ''' line's totals are recomputed.
    ''' </summary>
    Private Sub ioMtx_20_On_RowDelete(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowDelete
        If BeforeAction Then
            Dim liHeadRow As Integer

            liHeadRow = ioMtx_10.ActiveRow
            If liHeadRow > 0 Then
                ioDt_ItemDetail.Rows.Offset = liHeadRow - 1
                ' NewBatch offset follows the matrix row, StartRow - 1, to read the batch number
                ' of the row being deleted.
                ioDt_NewBatch.Rows.Offset = StartRow - 1

                Dim lsDistNumber As String
                lsDistNumber = ioDt_NewBatch.GetValueStr("DistNumber")

                Dim liItemLine As Integer
                Integer.TryParse(ioDt_ItemDetail.GetValueStr("ItemLine"), liItemLine)

                Dim lsCondition As String
                ' Filter form: [ItemLine]=3 and [DistNumber]= "A".
                lsCondition = String.Format("[ItemLine]={0} and [DistNumber]= ""{1}""", liItemLine.ToString, lsDistNumber)

                ioDt_BinResult.RemoveRecords(lsCondition)
            End If
        Else
            ' Flushing first makes the recount use the table without the deleted row.
            ioMtx_20.FlushToDataSource()
            RefreshItemQty(ioMtx_10.ActiveRow)
        End If
    End Sub

    Private Sub ioMtx_20_On_DoubleClick(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_DoubleClick
        If Not pVal.BeforeAction Then
            If pVal.ColUID = "BinAlloc" Then
                ' Saves the shown line so that BtchResult holds its current batches whenever the
                ' BinAlloc cell is double-clicked.
                SaveCreatedBatch(ioMtx_10.ActiveRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Describes Mtx_20 of this form, with BinResult as its bin table, as an item matrix under its
    ''' own UID, and passes this description to InvokeMethod on the form itself.
    ''' </summary>
    Private Sub RegFormForBatchOrBinSelect()
        Dim loItemLocation As New ItemLocation

        ' RegKey equals this form's UID, the same key AutoCreateBatch passes with
        ' B3_RefreshBinAlloc.
        loItemLocation.RegKey = MyForm.UniqueID
        loItemLocation.FormOpType = B3_FormOpType.IB
        loItemLocation.FatherFormUid = MyForm.UniqueID

        '矩阵UID
        loItemLocation.MatrixUid = "Mtx_20"

        '单身字段列UID
        loItemLocation.LineIdColUid = "ItemLine"
        loItemLocation.ItemCodeColUid = "ItemCode"
        loItemLocation.ItemVerColUid = "ItemVer"
        loItemLocation.LocCodeColUid = "LocCode"
        loItemLocation.QuantityColUid = "Quantity"
        loItemLocation.DistNumberColUid = "DistNumber"

        '是否有创建Bin分配
        loItemLocation.BinAllocColUid = "BinAlloc"

        loItemLocation.BsTypeColUid = "BaseType"
        loItemLocation.BsEntryColUid = "BaseEntry"
        loItemLocation.BsLineColUid = "BaseLine"

        ' The bin location always uses the DataTable BinResult and the batch object type.
        loItemLocation.BinLocation = New BinLocation

        loItemLocation.BinLocation.DtBinUid = "BinResult"
        loItemLocation.BinLocation.ObjType = B3_SnBObjType.Batch
        loItemLocation.BinLocation.ItemLineColUid = "ItemLine"
        loItemLocation.BinLocation.ObjTypeColUid = "ObjType"
        loItemLocation.BinLocation.BinEntryUid = "BinEntry"
        loItemLocation.BinLocation.BinCodeUid = "BinCode"
        loItemLocation.BinLocation.QuantityColUid = "Quantity"
        loItemLocation.BinLocation.DistNumberColUid = "DistNumber"
        loItemLocation.BinLocation.ItemCodeColUid = "ItemCode"
        loItemLocation.BinLocation.ItemVerColUid = "ItemVer"
        loItemLocation.BinLocation.LocCodeColUid = "LocCode"

        MyForm.InvokeMethod("B3_RegForBatchOrBin", New Object() {loItemLocation})
    End Sub

    ''' <summary>
    ''' Reads the registration and the father's read-only flag, then fills BinResult and BtchResult
    ''' from the father's existing records, removing records whose item no longer matches their
    ''' line.
    ''' </summary>
    Private Sub CheckAndSetFormParams()
        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lsLocCode As String
        Dim lsSql As String
        Dim lsBaseType As String
        Dim liBaseEntry As Integer
        Dim liBaseLine As Integer
        Dim lsXmlRowDataStr As String
        Dim lsXmlRowTmp As String
        Dim lsQtyKey As String
        Dim lsDistNumber As String
        Dim lsObjType As String
        Dim lnBinQuan As Decimal
        Dim lnCreateQuan As Decimal
        Dim liItemLine As Integer
        Dim liBinEntry As Integer
        Dim liRow As Integer

        Dim loSortedBinQtyList As New SortedList(Of String, Decimal)


        ' Without an ItemLocation parameter the form cannot work, so creation is stopped with an
        ' error.
        If MyForm.Params.Contains("ItemLocation") Then
            ioItemLocation = MyForm.Params.Item("ItemLocation").Value
        Else
            Throw New UIException("B3", "B3S032", "缺少注册信息！", Nothing)
        End If

        ioForm_Father = MyApplication.Forms(ioItemLocation.FatherFormUid)
        ioMtx_ItemDetail = ioForm_Father.Items(ioItemLocation.MatrixUid).Specific

        'Get FormMode
        ibFormReadOnly = False

        ' The father's answer replaces the default only when it is a Boolean; Nothing or another
        ' type leaves the form editable.
        Dim loResObj As Object
        loResObj = ioForm_Father.InvokeMethod("B3_IsBtchBinReadOnly", Nothing)
        If loResObj IsNot Nothing AndAlso ibFormReadOnly.GetType Is loResObj.GetType Then
            ibFormReadOnly = loResObj
        End If

        'Get DbDsOrDt
        If ioItemLocation.BatchLocation.DataSourceType = B3_DataSourceType.DBDataSource Then
            ' Exactly one of each pair is set, depending on the data source type in the
            ' registration.
            ioDbds_Batch = ioForm_Father.DataSources.DBDataSources.Item(ioItemLocation.BatchLocation.DbdsBatchUid)
            ioDt_Batch = Nothing
        Else
            ioDbds_Batch = Nothing
            ioDt_Batch = ioForm_Father.DataSources.DataTables.Item(ioItemLocation.BatchLocation.DtBatchUid)
        End If

        If ioItemLocation.BinLocation.DataSourceType = B3_DataSourceType.DBDataSource Then
            ioDbds_Bin = ioForm_Father.DataSources.DBDataSources.Item(ioItemLocation.BinLocation.DbdsBinUid)
            ioDt_Bin = Nothing
        Else
            ioDbds_Bin = Nothing
            ioDt_Bin = ioForm_Father.DataSources.DataTables.Item(ioItemLocation.BinLocation.DtBinUid)
        End If

        ' Bin rows are collected as XML and expanded by a stored procedure, so the table starts
        ' empty.
        ioDt_BinResult.Rows.Clear()
        lsXmlRowDataStr = String.Empty

        ' One XML row per bin record; placeholders 0-10 are filled in the order of the
        ' String.Format call at the end of the loop.
        lsXmlRowTmp = "<Row><ItemCode>{0}</ItemCode><ItemVer>{1}</ItemVer><LocCode>{2}</LocCode><ItemLine>{3}</ItemLine><DistNumber>{4}</DistNumber><BinEntry>{5}</BinEntry>" +
                    "<CreatedQty>{6}</CreatedQty><BaseType>{7}</BaseType><BaseEntry>{8}</BaseEntry><BaseLine>{9}</BaseLine><ObjType>{10}</ObjType></Row>" + vbNewLine

        ' Walks backwards so that RemoveRecord on liIndex does not shift records still to be
        ' visited.
        For liIndex As Integer = DbDtMethods.GetSize(ioDbds_Bin, ioDt_Bin) - 1 To 0 Step -1
            lsObjType = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ObjTypeColUid, liIndex)
            ' Only bin records of the batch object type are loaded; others stay in the father and
            ' are not shown.
            If lsObjType = B3_SnBObjType.Batch Then
                Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.QuantityColUid, liIndex), lnBinQuan)
                Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemLineColUid, liIndex), liItemLine)
                Integer.TryParse(DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.BinEntryUid, liIndex), liBinEntry)
                lsDistNumber = DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.DistNumberColUid, liIndex)

                'Condition Check Start
                liRow = 1

                lsItemCode = String.Empty
                lsItemVer = String.Empty
                lsLocCode = String.Empty
                lsBaseType = String.Empty

                ' Looks for the father matrix row whose LineId equals the record's ItemLine; an
                ' empty item code afterwards means no row matched.
                Do While liRow <= ioMtx_ItemDetail.VisualRowCount
                    If liItemLine.ToString() = ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRow) Then
                        lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liRow)

                        lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, liRow)
                        ' An empty item version is treated as "0", both here and when comparing
                        ' with the stored version.
                        lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)

                        lsLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liRow)

                        If Not String.IsNullOrEmpty(ioItemLocation.BinLocation.ItemCodeColUid) Then
                            ' When the bin source keeps item data, a record whose item, version or
                            ' location differs from its line is removed from the father's source
                            ' and skipped.
                            If lsItemCode <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemCodeColUid, liIndex) OrElse
                                lsItemVer <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.ItemVerColUid, liIndex) OrElse
                                ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liRow) <> DbDtMethods.GetValue(ioDbds_Bin, ioDt_Bin, ioItemLocation.BinLocation.LocCodeColUid, liIndex) Then
                                ' Continue For leaves the Do loop and moves on to the next record.
                                DbDtMethods.RemoveRecord(ioDbds_Bin, ioDt_Bin, liIndex)

                                '查找下一个物料行
                                Continue For
                            End If
                        End If

                        'Get baseobject info
                        If Not String.IsNullOrEmpty(ioItemLocation.BsType) OrElse
                           Not String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) Then

                            If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                                lsBaseType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, liRow)
                            Else
                                lsBaseType = ioItemLocation.BsType
                            End If

                            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, liRow), liBaseEntry)

                            If Not String.IsNullOrEmpty(ioItemLocation.BsLineColUid) Then
                                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, liRow), liBaseLine)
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

                    liRow += 1
                Loop

                ' Records whose line was not found are neither sent to the procedure nor counted.
                If Not String.IsNullOrEmpty(lsItemCode) Then
                    lsXmlRowDataStr += String.Format(lsXmlRowTmp, lsItemCode, lsItemVer, lsLocCode, liItemLine.ToString, lsDistNumber, liBinEntry.ToString, lnBinQuan.ToString, lsBaseType, liBaseEntry.ToString, liBaseLine.ToString, lsObjType)

                    lsQtyKey = liItemLine.ToString + "," + lsDistNumber
                    If loSortedBinQtyList.ContainsKey(lsQtyKey) Then
                        loSortedBinQtyList.Item(lsQtyKey) += lnBinQuan
                    Else
                        loSortedBinQtyList.Add(lsQtyKey, lnBinQuan)
                    End If
                End If
            End If
        Next

        '获取Bin-CreatedBatch信息
        lsSql = String.Format("exec B3_BtchBin_GetSelectedBinDtlForCreate '{0}'", EscapeSql(lsXmlRowDataStr))

        ' The XML goes in as one quoted string, with quotes doubled by EscapeSql.
        ioDt_BinResult.ExecuteQuery(lsSql)

        ' An empty result is cleared so no blank row remains.
        If ioDt_BinResult.IsEmpty Then
            ioDt_BinResult.Rows.Clear()
        End If

        'Get CreatedBatch 
        ioDt_BtchResult.Rows.Clear()

        ' Same backward walk and line matching for the batch records; unlike bins, a batch whose
        ' line is not found is still added, with empty item code and location.
        For liIndex As Integer = DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch) - 1 To 0 Step -1
            If DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ObjTypeColUid, liIndex) = B3_SnBObjType.Batch Then
                Integer.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemLineColUid, liIndex), liItemLine)
                lsDistNumber = DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.DistNumberColUid, liIndex)

                'Condition Check Start
                liRow = 1

                lsItemCode = String.Empty
                lsItemVer = String.Empty
                lsLocCode = String.Empty
                lsBaseType = String.Empty

                Do While liRow <= ioMtx_ItemDetail.VisualRowCount
                    If liItemLine.ToString() = ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRow) Then
                        lsItemCode = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liRow)

                        lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, liRow)
                        lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)

                        lsLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liRow)

                        If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.ItemCodeColUid) Then
                            If lsItemCode <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemCodeColUid, liIndex) OrElse
                               lsItemVer <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemVerColUid, liIndex) OrElse
                               ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liRow) <> DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocCodeColUid, liIndex) Then
                                DbDtMethods.RemoveRecord(ioDbds_Batch, ioDt_Batch, liIndex)
                                '查找下一个物料行
                                Continue For
                            End If
                        End If

                        'Get baseobject info
                        If Not String.IsNullOrEmpty(ioItemLocation.BsType) OrElse
                           Not String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) Then

                            If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                                lsBaseType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, liRow)
                            Else
                                lsBaseType = ioItemLocation.BsType
                            End If

                            Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, liRow), liBaseEntry)

                            If Not String.IsNullOrEmpty(ioItemLocation.BsLineColUid) Then
                                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, liRow), liBaseLine)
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

                    liRow += 1
                Loop

                ' Each matching batch record becomes one BtchResult row.
                ioDt_BtchResult.Rows.Add(1, True)

                ioDt_BtchResult.SetValue("ItemLine", liItemLine.ToString)
                ioDt_BtchResult.SetValue("DistNumber", lsDistNumber)
                ' Quantity is copied as stored in the father; BinAlloc is the bin total summed
                ' above, or 0 when the batch has no bins.
                ioDt_BtchResult.SetValue("Quantity", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.QuantityColUid, liIndex))

                '批次已分配数量(in Bin)
                lsQtyKey = liItemLine.ToString + "," + lsDistNumber
                If loSortedBinQtyList.ContainsKey(lsQtyKey) Then
                    lnCreateQuan = loSortedBinQtyList.Item(lsQtyKey)
                Else
                    lnCreateQuan = 0
                End If

                ioDt_BtchResult.SetValue("BinAlloc", lnCreateQuan.ToString)

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.Quantity2ColUid) Then
                    ioDt_BtchResult.SetValue("Quantity2", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.Quantity2ColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfSerialColUid) Then
                    ioDt_BtchResult.SetValue("MnfSerial", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfSerialColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.LotNumberColUid) Then
                    ioDt_BtchResult.SetValue("LotNumber", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LotNumberColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.StatusColUid) Then
                    ioDt_BtchResult.SetValue("Status", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.StatusColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.ExpDateColUid) Then
                    ioDt_BtchResult.SetValue("ExpDate", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ExpDateColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.MnfDateColUid) Then
                    ioDt_BtchResult.SetValue("MnfDate", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.MnfDateColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.InDateColUid) Then
                    ioDt_BtchResult.SetValue("InDate", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.InDateColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.LocationColUid) Then
                    ioDt_BtchResult.SetValue("Location", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.LocationColUid, liIndex))
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.BatchLocation.NotesColUid) Then
                    ioDt_BtchResult.SetValue("Notes", DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.NotesColUid, liIndex))
                End If

                ' Item data is taken from the father's line rather than from the batch record.
                ioDt_BtchResult.SetValue("ItemCode", lsItemCode)
                ioDt_BtchResult.SetValue("ItemVer", lsItemVer)
                ioDt_BtchResult.SetValue("LocCode", lsLocCode)

                'Get baseobject info
                ioDt_BtchResult.SetValue("BaseType", lsBaseType)
                ioDt_BtchResult.SetValue("BaseEntry", liBaseEntry.ToString)
                ioDt_BtchResult.SetValue("BaseLine", liBaseLine.ToString)

                'Get batch userfields.
                Dim lsColumnName As String
                ' User fields are copied for each NewBatch column starting with U_ that the
                ' father's batch source also has.
                For liColIndex As Integer = 0 To ioDt_NewBatch.Columns.Count - 1
                    lsColumnName = ioDt_NewBatch.Columns.Item(liColIndex).Name
                    If lsColumnName.StartsWith("U_") AndAlso DbDtMethods.FieldExists(ioDbds_Batch, ioDt_Batch, lsColumnName) Then
                        ioDt_BtchResult.SetValue(lsColumnName, DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, lsColumnName, liIndex))
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the item lines through GenItemDetailSql and the stored procedure, then shows them in
    ''' Mtx_10.
    ''' </summary>
    Private Sub LoadItemDetail()
        Try
            ' The form is frozen during the load; Finally unfreezes it even when the query fails.
            MyForm.Freeze(True)
            Dim lsSql As String

            ioDt_ItemDetail.Rows.Clear()

            lsSql = GenItemDetailSql()

            Dim loSqlDt As DataTable = GetDataTable("B3_Sql")
            loSqlDt.ExecuteQuery(lsSql)

            ' The result is copied into ItemDetail through its XML form only when the first row is
            ' not empty, so no result leaves ItemDetail empty.
            If Not loSqlDt.IsRowEmpty(0) Then
                Dim lsXML As String = loSqlDt.SerializeAsXML(BoDataTableXmlSelect.dxs_All)

                ioDt_ItemDetail.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsXML)
            End If

            ioMtx_10.LoadFromDataSource()
            ioMtx_10.AutoResizeColumns()

            ' BatchCount is editable only on lines whose ManSerNum is not "Y".
            Dim liIndex As Integer = ioMtx_10.Columns("BatchCount").Index

            For liRow As Integer = 1 To ioMtx_10.VisualRowCount
                ioMtx_10.CommonSetting.SetCellEditable(liRow, liIndex, ioMtx_10.GetValue("ManSerNum", liRow) <> "Y")
            Next
        Catch ex As Exception
            Throw ex
        Finally
            MyForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the exec text for the item-detail procedure, with one XML row per father line that
    ''' has an item code and a positive quantity.
    ''' </summary>
    Private Function GenItemDetailSql() As String
        Dim lsSql As String
        Dim liItemLine As Integer
        Dim lnDocQuan As Decimal
        Dim lnCreateQuan As Decimal
        Dim lnNumPerMsr As Decimal
        Dim liTotalNum As Integer
        Dim lsItemVer As String
        Dim lsBaseType As String
        Dim liBaseEntry As Integer
        Dim liBaseLine As Integer
        Dim lsXmlRowTmp As String
        Dim lsFrmLocCode As String

        'Get AllocedQuantity&TotalObjects for every Item.
        'Create 2 Collections to save these values will be automatically sorted by Key(ItemLine)
        Dim loSortedQtyList As New SortedList(Of Integer, Decimal)
        ' Two sorted lists keyed by ItemLine: summed batch quantity and number of batch records.
        Dim loSortedCnUmList As New SortedList(Of Integer, Integer)

        Dim lnQty As Decimal
        Dim liLine As Integer
        ' Counts every record of the father's batch source, whatever its object type.
        For i As Integer = 0 To DbDtMethods.GetSize(ioDbds_Batch, ioDt_Batch) - 1
            Decimal.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.QuantityColUid, i), lnQty)
            Integer.TryParse(DbDtMethods.GetValue(ioDbds_Batch, ioDt_Batch, ioItemLocation.BatchLocation.ItemLineColUid, i), liLine)

            If loSortedQtyList.ContainsKey(liLine) Then
                loSortedQtyList.Item(liLine) += lnQty
            Else
                loSortedQtyList.Add(liLine, lnQty)
            End If

            If loSortedCnUmList.ContainsKey(liLine) Then
                loSortedCnUmList.Item(liLine) += 1
            Else
                loSortedCnUmList.Add(liLine, 1)
            End If
        Next

        lsSql = String.Empty

        lsXmlRowTmp = "<Row><LineId>{0}</LineId><ItemCode>{1}</ItemCode><ItemVer>{2}</ItemVer><LocCode>{3}</LocCode><Quantity>{4}</Quantity>" +
                    "<CreatedQty>{5}</CreatedQty><TotalObj>{6}</TotalObj><BaseType>{7}</BaseType><BaseEntry>{8}</BaseEntry><BaseLine>{9}</BaseLine>" +
                    "<FrmLocCode>{10}</FrmLocCode></Row>" + vbNewLine

        For liRow As Integer = 1 To ioMtx_ItemDetail.VisualRowCount
            If Not String.IsNullOrEmpty(ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liRow)) Then
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRow), liItemLine)

                Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.QuantityColUid, liRow), lnDocQuan)

                ' Lines with zero or negative quantity are left out of the detail entirely.
                If lnDocQuan <= 0 Then
                    Continue For
                End If

                If Not String.IsNullOrEmpty(ioItemLocation.NumPerMsrColUid) Then
                    Decimal.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.NumPerMsrColUid, liRow), lnNumPerMsr)
                    ' Quantity is multiplied by the per-unit factor, with 0 treated as 1, e.g. 5 x
                    ' 12 = 60.
                    lnDocQuan *= IIf(lnNumPerMsr = 0, 1, lnNumPerMsr)
                End If

                ' Lines without batch records get CreatedQty 0 and TotalObj 0.
                If loSortedQtyList.ContainsKey(liItemLine) Then
                    lnCreateQuan = loSortedQtyList.Item(liItemLine)
                Else
                    lnCreateQuan = 0
                End If

                If loSortedCnUmList.ContainsKey(liItemLine) Then
                    liTotalNum = loSortedCnUmList.Item(liItemLine)
                Else
                    liTotalNum = 0
                End If

                lsItemVer = ioMtx_ItemDetail.GetValue(ioItemLocation.ItemVerColUid, liRow)
                lsItemVer = IIf(String.IsNullOrEmpty(lsItemVer), "0", lsItemVer)

                'Get baseobject info
                If Not String.IsNullOrEmpty(ioItemLocation.BsType) OrElse
                   Not String.IsNullOrEmpty(ioItemLocation.BsTypeColUid) Then

                    If String.IsNullOrEmpty(ioItemLocation.BsType) Then
                        lsBaseType = ioMtx_ItemDetail.GetValue(ioItemLocation.BsTypeColUid, liRow)
                    Else
                        lsBaseType = ioItemLocation.BsType
                    End If

                    Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsEntryColUid, liRow), liBaseEntry)

                    If Not String.IsNullOrEmpty(ioItemLocation.BsLineColUid) Then
                        Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.BsLineColUid, liRow), liBaseLine)
                    Else
                        liBaseLine = 0
                    End If
                Else
                    lsBaseType = String.Empty
                    liBaseEntry = 0
                    liBaseLine = 0
                End If

                ' The from-location is sent only when the column is registered and exists in the
                ' father's matrix; otherwise an empty value is sent.
                If Not String.IsNullOrEmpty(ioItemLocation.FromLocCodeColUid) AndAlso
                        ioMtx_ItemDetail.Columns.Exists(ioItemLocation.FromLocCodeColUid) Then
                    lsFrmLocCode = ioMtx_ItemDetail.GetValue(ioItemLocation.FromLocCodeColUid, liRow)
                Else
                    lsFrmLocCode = ""
                End If

                lsSql += String.Format(lsXmlRowTmp, ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRow), ioMtx_ItemDetail.GetValue(ioItemLocation.ItemCodeColUid, liRow), lsItemVer, ioMtx_ItemDetail.GetValue(ioItemLocation.LocCodeColUid, liRow), lnDocQuan.ToString, lnCreateQuan.ToString, liTotalNum.ToString, lsBaseType, liBaseEntry.ToString, liBaseLine.ToString, lsFrmLocCode)
            End If
        Next

        ' All rows go in as one quoted string, with quotes doubled by EscapeSql.
        Return String.Format("exec B3_BtchBin_GetBatchItemDetailForCreate '{0}'", EscapeSql(lsSql))
    End Function

    ''' <summary>
    ''' Fills NewBatch and Mtx_20 with the BtchResult rows of the given Mtx_10 row's ItemLine; row 0
    ''' or less does nothing.
    ''' </summary>
    Private Sub LoadCreatedBatch(ByVal liRow As Integer)
        '1. 选择行
        '2. 将对应行的批次信息 Load 到创建批次结果矩阵(只读)
        '3. 将此次行的创建批次信息Load到创建批次矩阵(可编辑)

        Dim liItemLine As Integer
        Dim lsKey As String
        Dim lsListKey As String
        Dim lnOpenQty As Decimal

        If liRow <= 0 Then
            Return
        End If

        MyForm.FreezeForm(
            Sub()
                ' Runs inside FreezeForm, so the form redraws once after the lambda.
                Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liItemLine)

                ioDt_NewBatch.Rows.Clear()
                ioList_CreatedBatch.Clear()

                ' SelectRecords returns BtchResult offsets for the line, each copied into NewBatch
                ' in turn.
                Dim liRows() As Integer = ioDt_BtchResult.SelectRecords("[ItemLine]=" & liItemLine.ToString())

                For liIndex As Integer = 0 To liRows.Length - 1
                    Dim liOffset As Integer = liRows(liIndex)

                    ioDt_NewBatch.CopyFromEx(ioDt_BtchResult, liOffset, 1, True)
                    ' LineId is renumbered to the row count after each copy, giving 1, 2, 3 for
                    ' three batches.
                    ioDt_NewBatch.SetValue("LineId", ioDt_NewBatch.Rows.Count - 1, ioDt_NewBatch.Rows.Count.ToString())

                    lsKey = ioDt_BtchResult.GetValueStr("DistNumber", liOffset)
                    lsListKey = liItemLine.ToString + "," + lsKey
                    ' Each DistNumber must appear once per item line here, since SortedList.Add
                    ' throws on a repeated key.
                    Me.ioList_CreatedBatch.Add(lsListKey, ioDt_NewBatch.Rows.Count - 1)
                Next
                ioMtx_20.LoadFromDataSource()

                '当数量大于0时，添加一行新行记录
                Decimal.TryParse(ioMtx_10.GetValue("OpenQty", liRow), lnOpenQty)

                ' An empty entry row is offered only when the form is editable and quantity is
                ' still open.
                If Not ibFormReadOnly AndAlso lnOpenQty > 0 Then
                    ioDt_NewBatch.Rows.Add(1, True)
                    ioMtx_20.AddRow(1, ioMtx_20.VisualRowCount)
                End If
            End Sub
        )
    End Sub

    Private Sub SaveCreatedBatch(ByVal liRow As Integer)
        '1. 将矩阵里的批次信息更新到批次结果(先删除后插入)

        Dim liItemLine As Integer
        Dim lnQty As Decimal


        If liRow <= 0 Then
            Return
        End If

        Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRow), liItemLine)

        If liItemLine <= 0 Then
            Return
        End If

        '先删除后新增
        ioDt_BtchResult.RemoveRecords("[ItemLine]=" & liItemLine.ToString)
        ' Flushing pulls the latest matrix edits into NewBatch before they are filtered and
        ' copied.
        ioMtx_20.FlushToDataSource()

        ' Walks backwards so Rows.Remove does not skip rows; drops rows with no quantity or no
        ' batch number, including the blank entry row.
        For liIndex As Integer = ioDt_NewBatch.Rows.Count - 1 To 0 Step -1
            Decimal.TryParse(ioDt_NewBatch.GetValue("Quantity", liIndex), lnQty)

            If lnQty <= 0 OrElse String.IsNullOrEmpty(ioDt_NewBatch.GetValue("DistNumber", liIndex)) Then
                ioDt_NewBatch.Rows.Remove(liIndex)
            End If
        Next

        ' The remaining rows are appended to BtchResult, which still holds the other lines'
        ' batches.
        ioDt_BtchResult.CopyFromEx(ioDt_NewBatch, 0, ioDt_NewBatch.Rows.Count, True)
    End Sub

    ''' <summary>
    ''' Recomputes the line's totals from NewBatch, i.e. the batches being edited, and writes them
    ''' to the Mtx_10 row.
    ''' </summary>
    Private Sub RefreshItemQty(ByVal liRow As Integer)
        Dim lnQty As Decimal
        Dim lnDocQty As Decimal
        Dim lnOpenQty As Decimal
        Dim lnTotalQty As Decimal
        Dim liTotalObj As Integer

        If liRow <= 0 Then
            Return
        End If

        ' The ItemDetail offset is the matrix row minus one; SetValue below writes to this row.
        ioDt_ItemDetail.Rows.Offset = liRow - 1

        Decimal.TryParse(ioDt_ItemDetail.GetValueStr("DocQuan"), lnDocQty)

        ioMtx_20.FlushToDataSource()

        lnTotalQty = 0
        liTotalObj = 0

        For liIndex As Integer = 0 To ioDt_NewBatch.Rows.Count - 1
            ioDt_NewBatch.Rows.Offset = liIndex

            ' Only rows with a batch number count, e.g. DocQuan 10 with batches 4, 3 and a blank
            ' row gives total 7, open 3 and 2 objects.
            If String.IsNullOrEmpty(ioDt_NewBatch.GetValueStr("DistNumber")) Then
                Continue For
            End If

            Decimal.TryParse(ioDt_NewBatch.GetValueStr("Quantity"), lnQty)
            lnTotalQty += lnQty
            liTotalObj += 1
        Next

        lnOpenQty = lnDocQty - lnTotalQty
        ' Allocating more than DocQuan raises an error, and the line's totals are not updated.
        If lnOpenQty < 0 Then
            Throw New UIException("B3", "B3S032", "分配数量不能大于未清数量")
        End If

        ioDt_ItemDetail.SetValue("TotalCreat", lnTotalQty.ToString())
        ioDt_ItemDetail.SetValue("OpenQty", lnOpenQty.ToString())
        ioDt_ItemDetail.SetValue("TotalObj", liTotalObj.ToString())

        ioMtx_10.SetLineData(liRow)
    End Sub

    ''' <summary>
    ''' Same totals as RefreshItemQty, but taken from the line's rows in BtchResult, for use when
    ''' NewBatch does not hold that line.
    ''' </summary>
    Private Sub RefreshItemQtyFromBatchResult(ByVal liRow As Integer)
        Dim lnQty As Decimal
        Dim lnDocQty As Decimal
        Dim lnOpenQty As Decimal
        Dim lnTotalQty As Decimal
        Dim liTotalObj As Integer
        Dim liOffset As Integer

        If liRow <= 0 Then
            Return
        End If

        ioDt_ItemDetail.Rows.Offset = liRow - 1

        Decimal.TryParse(ioDt_ItemDetail.GetValueStr("DocQuan"), lnDocQty)

        Dim liItemLine As Integer
        Integer.TryParse(ioDt_ItemDetail.GetValue("ItemLine"), liItemLine)

        lnTotalQty = 0
        liTotalObj = 0

        ' Selects BtchResult offsets by the ItemLine read from ItemDetail.
        Dim ary As Integer() = ioDt_BtchResult.SelectRecords("[ItemLine]=" & liItemLine.ToString)

        For liIndex As Integer = 0 To ary.Length - 1
            liOffset = ary(liIndex)
            ioDt_BtchResult.Rows.Offset = liOffset

            If String.IsNullOrEmpty(ioDt_BtchResult.GetValueStr("DistNumber")) Then
                Continue For
            End If

            Decimal.TryParse(ioDt_BtchResult.GetValueStr("Quantity"), lnQty)
            lnTotalQty += lnQty
            liTotalObj += 1
        Next

        lnOpenQty = lnDocQty - lnTotalQty
        If lnOpenQty < 0 Then
            Throw New UIException("B3", "B3S032", "分配数量不能大于未清数量")
        End If

        ioDt_ItemDetail.SetValue("TotalCreat", lnTotalQty.ToString())
        ioDt_ItemDetail.SetValue("OpenQty", lnOpenQty.ToString())
        ioDt_ItemDetail.SetValue("TotalObj", liTotalObj.ToString())

        ioMtx_10.SetLineData(liRow)
    End Sub

    ''' <summary>
    ''' Replaces all batches and bins of every line with newly generated ones, then reloads the
    ''' active line.
    ''' </summary>
    Private Sub AutoCreateBatch()
        Dim liRow As Integer
        Dim liBaseEntry As Integer
        Dim liBaseLine As Integer
        Dim liItemLine As Integer
        Dim liBatchCount As Integer
        Dim lsSql As String
        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lsLocCode As String
        Dim lsBaseType As String
        Dim lnDocQuan As Decimal
        Dim lsDistNumber As String
        Dim lbInDate As Boolean = False
        Dim lsInDate As String

        ' The batches typed on the shown line count as created too.
        SaveCreatedBatch(ioMtx_10.ActiveRow)

        ' Only the first BtchResult row is checked; if it has a batch number the user must
        ' confirm, and any answer but the first button aborts through an empty UIException.
        If ioDt_BtchResult.Rows.Count > 0 AndAlso
           Not String.IsNullOrEmpty(ioDt_BtchResult.GetValueStr("DistNumber", 0)) Then

            If MessageBox("B3S032001", "自动创建批次会删除已创建批次，是否继续？", Nothing, 1, "是", "否", "") <> 1 Then
                Throw New UIException("")
            End If
        End If

        ' The active row is remembered so its batches can be shown again at the end.
        ioMtx_10.FlushToDataSource()
        liRow = ioMtx_10.ActiveRow

        ' Both working tables are emptied, so each line is generated for its full DocQuan rather
        ' than its open quantity.
        ioDt_BtchResult.Rows.Clear()
        ioDt_BinResult.Rows.Clear()

        lsInDate = String.Empty
        lbInDate = (Not String.IsNullOrEmpty(ioItemLocation.InDateUid))

        If lbInDate Then
            Dim loEditText As EditText = MyApplication.Forms.Item(ioItemLocation.FatherFormUid).Items.Item(ioItemLocation.InDateUid).Specific
            lsInDate = loEditText.Value
            If String.IsNullOrEmpty(lsInDate) Then lbInDate = False
        End If

        Dim loSqlDt As DataTable = GetDataTable("B3_Sql")
        ' One procedure call per item line, passing item, quantity, requested batch count, base
        ' document fields and the father's object type.
        For liIndex As Integer = 0 To ioDt_ItemDetail.Rows.Count - 1
            lsItemCode = ioDt_ItemDetail.GetValueStr("ItemCode", liIndex)

            lsItemVer = ioDt_ItemDetail.GetValueStr("ItemVer", liIndex)

            lsLocCode = ioDt_ItemDetail.GetValueStr("LocCode", liIndex)
            lsBaseType = ioDt_ItemDetail.GetValueStr("BaseType", liIndex)
            Decimal.TryParse(ioDt_ItemDetail.GetValueStr("DocQuan", liIndex), lnDocQuan)
            Integer.TryParse(ioDt_ItemDetail.GetValueStr("ItemLine", liIndex), liItemLine)
            Integer.TryParse(ioDt_ItemDetail.GetValueStr("BaseEntry", liIndex), liBaseEntry)
            Integer.TryParse(ioDt_ItemDetail.GetValueStr("BaseLine", liIndex), liBaseLine)
            Integer.TryParse(ioDt_ItemDetail.GetValueStr("BatchCount", liIndex), liBatchCount)

            ' Text arguments are quoted and escaped; numeric ones are placed in the text unquoted.
            lsSql = String.Format("exec B3_BtchBin_GetNewBatchs '{0}', '{1}', '{2}', {3}, {4}, '{5}', {6}, {7}, '{8}', {9}, {10}",
                                  EscapeSql(lsItemCode), EscapeSql(lsItemVer), EscapeSql(lsLocCode), lnDocQuan, liBatchCount, EscapeSql(lsBaseType), liBaseEntry, liBaseLine,
                                  ioItemLocation.FatherFormObjType, 0, 0)

            loSqlDt.ExecuteQuery(lsSql)

            If Not loSqlDt.IsEmpty Then
                ' The new rows are appended, so the loop below runs over the last
                ' loSqlDt.Rows.Count rows of BtchResult.
                ioDt_BtchResult.CopyFromEx(loSqlDt, 0, loSqlDt.Rows.Count, True)
                For liIndex2 As Integer = ioDt_BtchResult.Rows.Count - loSqlDt.Rows.Count To ioDt_BtchResult.Rows.Count - 1
                    ioDt_BtchResult.SetValue("ItemLine", liIndex2, liItemLine.ToString)
                    ioDt_BtchResult.SetValue("ItemCode", liIndex2, lsItemCode)
                    ioDt_BtchResult.SetValue("ItemVer", liIndex2, lsItemVer)
                    ioDt_BtchResult.SetValue("LocCode", liIndex2, lsLocCode)
                    ioDt_BtchResult.SetValue("BaseType", liIndex2, lsBaseType)
                    ioDt_BtchResult.SetValue("BaseEntry", liIndex2, liBaseEntry.ToString)
                    ioDt_BtchResult.SetValue("BaseLine", liIndex2, liBaseLine.ToString)
                    If lbInDate Then
                        ioDt_BtchResult.SetValue("InDate", liIndex2, lsInDate)
                    End If

                    lsDistNumber = ioDt_BtchResult.GetValueStr("DistNumber", liIndex2)

                    ' Each new batch gets its bins right away; AllocBin reads the batch back from
                    ' BtchResult, so the stamps above must be set first.
                    AllocBin(liItemLine, lsDistNumber)
                Next
            End If

            ' Mtx_10 rows are 1-based, so table offset liIndex is matrix row liIndex + 1.
            RefreshItemQtyFromBatchResult(liIndex + 1)
        Next

        LoadCreatedBatch(liRow)

        ' The key sent is this form's UID, the RegKey registered in RegFormForBatchOrBinSelect.
        MyForm.InvokeMethod("B3_RefreshBinAlloc", New Object() {MyForm.UniqueID})
    End Sub

    Private Sub AutoSelectRowMtx10()
        Dim liRowDetail As Integer
        Dim liRowMtx10 As Integer
        Dim liItemLine As Integer
        Dim liItemLine10 As Integer

        ' Nothing happens while a row is already selected. Otherwise the row whose ItemLine
        ' matches the father's active line is chosen, or row 1 when the father has no active
        ' row or its line is not listed.
        If ioMtx_10 IsNot Nothing AndAlso ioMtx_10.VisualRowCount > 0 AndAlso
           ioMtx_10.GetNextSelectedRow(0, BoOrderType.ot_SelectionOrder) <= 0 Then

            '自动选择第一行
            liRowDetail = ioMtx_ItemDetail.ActiveRow
            If liRowDetail <= 0 Then
                liRowDetail = 1
            Else
                '查询与矩阵10行对应的行
                Integer.TryParse(ioMtx_ItemDetail.GetValue(ioItemLocation.LineIdColUid, liRowDetail), liItemLine)

                ' Row 1 is the fallback when no Mtx_10 row has the father's ItemLine.
                liRowDetail = 1
                For liRowMtx10 = 1 To ioMtx_10.VisualRowCount
                    Integer.TryParse(ioMtx_10.GetValue("ItemLine", liRowMtx10), liItemLine10)

                    If liItemLine10 = liItemLine Then
                        liRowDetail = liRowMtx10
                        Exit For
                    End If
                Next
            End If

            If Not ioMtx_10.IsRowSelected(liRowDetail) Then
                ioMtx_10.SelectRow(liRowDetail, True, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the BinResult rows of one line and batch with the bins returned by the allocation
    ''' procedure; it throws when the batch is not in BtchResult.
    ''' </summary>
    Private Sub AllocBin(ByVal liItemLine As Integer, ByVal lsDistNumber As String)
        '自动分配Bin
        '先删除行，再新增
        Dim loSqlDt As DataTable = GetDataTable("B3_Sql")

        If liItemLine <= 0 OrElse String.IsNullOrEmpty(lsDistNumber) Then
            Return
        End If

        Dim liNewBase As Integer
        Dim liNewBaseLine As Integer

        Dim liRow As Integer
        Dim lsSql As String
        Dim lsItemCode As String
        Dim lsItemVer As String
        Dim lsLocCode As String
        Dim lnQty As Decimal
        Dim lsBaseType As String

        'ItemLine&DistNumber
        If ioDt_BinResult.Rows.Count = 1 AndAlso String.IsNullOrEmpty(ioDt_BinResult.GetValueStr("BinCode", 0)) Then
            ' A single row with an empty bin code counts as a blank row and is cleared instead of
            ' filtered.
            ioDt_BinResult.Rows.Clear()
        Else
            lsSql = String.Format("[ItemLine]={0} and [DistNumber]=""{1}""", liItemLine.ToString, lsDistNumber)
            ioDt_BinResult.RemoveRecords(lsSql)
        End If

        lsSql = String.Format("[ItemLine]={0} and [DistNumber]=""{1}""", liItemLine.ToString, lsDistNumber)
        ' SelectRecord returns the BtchResult offset of the batch, or a negative value when it is
        ' missing.
        liRow = ioDt_BtchResult.SelectRecord(lsSql)

        If liRow >= 0 Then
            lsItemCode = ioDt_BtchResult.GetValueStr("ItemCode", liRow)
            lsItemVer = ioDt_BtchResult.GetValueStr("ItemVer", liRow)
            lsLocCode = ioDt_BtchResult.GetValueStr("LocCode", liRow)
            lsBaseType = ioDt_BtchResult.GetValueStr("BaseType", liRow)

            Decimal.TryParse(ioDt_BtchResult.GetValueStr("Quantity", liRow), lnQty)

            Integer.TryParse(ioDt_BtchResult.GetValueStr("BaseEntry", liRow), liNewBase)
            Integer.TryParse(ioDt_BtchResult.GetValueStr("BaseLine", liRow), liNewBaseLine)

            ' The batch's quantity and base document fields are passed so the procedure can split
            ' it across bins.
            lsSql = String.Format("exec B3_BtchBin_AllocBin '{0}', '{1}', '{2}' ,'{3}', {4}, '{5}', {6}, {7}", EscapeSql(lsItemCode), EscapeSql(lsItemVer), EscapeSql(lsLocCode), EscapeSql(lsDistNumber), lnQty.ToString, EscapeSql(lsBaseType), liNewBase, liNewBaseLine)

            loSqlDt.ExecuteQuery(lsSql)

            If Not loSqlDt.IsEmpty Then
                'Copy Result into DtBinResult with ItemLine set to liItemLine
                ioDt_BinResult.CopyFromEx(loSqlDt, 0, loSqlDt.Rows.Count, True)

                ' The procedure rows are appended at the end, so this range covers just the new
                ' ones.
                For liIndex As Integer = ioDt_BinResult.Rows.Count - loSqlDt.Rows.Count To ioDt_BinResult.Rows.Count - 1
                    ioDt_BinResult.SetValue("ItemLine", liIndex, liItemLine.ToString)
                    ioDt_BinResult.SetValue("ItemCode", liIndex, lsItemCode)
                    ioDt_BinResult.SetValue("ItemVer", liIndex, lsItemVer)
                    ioDt_BinResult.SetValue("LocCode", liIndex, lsLocCode)
                    ioDt_BinResult.SetValue("DistNumber", liIndex, lsDistNumber)
                    ioDt_BinResult.SetValue("BaseType", liIndex, lsBaseType)
                    ioDt_BinResult.SetValue("BaseEntry", liIndex, liNewBase.ToString)
                    ioDt_BinResult.SetValue("BaseLine", liIndex, liNewBaseLine.ToString)
                    ' Marks the rows as batch type so OK's bin write and later loads treat them as
                    ' batch bins.
                    ioDt_BinResult.SetValue("ObjType", liIndex, B3_SnBObjType.Batch)
                Next
            End If
        Else
            ' The message placeholders %0 and %1 receive the item line and batch number.
            Throw New UIException("B3", "B3032", "物料行：%0, 批次：%1 不存在，重新创建该批次！", liItemLine.ToString, lsDistNumber)
        End If
    End Sub

    ''' <summary>
    ''' Sets the form mode from the read-only flag and shows or hides columns according to the
    ''' active Mtx_10 row; it runs after each row change.
    ''' </summary>
    Private Sub SetItemEnabled()
        If ibFormReadOnly Then
            MyForm.Mode = BoFormMode.fm_VIEW_MODE
        Else
            MyForm.Mode = BoFormMode.fm_OK_MODE
        End If

        '不允许IC操作自动生成批次
        If ioItemLocation.FormOpType = B3_FormOpType.IC Then
            ' For IC operations Mtx_20 and the auto-create button are not editable in OK mode.
            ioMtx_20.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, boUIExt.BoModeVisualBehavior.mvb_False)
            ioBtn_AutoCreate.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, boUIExt.BoModeVisualBehavior.mvb_False)
        Else
            ioMtx_20.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, boUIExt.BoModeVisualBehavior.mvb_True)
            ioBtn_AutoCreate.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, boUIExt.BoModeVisualBehavior.mvb_True)
        End If

        '当行对应的物料管理仓位&物料启用BIN时，显示仓位分配字段
        If Not ioItemLocation.BinLocation Is Nothing AndAlso ioMtx_10.ActiveRow > 0 AndAlso
           ioMtx_10.GetValue("BinActivat", ioMtx_10.ActiveRow) = "Y" AndAlso Not ioItemLocation.FormOpType = B3_FormOpType.IR Then

            ' BinAlloc is shown only with a bin location, an active row whose BinActivat is "Y",
            ' and an operation type other than IR.
            ioMtx_20.Columns("BinAlloc").Visible = True
            ioMtx_20.Columns("BinAlloc").ColumnSetting.SumType = BoColumnSumType.st_Sum
        Else
            ioMtx_20.Columns("BinAlloc").Visible = False
        End If

        '当行对应的物料管理第二单位时, 显示第二单位
        If ioMtx_10.ActiveRow > 0 AndAlso ioMtx_10.GetValue("EnableUom2", ioMtx_10.ActiveRow) = "Y" Then
            ' Quantity2 is shown only when the active row's EnableUom2 is "Y".
            ioMtx_20.Columns("Quantity2").Visible = True
        Else
            ioMtx_20.Columns("Quantity2").Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Makes a value usable inside a single-quoted literal of the exec strings built above.
    ''' </summary>
    Private Function EscapeSql(ByVal lsValue As String) As String
        If lsValue Is Nothing Then
            Return lsValue
        End If
        ' Each single quote is doubled, e.g. a'b becomes a''b; Nothing is returned unchanged.
        Return lsValue.Replace("'", "''")
    End Function

End Class
