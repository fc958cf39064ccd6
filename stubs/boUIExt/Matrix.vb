' Stand-in for the host's UI API: the matrix. It keeps its own cells; LoadFromDataSource and
' FlushToDataSource copy them from and to the DataTable or DBDataSource its columns are bound to.
Imports System.Globalization

Public Class ColumnSetting
    Private ReadOnly ioColumn As Column
    Private idSum As Decimal?

    Friend Sub New(ByVal loColumn As Column)
        ioColumn = loColumn
    End Sub

    Public Property SumType As BoColumnSumType

    ''' <summary>The column total: the value set since the last load, else the sum of the cells.</summary>
    Public Property SumValue As Decimal
        Get
            If idSum.HasValue Then Return idSum.Value
            Dim ldSum As Decimal
            For liRow As Integer = 1 To ioColumn.Matrix.VisualRowCount
                Dim ldValue As Decimal
                Decimal.TryParse(ioColumn.Matrix.GetValue(ioColumn.UniqueID, liRow), NumberStyles.Float, CultureInfo.InvariantCulture, ldValue)
                ldSum += ldValue
            Next
            Return ldSum
        End Get
        Set(ByVal value As Decimal)
            idSum = value
        End Set
    End Property

    Friend Sub Reset()
        idSum = Nothing
    End Sub
End Class

Public Class Cell
    Private ReadOnly ioMatrix As Matrix
    Private ReadOnly iiRow As Integer

    Friend Sub New(ByVal loMatrix As Matrix, ByVal liRow As Integer)
        ioMatrix = loMatrix
        iiRow = liRow
    End Sub

    ''' <summary>Clicks the row: Ctrl adds it to the selection (or takes it out), Shift selects the range from the last click.</summary>
    Public Sub Click(ByVal liType As BoCellClickType, Optional ByVal liModifiers As BoModifiersEnum = BoModifiersEnum.mt_None)
        ' The click type is ignored here, so a double or linked click acts as a plain click and
        ' raises no double-click or link event, unlike the host's cell, which treats each type
        ' differently.
        ioMatrix.Pick(iiRow, liModifiers)
    End Sub
End Class

Public Class Column
    Friend Matrix As Matrix
    Public ReadOnly Property UniqueID As String
    Public Property Visible As Boolean
    Public Property Editable As Boolean
    Public ReadOnly Property DataBind As DataBind
    Public ReadOnly Property ColumnSetting As ColumnSetting
    Friend ReadOnly Property ChooseFromListUID As String
    Friend ReadOnly Property ChooseFromListAlias As String

    Friend Sub New(ByVal lsUid As String, ByVal lbVisible As Boolean, ByVal lbEditable As Boolean, ByVal loBind As DataBind,
                   ByVal lsCflUid As String, ByVal lsCflAlias As String)
        UniqueID = lsUid
        Visible = lbVisible
        Editable = lbEditable
        DataBind = loBind
        ChooseFromListUID = lsCflUid
        ChooseFromListAlias = lsCflAlias
        ColumnSetting = New ColumnSetting(Me)
    End Sub

    Public ReadOnly Property Index As Integer
        Get
            Return Matrix.Columns.IndexOf(Me)
        End Get
    End Property

    Public ReadOnly Property Cells(ByVal liRow As Integer) As Cell
        Get
            Return New Cell(Matrix, Matrix.CheckRow(liRow))
        End Get
    End Property
End Class

Public Class Columns
    Inherits HostList(Of Column)

    Friend Sub New(ByVal loList As IEnumerable(Of Column))
        List.AddRange(loList)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Object) As Column
        Get
            Dim loColumn As Column = If(TypeOf index Is String OrElse index Is Nothing, List.FirstOrDefault(Function(c) c.UniqueID = CStr(index)), List.ElementAtOrDefault(CInt(index)))
            If loColumn Is Nothing Then Throw New Exception("The matrix has no column " & CStr(index))
            Return loColumn
        End Get
    End Property

    Public Function Exists(ByVal lsUid As String) As Boolean
        Return List.Any(Function(c) c.UniqueID = lsUid)
    End Function

    Friend Function IndexOf(ByVal loColumn As Column) As Integer
        Return List.IndexOf(loColumn)
    End Function

    ''' <summary>
    ''' Bindings are kept by table and column name and looked up at every load and flush, so a query
    ''' that replaces a bound DataTable's columns leaves them intact: there is nothing to save or restore.
    ''' </summary>
    Public Sub SaveBound()
    End Sub

    Public Sub ReBind()
    End Sub
End Class

Public Class CommonSetting
    Friend ReadOnly Locked As New HashSet(Of Tuple(Of Integer, Integer))

    Public Sub SetCellEditable(ByVal liRow As Integer, ByVal liColumn As Integer, ByVal lbEditable As Boolean)
        If lbEditable Then Locked.Remove(Tuple.Create(liRow, liColumn)) Else Locked.Add(Tuple.Create(liRow, liColumn))
    End Sub
End Class

Public Class Matrix
    Private ReadOnly ioCells As New List(Of Dictionary(Of String, String))
    Private ReadOnly ioSelected As New List(Of Integer)
    Private iiAnchor As Integer
    Private iiActive As Integer
    Private iiSelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto

    Public Event On_RowChange(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_DoubleClick(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_KeyDown(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_Validate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_ChooseFromList(ByVal FormUID As String, ByVal pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean)
    Public Event On_RowAdd(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean)
    Public Event On_RowDelete(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean)

    Public ReadOnly Property Item As Item
    Public ReadOnly Property Columns As Columns
    Public ReadOnly Property CommonSetting As New CommonSetting
    Public Property AutoSelectRow As Boolean
    Public Property CanDeleteRow As Boolean

    Friend Sub New(ByVal loItem As Item, ByVal loColumns As IEnumerable(Of Column))
        Item = loItem
        Columns = New Columns(loColumns.ToList())
        For Each loColumn In Columns
            loColumn.Matrix = Me
        Next
    End Sub

    Private ReadOnly Property Form As Form
        Get
            Return Item.Form
        End Get
    End Property

    Public ReadOnly Property VisualRowCount As Integer
        Get
            Return ioCells.Count
        End Get
    End Property

    ''' <summary>The row last clicked or selected, 0 when none.</summary>
    Public ReadOnly Property ActiveRow As Integer
        Get
            Return If(iiActive <= ioCells.Count, iiActive, 0)
        End Get
    End Property

    Public ReadOnly Property DataSourceType As BoDataBindType
        Get
            Dim loBound As Column = Columns.FirstOrDefault(Function(c) c.DataBind.Kind = BoDataBindType.dbs_DataTable OrElse c.DataBind.Kind = BoDataBindType.dbs_DBDataSource)
            Return If(loBound Is Nothing, BoDataBindType.dbs_None, loBound.DataBind.Kind)
        End Get
    End Property

    ''' <summary>The DataTable or DBDataSource the matrix is bound to.</summary>
    Public ReadOnly Property DataSource As Object
        Get
            Dim loBind As DataBind = Columns.First(Function(c) c.DataBind.Kind = DataSourceType).DataBind
            If DataSourceType = BoDataBindType.dbs_DataTable Then Return Form.DataSources.DataTables.Item(loBind.TableName)
            Return Form.DataSources.DBDataSources.Item(loBind.TableName)
        End Get
    End Property

    ''' <summary>ms_Single keeps one row selected: Ctrl and Shift clicks select the clicked row alone.</summary>
    Public Sub SetSelectionModeEx(ByVal liMode As BoMatrixSelect, ByVal lbUnused As Boolean)
        iiSelectionMode = liMode
    End Sub

    ''' <summary>
    ''' Empty in this stub, so column widths never change, whereas the host's matrix resizes its
    ''' columns to fit their contents.
    ''' </summary>
    Public Sub AutoResizeColumns()
    End Sub

    Public Function GetValue(ByVal lsColUid As String, ByVal liRow As Integer) As String
        Dim lsValue As String = Nothing
        ioCells(CheckRow(liRow) - 1).TryGetValue(Columns.Item(lsColUid).UniqueID, lsValue)
        Return If(lsValue, "")
    End Function

    Public Sub SetValue(ByVal lsColUid As String, ByVal liRow As Integer, ByVal value As Object)
        ioCells(CheckRow(liRow) - 1)(Columns.Item(lsColUid).UniqueID) = DataTable.Str(value)
    End Sub

    Friend Function CheckRow(ByVal liRow As Integer) As Integer
        If liRow < 1 OrElse liRow > ioCells.Count Then Throw New Exception("Matrix " & Item.UniqueID & ": row " & liRow & " does not exist")
        Return liRow
    End Function

    ' ---- the bound source ----

    Private Function Bound() As List(Of Column)
        Dim liKind As BoDataBindType = DataSourceType
        Return Columns.Where(Function(c) c.DataBind.Kind = liKind AndAlso liKind <> BoDataBindType.dbs_None).ToList()
    End Function

    Private Function SourceCount() As Integer
        If DataSourceType = BoDataBindType.dbs_None Then Return ioCells.Count
        Return If(TypeOf DataSource Is DataTable, CType(DataSource, DataTable).Rows.Count, CType(DataSource, DBDataSource).Size)
    End Function

    Private Function SourceOffset() As Integer
        Return If(TypeOf DataSource Is DataTable, CType(DataSource, DataTable).Rows.Offset, CType(DataSource, DBDataSource).Offset)
    End Function

    Private Function SourceGet(ByVal liRow As Integer, ByVal loColumn As Column) As String
        If TypeOf DataSource Is DataTable Then Return CType(DataSource, DataTable).Str(loColumn.DataBind.Alias, liRow)
        Return CType(DataSource, DBDataSource).GetValue(loColumn.DataBind.Alias, liRow)
    End Function

    Private Sub SourceSet(ByVal liRow As Integer, ByVal loColumn As Column, ByVal lsValue As String)
        If TypeOf DataSource Is DataTable Then
            CType(DataSource, DataTable).SetValue(loColumn.DataBind.Alias, liRow, lsValue)
        Else
            CType(DataSource, DBDataSource).SetValue(loColumn.DataBind.Alias, liRow, lsValue)
        End If
    End Sub

    ''' <summary>Shows the bound source: one row per record; the selection is cleared.</summary>
    Public Sub LoadFromDataSource()
        Dim loBound As List(Of Column) = Bound()
        Dim liCount As Integer = SourceCount()
        ioCells.Clear()
        For liRow As Integer = 0 To liCount - 1
            ioCells.Add(New Dictionary(Of String, String))
            For Each loColumn In loBound
                ioCells(liRow)(loColumn.UniqueID) = SourceGet(liRow, loColumn)
            Next
        Next
        ioSelected.Clear()
        iiAnchor = 0
        For Each loColumn In Columns
            loColumn.ColumnSetting.Reset()
        Next
    End Sub

    ''' <summary>Writes every row back: the bound source gets as many records as the matrix has rows.</summary>
    Public Sub FlushToDataSource()
        Dim loBound As List(Of Column) = Bound()
        If loBound.Count = 0 Then Return
        If TypeOf DataSource Is DataTable Then
            Dim loDt As DataTable = CType(DataSource, DataTable)
            While loDt.Rows.Count > ioCells.Count
                loDt.Rows.Remove(loDt.Rows.Count - 1)
            End While
            loDt.Rows.Add(ioCells.Count - loDt.Rows.Count)
        Else
            Dim loDbds As DBDataSource = CType(DataSource, DBDataSource)
            While loDbds.Size > ioCells.Count
                loDbds.RemoveRecord(loDbds.Size - 1)
            End While
            While loDbds.Size < ioCells.Count
                loDbds.InsertRecord(loDbds.Size)
            End While
        End If
        For liRow As Integer = 0 To ioCells.Count - 1
            For Each loColumn In loBound
                SourceSet(liRow, loColumn, GetValue(loColumn.UniqueID, liRow + 1))
            Next
        Next
    End Sub

    ''' <summary>Writes a row into the source's current record.</summary>
    Public Sub GetLineData(ByVal liRow As Integer)
        For Each loColumn In Bound()
            SourceSet(SourceOffset(), loColumn, GetValue(loColumn.UniqueID, liRow))
        Next
    End Sub

    ''' <summary>Shows the source's current record in a row.</summary>
    Public Sub SetLineData(ByVal liRow As Integer)
        CheckRow(liRow)
        For Each loColumn In Bound()
            ioCells(liRow - 1)(loColumn.UniqueID) = SourceGet(SourceOffset(), loColumn)
        Next
    End Sub

    ''' <summary>Adds empty rows after row liPosition (-1: at the end), raising On_RowAdd.</summary>
    Public Sub AddRow(Optional ByVal liCount As Integer = 1, Optional ByVal liPosition As Integer = -1)
        If liPosition < 0 OrElse liPosition > ioCells.Count Then liPosition = ioCells.Count
        If Not Form.Pass(True, {RowAdd(True, liPosition + 1, liCount)}) Then Return
        For i As Integer = 1 To liCount
            ioCells.Insert(liPosition, New Dictionary(Of String, String))
        Next
        For i As Integer = 0 To ioSelected.Count - 1
            If ioSelected(i) > liPosition Then ioSelected(i) += liCount
        Next
        Form.Pass(False, {RowAdd(False, liPosition + 1, liCount)})
    End Sub

    Private Function RowAdd(ByVal lbBefore As Boolean, ByVal liStart As Integer, ByVal liCount As Integer) As Form.Handler
        Return Sub(ByRef b As Boolean) RaiseEvent On_RowAdd(lbBefore, Form.UniqueID, Item.UniqueID, liStart, liCount, b)
    End Function

    ' ---- selection ----

    Public Function IsRowSelected(ByVal liRow As Integer) As Boolean
        Return ioSelected.Contains(liRow)
    End Function

    Public Sub SelectRow(ByVal liRow As Integer, ByVal lbSelect As Boolean, ByVal lbMulti As Boolean)
        CheckRow(liRow)
        If Not lbSelect Then
            ioSelected.Remove(liRow)
            Return
        End If
        If Not lbMulti OrElse iiSelectionMode = BoMatrixSelect.ms_Single Then ioSelected.Clear()
        If Not ioSelected.Contains(liRow) Then ioSelected.Add(liRow)
        iiAnchor = liRow
        Activate(liRow)
    End Sub

    ''' <summary>The next selected row after liRow, in row order or in the order of selection; -1 when none.</summary>
    Public Function GetNextSelectedRow(ByVal liRow As Integer, ByVal liOrder As BoOrderType) As Integer
        If liOrder = BoOrderType.ot_RowOrder Then Return ioSelected.Where(Function(r) r > liRow).DefaultIfEmpty(-1).Min()
        Dim liIndex As Integer = If(liRow <= 0, 0, ioSelected.IndexOf(liRow) + 1)
        If liRow > 0 AndAlso liIndex = 0 Then Return -1
        Return If(liIndex < ioSelected.Count, ioSelected(liIndex), -1)
    End Function

    Friend Sub Pick(ByVal liRow As Integer, ByVal liModifiers As BoModifiersEnum)
        Select Case If(iiSelectionMode = BoMatrixSelect.ms_Single, BoModifiersEnum.mt_None, liModifiers)
            Case BoModifiersEnum.mt_CTRL
                If Not ioSelected.Remove(liRow) Then ioSelected.Add(liRow)
                iiAnchor = liRow
            Case BoModifiersEnum.mt_SHIFT
                If iiAnchor = 0 Then iiAnchor = liRow
                For liOther As Integer = Math.Min(iiAnchor, liRow) To Math.Max(iiAnchor, liRow)
                    If Not ioSelected.Contains(liOther) Then ioSelected.Add(liOther)
                Next
            Case Else
                ioSelected.Clear()
                ioSelected.Add(liRow)
                iiAnchor = liRow
        End Select
        Activate(liRow)
    End Sub

    ''' <summary>Makes liRow the active row, raising On_RowChange before (row left) and after (new row).</summary>
    Private Function Activate(ByVal liRow As Integer) As Boolean
        If liRow = ActiveRow Then Return True
        If Not Form.Pass(True, {RowChange(ActiveRow, True)}) Then Return False
        iiActive = liRow
        Form.Pass(False, {RowChange(liRow, False)})
        Return True
    End Function

    Private Function RowChange(ByVal liRow As Integer, ByVal lbBefore As Boolean) As Form.Handler
        Dim pVal As New ItemEvent(Form.UniqueID, BoEventTypes.et_CLICK, Item.UniqueID, "", liRow)
        If Not lbBefore Then pVal = pVal.After()
        Return Sub(ByRef b As Boolean) RaiseEvent On_RowChange(Form.UniqueID, pVal, b)
    End Function

    ' ---- what the user does ----

    Private Function Handle(ByVal liType As BoEventTypes) As Func(Of ItemEvent, Form.Handler)
        Return Function(e) Sub(ByRef b As Boolean)
                               Select Case liType
                                   Case BoEventTypes.et_ITEM_PRESSED : RaiseEvent On_Pressed(Form.UniqueID, e, b)
                                   Case BoEventTypes.et_DOUBLE_CLICK : RaiseEvent On_DoubleClick(Form.UniqueID, e, b)
                                   Case BoEventTypes.et_KEY_DOWN : RaiseEvent On_KeyDown(Form.UniqueID, e, b)
                                   Case BoEventTypes.et_VALIDATE : RaiseEvent On_Validate(Form.UniqueID, e, b)
                                   Case BoEventTypes.et_CHOOSE_FROM_LIST : RaiseEvent On_ChooseFromList(Form.UniqueID, CType(e, ChooseFromListEvent), b)
                               End Select
                           End Sub
    End Function

    ''' <summary>A click on a cell (lsColUid "#": on the row header). Returns False when a handler cancelled it.</summary>
    Public Function ClickCell(ByVal lsColUid As String, ByVal liRow As Integer, Optional ByVal liModifiers As BoModifiersEnum = BoModifiersEnum.mt_None) As Boolean
        If liRow > 0 Then CheckRow(liRow)
        Dim pVal As New ItemEvent(Form.UniqueID, BoEventTypes.et_CLICK, Item.UniqueID, lsColUid, liRow, 0, CType(liModifiers, BoModifiersType))
        If Not Form.Fire(pVal, Nothing) Then Return False
        If liRow > 0 Then
            If AutoSelectRow OrElse liModifiers <> BoModifiersEnum.mt_None OrElse lsColUid = "#" Then
                Pick(liRow, liModifiers)
            ElseIf Not Activate(liRow) Then
                Return False
            End If
        End If
        Form.Fire(pVal.After(), Nothing)
        Return Form.Run(New ItemEvent(Form.UniqueID, BoEventTypes.et_ITEM_PRESSED, Item.UniqueID, lsColUid, liRow), Handle(BoEventTypes.et_ITEM_PRESSED))
    End Function

    Public Sub DoubleClick(ByVal lsColUid As String, ByVal liRow As Integer)
        If liRow > 0 AndAlso Not ClickCell(lsColUid, liRow) Then Return
        Form.Run(New ItemEvent(Form.UniqueID, BoEventTypes.et_DOUBLE_CLICK, Item.UniqueID, lsColUid, liRow), Handle(BoEventTypes.et_DOUBLE_CLICK))
    End Sub

    ''' <summary>Ctrl+Tab in a cell.</summary>
    Public Sub CtrlTab(ByVal lsColUid As String, ByVal liRow As Integer)
        If Not Activate(CheckRow(liRow)) Then Return
        Form.Run(New ItemEvent(Form.UniqueID, BoEventTypes.et_KEY_DOWN, Item.UniqueID, lsColUid, liRow, 9, BoModifiersType.mt_CTRL), Handle(BoEventTypes.et_KEY_DOWN))
    End Sub

    Private Function CanEdit(ByVal lsColUid As String, ByVal liRow As Integer) As Boolean
        Dim loColumn As Column = Columns.Item(lsColUid)
        If Not Form.Editable(Item) Then Return False
        If loColumn.Editable AndAlso Not CommonSetting.Locked.Contains(Tuple.Create(CheckRow(liRow), loColumn.Index)) Then Return True
        Form.App.Note(Item.UniqueID & "." & lsColUid & " row " & liRow & " is not editable")
        Return False
    End Function

    ''' <summary>Types a value into a cell: click, key, then validate (a cancelled validate restores the old value).</summary>
    Public Sub EnterCell(ByVal lsColUid As String, ByVal liRow As Integer, ByVal lsValue As String)
        If Not CanEdit(lsColUid, liRow) OrElse Not ClickCell(lsColUid, liRow) Then Return
        Dim lsOld As String = GetValue(lsColUid, liRow)
        SetValue(lsColUid, liRow, lsValue)
        Dim liChar As Integer = If(lsValue = "", 0, AscW(lsValue.Last()))
        Dim loValidate As New ItemEvent(Form.UniqueID, BoEventTypes.et_VALIDATE, Item.UniqueID, lsColUid, liRow, 0, BoModifiersType.mt_None, lsOld <> lsValue)
        If Form.Run(New ItemEvent(Form.UniqueID, BoEventTypes.et_KEY_DOWN, Item.UniqueID, lsColUid, liRow, liChar), Handle(BoEventTypes.et_KEY_DOWN)) AndAlso
           Form.Run(loValidate, Handle(BoEventTypes.et_VALIDATE)) Then
            If lsOld <> lsValue Then Form.Edited()
        ElseIf liRow <= VisualRowCount Then
            SetValue(lsColUid, liRow, lsOld)
        End If
    End Sub

    ''' <summary>Chooses an object in the column's choose-from-list by the value of its alias field.</summary>
    Public Sub ChooseFromList(ByVal lsColUid As String, ByVal liRow As Integer, ByVal lsValue As String)
        Dim loColumn As Column = Columns.Item(lsColUid)
        If String.IsNullOrEmpty(loColumn.ChooseFromListUID) Then
            Form.App.Note(Item.UniqueID & "." & lsColUid & " has no choose-from-list")
            Return
        End If
        If Not CanEdit(lsColUid, liRow) OrElse Not ClickCell(lsColUid, liRow) Then Return
        Dim loFound As New DataTable("CFL")
        Database.Fill(loFound, "select * from " & Form.ChooseFromLists(loColumn.ChooseFromListUID) & " where " & loColumn.ChooseFromListAlias & " = @p0", lsValue)
        Dim pVal As New ChooseFromListEvent(Form.UniqueID, Item.UniqueID, lsColUid, liRow) With {.AffectsRowCount = loFound.Rows.Count}
        If Not Form.Fire(pVal, Handle(BoEventTypes.et_CHOOSE_FROM_LIST)) Then Return
        If loFound.Rows.Count = 0 Then Form.App.Note("nothing to choose with " & loColumn.ChooseFromListAlias & " = " & lsValue)
        If loFound.Rows.Count > 0 Then
            SetValue(lsColUid, liRow, loFound.Str(loColumn.ChooseFromListAlias, 0))
            Form.Edited()
        End If
        Dim loAfter As ChooseFromListEvent = CType(pVal.After(), ChooseFromListEvent)
        loAfter.SelectedObjects = If(loFound.Rows.Count > 0, loFound, Nothing)
        Form.Fire(loAfter, Handle(BoEventTypes.et_CHOOSE_FROM_LIST))
    End Sub

    ''' <summary>The user adds a row at the end.</summary>
    Public Sub AddRowByUser()
        If Not Form.Editable(Item) Then Return
        AddRow(1, VisualRowCount)
        Form.Edited()
    End Sub

    ''' <summary>The user deletes a row, where the matrix allows it, raising On_RowDelete.</summary>
    Public Sub DeleteRow(ByVal liRow As Integer)
        CheckRow(liRow)
        If Not CanDeleteRow OrElse Not Form.Editable(Item) Then
            Form.App.Note(Item.UniqueID & ": rows cannot be deleted")
            Return
        End If
        If Not Form.Pass(True, {RowDelete(True, liRow)}) Then Return
        ioCells.RemoveAt(liRow - 1)
        ioSelected.Remove(liRow)
        For i As Integer = 0 To ioSelected.Count - 1
            If ioSelected(i) > liRow Then ioSelected(i) -= 1
        Next
        Form.Pass(False, {RowDelete(False, liRow)})
    End Sub

    Private Function RowDelete(ByVal lbBefore As Boolean, ByVal liRow As Integer) As Form.Handler
        Return Sub(ByRef b As Boolean) RaiseEvent On_RowDelete(lbBefore, Form.UniqueID, Item.UniqueID, liRow, 1, b)
    End Function
End Class
