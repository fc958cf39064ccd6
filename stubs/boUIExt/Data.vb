' Stand-in for the host's UI API, data side: DataTable (typed columns in memory, filled by
' ExecuteQuery from the company database), DBDataSource (the records of one table in memory, its
' fields read from the database), the host's filter dialect, and the database connection
' (PostgreSQL here, with the few T-SQL bits the add-on's SQL uses bridged).
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>The company database: one connection setting, loopback by default.</summary>
Public Module Database
    Public ReadOnly Property ConnectionString As String =
        If(Environment.GetEnvironmentVariable("B3060_DB"), "Host=127.0.0.1;Port=5433;Username=postgres;Database=b3060")

    ''' <summary>Runs a script of statements (data loading).</summary>
    Public Sub Execute(ByVal lsSql As String)
        Using loCn As New NpgsqlConnection(ConnectionString)
            loCn.Open()
            Using loCmd As New NpgsqlCommand(lsSql, loCn)
                loCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>T-SQL as the add-on writes it: [name] is "name" and exec NAME args calls a function.</summary>
    Friend Function Bridge(ByVal lsSql As String) As String
        Dim loSb As New Text.StringBuilder()
        Dim lbQuoted As Boolean = False
        For Each lc As Char In lsSql
            If lc = "'"c Then lbQuoted = Not lbQuoted
            loSb.Append(If(Not lbQuoted AndAlso (lc = "["c OrElse lc = "]"c), """"c, lc))
        Next
        Dim loMatch As Match = Regex.Match(loSb.ToString(), "^\s*exec\s+([\w""@#$.]+)\s*(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If loMatch.Success Then Return "select * from " & loMatch.Groups(1).Value & "(" & loMatch.Groups(2).Value & ")"
        Return loSb.ToString()
    End Function

    Friend Sub Fill(ByVal loDt As DataTable, ByVal lsSql As String, ParamArray laParams() As Object)
        Using loCn As New NpgsqlConnection(ConnectionString)
            loCn.Open()
            Using loCmd As New NpgsqlCommand(lsSql, loCn)
                For i As Integer = 0 To laParams.Length - 1
                    loCmd.Parameters.AddWithValue("p" & i, laParams(i))
                Next
                Using loReader As NpgsqlDataReader = loCmd.ExecuteReader()
                    loDt.Clear()
                    For i As Integer = 0 To loReader.FieldCount - 1
                        loDt.Columns.Add(loReader.GetName(i), DataTable.TypeOf(loReader.GetFieldType(i)))
                    Next
                    While loReader.Read()
                        Dim laRow(loReader.FieldCount - 1) As Object
                        For i As Integer = 0 To laRow.Length - 1
                            laRow(i) = DataTable.ToType(If(loReader.IsDBNull(i), Nothing, loReader.GetValue(i)), loDt.Columns.Item(i).Type)
                        Next
                        loDt.Data.Add(laRow)
                    End While
                End Using
            End Using
        End Using
    End Sub

    Friend Function TableColumns(ByVal lsTable As String) As List(Of String)
        Dim loDt As New DataTable("")
        Fill(loDt, "select column_name::text from information_schema.columns where table_schema = 'public' and lower(table_name) = lower(@p0) order by ordinal_position", lsTable)
        If loDt.Rows.Count = 0 Then Throw New Exception("Table " & lsTable & " does not exist")
        Return Enumerable.Range(0, loDt.Rows.Count).Select(Function(i) CStr(loDt.GetValue(0, i))).ToList()
    End Function
End Module

''' <summary>The host's record filter: [Col]="text", [Col]=number, [Col] > 0 ..., joined with and.</summary>
Friend Class RecordFilter
    Private Shared ReadOnly ioPart As New Regex("\G\s*\[([^\]]+)\]\s*(<>|>=|<=|=|>|<)\s*(?:""([^""]*)""|([^\s""]+))\s*(?:and\s+|$)", RegexOptions.IgnoreCase)
    Private ReadOnly ioConds As New List(Of Tuple(Of String, String, String, Boolean))

    Public Sub New(ByVal lsFilter As String)
        Dim liPos As Integer = 0
        While liPos < lsFilter.Length
            Dim loMatch As Match = ioPart.Match(lsFilter, liPos)
            If Not loMatch.Success OrElse loMatch.Length = 0 Then Throw New ArgumentException("Invalid filter: " & lsFilter)
            Dim lbQuoted As Boolean = loMatch.Groups(3).Success
            ioConds.Add(Tuple.Create(loMatch.Groups(1).Value, loMatch.Groups(2).Value, If(lbQuoted, loMatch.Groups(3).Value, loMatch.Groups(4).Value), lbQuoted))
            liPos += loMatch.Length
        End While
    End Sub

    Public Function Match(ByVal loCell As Func(Of String, String)) As Boolean
        For Each loCond In ioConds
            Dim liCmp As Integer
            If loCond.Item4 Then
                liCmp = String.CompareOrdinal(loCell(loCond.Item1), loCond.Item3)
            Else
                Dim ldCell As Decimal
                Decimal.TryParse(loCell(loCond.Item1), NumberStyles.Float, CultureInfo.InvariantCulture, ldCell)
                liCmp = ldCell.CompareTo(Decimal.Parse(loCond.Item3, NumberStyles.Float, CultureInfo.InvariantCulture))
            End If
            Dim lbOk As Boolean
            Select Case loCond.Item2
                Case "=" : lbOk = liCmp = 0
                Case "<>" : lbOk = liCmp <> 0
                Case ">" : lbOk = liCmp > 0
                Case "<" : lbOk = liCmp < 0
                Case ">=" : lbOk = liCmp >= 0
                Case Else : lbOk = liCmp <= 0
            End Select
            If Not lbOk Then Return False
        Next
        Return True
    End Function

    Public Function [Select](ByVal liCount As Integer, ByVal loCell As Func(Of String, Integer, String)) As Integer()
        Return Enumerable.Range(0, liCount).Where(Function(r) Match(Function(c) loCell(c, r))).ToArray()
    End Function
End Class

Public Class DataColumn
    Public ReadOnly Property Name As String
    Friend ReadOnly Property Type As DataTable.ColType

    Friend Sub New(ByVal lsName As String, ByVal liType As DataTable.ColType)
        Name = lsName
        Type = liType
    End Sub
End Class

Public Class DataColumns
    Inherits HostList(Of DataColumn)
    Private ReadOnly ioTable As DataTable

    Friend Sub New(ByVal loTable As DataTable)
        ioTable = loTable
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As DataColumn
        Get
            Return List(ioTable.ColIndex(index))
        End Get
    End Property

    Public Function Exists(ByVal lsName As String) As Boolean
        Return Find(lsName) >= 0
    End Function

    Friend Function Find(ByVal lsName As String) As Integer
        Return List.FindIndex(Function(c) String.Equals(c.Name, lsName, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Sub Add(ByVal lsName As String, ByVal liType As DataTable.ColType)
        List.Add(New DataColumn(lsName, liType))
        For i As Integer = 0 To ioTable.Data.Count - 1
            Dim laRow As Object() = ioTable.Data(i)
            ReDim Preserve laRow(List.Count - 1)
            laRow(List.Count - 1) = DataTable.ToType(Nothing, liType)
            ioTable.Data(i) = laRow
        Next
    End Sub

    Friend Sub Clear()
        List.Clear()
    End Sub
End Class

Public Class DataRows
    Private ReadOnly ioTable As DataTable

    Friend Sub New(ByVal loTable As DataTable)
        ioTable = loTable
    End Sub

    Public Property Offset As Integer

    Public ReadOnly Property Count As Integer
        Get
            Return ioTable.Data.Count
        End Get
    End Property

    Public Sub Add(ByVal liCount As Integer, Optional ByVal lbOffsetToNewRow As Boolean = False)
        For i As Integer = 1 To liCount
            ioTable.Data.Add(ioTable.Columns.Select(Function(c) DataTable.ToType(Nothing, c.Type)).ToArray())
        Next
        If lbOffsetToNewRow AndAlso liCount > 0 Then Offset = Count - liCount
    End Sub

    Public Sub Remove(ByVal liRow As Integer)
        ioTable.Data.RemoveAt(ioTable.CheckRow(liRow))
        If Offset >= Count Then Offset = Math.Max(Count - 1, 0)
    End Sub

    Public Sub Clear()
        ioTable.Data.Clear()
        Offset = 0
    End Sub
End Class

Public Class DataTable
    Friend Enum ColType
        Text
        Int
        Dec
        [Date]
    End Enum

    Friend ReadOnly Data As New List(Of Object())
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Rows As DataRows
    Public ReadOnly Property Columns As DataColumns

    Friend Sub New(ByVal lsUid As String)
        UniqueID = lsUid
        Rows = New DataRows(Me)
        Columns = New DataColumns(Me)
    End Sub

    ''' <summary>A free-standing table, for one query.</summary>
    Public Shared Function GetDataTable(ByVal lbUnused As Boolean) As DataTable
        Return New DataTable("")
    End Function

    Public Sub ExecuteQuery(ByVal lsSql As String)
        ' This runs on PostgreSQL after Bridge, not on the company's SQL Server or HANA database
        ' as in the UI API. For example, exec B3_X 'a', 1 is run as select * from B3_X('a', 1),
        ' and [Qty] becomes "Qty" except inside single quotes.
        Database.Fill(Me, Database.Bridge(lsSql))
    End Sub

    ''' <summary>Drops the rows and the columns.</summary>
    Public Sub Clear()
        Rows.Clear()
        Columns.Clear()
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Data.Count = 0
        End Get
    End Property

    Public Function IsRowEmpty(ByVal liRow As Integer) As Boolean
        Return liRow < 0 OrElse liRow >= Data.Count OrElse Data(liRow).All(Function(v) Str(v) = "")
    End Function

    ''' <summary>A null date reads as ""; nothing reads as Nothing.</summary>
    Public Function GetValue(ByVal col As Object, ByVal liRow As Integer) As Object
        Return If(Data(CheckRow(liRow))(ColIndex(col)), CObj(""))
    End Function

    Public Function GetValue(ByVal col As Object) As Object
        Return GetValue(col, Rows.Offset)
    End Function

    Public Sub SetValue(ByVal col As Object, ByVal liRow As Integer, ByVal value As Object)
        Dim liCol As Integer = ColIndex(col)
        Data(CheckRow(liRow))(liCol) = ToType(value, Columns.Item(liCol).Type)
    End Sub

    Public Sub SetValue(ByVal col As Object, ByVal value As Object)
        SetValue(col, Rows.Offset, value)
    End Sub

    Public Function SelectRecords(ByVal lsFilter As String) As Integer()
        Return New RecordFilter(lsFilter).[Select](Data.Count, Function(c, r) Str(Data(r)(ColIndex(c))))
    End Function

    Public Function SelectRecord(ByVal lsFilter As String) As Integer
        Return SelectRecords(lsFilter).DefaultIfEmpty(-1).First()
    End Function

    Public Sub RemoveRecords(ByVal lsFilter As String)
        For Each liRow As Integer In SelectRecords(lsFilter).Reverse()
            Rows.Remove(liRow)
        Next
    End Sub

    Public Function SerializeAsXML(ByVal liSelect As BoDataTableXmlSelect) As String
        ' liSelect is ignored, so columns and rows are always written, whereas the UI API's
        ' dxs_DataOnly leaves the columns out. Type holds this stub's own column kind (0 to 3),
        ' not the host's field-type code that TypeOfCode reads.
        Return New XElement("DataTable", New XAttribute("Uid", UniqueID),
            New XElement("Columns", Columns.Select(Function(c) <Column Uid=<%= c.Name %> Type=<%= CInt(c.Type) %>/>)),
            New XElement("Rows", Data.Select(Function(r) <Row><Cells><%= Columns.Select(Function(c, i) <Cell><ColumnUid><%= c.Name %></ColumnUid><Value><%= Str(r(i)) %></Value></Cell>) %></Cells></Row>))).ToString()
    End Function

    Public Sub LoadSerializedXML(ByVal liSelect As BoDataTableXmlSelect, ByVal lsXml As String)
        ' liSelect is ignored. The table is always cleared and rebuilt from the Columns element,
        ' using this stub's own Type numbers, so data-only XML, which the UI API loads into the
        ' existing columns, does not load here.
        Dim loXml As XElement = XElement.Parse(lsXml)
        Clear()
        For Each loCol In loXml.Element("Columns").Elements("Column")
            Columns.Add(loCol.@Uid, CType(CInt(loCol.@Type), ColType))
        Next
        For Each loRow In loXml.Element("Rows").Elements("Row")
            Rows.Add(1)
            For Each loCell In loRow.Descendants("Cell")
                SetValue(loCell.Element("ColumnUid").Value, Data.Count - 1, loCell.Element("Value").Value)
            Next
        Next
    End Sub

    Friend Function CheckRow(ByVal liRow As Integer) As Integer
        If liRow < 0 OrElse liRow >= Data.Count Then Throw New Exception("DataTable " & UniqueID & ": row " & liRow & " does not exist")
        Return liRow
    End Function

    Friend Function ColIndex(ByVal col As Object) As Integer
        Dim liCol As Integer = If(TypeOf col Is String, Columns.Find(CStr(col)), CInt(col))
        If liCol < 0 OrElse liCol >= Columns.Count Then Throw New Exception("DataTable " & UniqueID & ": column " & CStr(col) & " does not exist")
        Return liCol
    End Function

    ''' <summary>The text of a cell: dates as yyyyMMdd, numbers in invariant form.</summary>
    Friend Function Str(ByVal col As Object, ByVal liRow As Integer) As String
        Return Str(Data(CheckRow(liRow))(ColIndex(col)))
    End Function

    Friend Shared Function Str(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyyMMdd")
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function [TypeOf](ByVal loType As Type) As ColType
        If loType Is GetType(Short) OrElse loType Is GetType(Integer) OrElse loType Is GetType(Long) Then Return ColType.Int
        If loType Is GetType(Decimal) OrElse loType Is GetType(Double) OrElse loType Is GetType(Single) Then Return ColType.Dec
        If loType Is GetType(Date) OrElse loType Is GetType(DateOnly) Then Return ColType.Date
        Return ColType.Text
    End Function

    ''' <summary>The column type of a layout's Type code (the host's field types).</summary>
    Friend Shared Function TypeOfCode(ByVal liCode As Integer) As ColType
        Select Case liCode
            Case 2, 6 : Return ColType.Int
            Case 4 : Return ColType.Date
            Case 5, 7, 8, 9, 10, 11, 12 : Return ColType.Dec
            Case Else : Return ColType.Text
        End Select
    End Function

    Friend Shared Function ToType(ByVal value As Object, ByVal liType As ColType) As Object
        If TypeOf value Is DateOnly Then value = CType(value, DateOnly).ToDateTime(TimeOnly.MinValue)
        Dim lsValue As String = Str(value)
        Select Case liType
            Case ColType.Int
                Return If(lsValue = "", 0, CInt(Decimal.Parse(lsValue, NumberStyles.Float, CultureInfo.InvariantCulture)))
            Case ColType.Dec
                Return If(lsValue = "", 0D, Decimal.Parse(lsValue, NumberStyles.Float, CultureInfo.InvariantCulture))
            Case ColType.Date
                If lsValue = "" Then Return Nothing
                If TypeOf value Is Date Then Return value
                Dim ldDate As Date
                If Date.TryParseExact(lsValue, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, ldDate) Then Return ldDate
                Return Date.Parse(lsValue, CultureInfo.InvariantCulture)
            Case Else
                Return lsValue
        End Select
    End Function
End Class

Public Class DBFields
    Inherits HostList(Of String)

    Friend Sub New(ByVal loNames As List(Of String))
        List.AddRange(loNames)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Exists(ByVal lsName As String) As Boolean
        Return Find(lsName) >= 0
    End Function

    Friend Function Find(ByVal lsName As String) As Integer
        Return List.FindIndex(Function(n) String.Equals(n, lsName, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

''' <summary>The records of one database table, held in memory; values are text.</summary>
Public Class DBDataSource
    Private ReadOnly ioRecords As New List(Of String())
    Public ReadOnly Property TableName As String
    Public ReadOnly Property Fields As DBFields
    Public Property Offset As Integer

    Public Sub New(ByVal lsTableName As String)
        TableName = lsTableName
        Fields = New DBFields(Database.TableColumns(lsTableName))
    End Sub

    Public ReadOnly Property Size As Integer
        Get
            Return ioRecords.Count
        End Get
    End Property

    Public Function GetValue(ByVal lsField As String, ByVal liRow As Integer) As String
        Return ioRecords(CheckRow(liRow))(Field(lsField))
    End Function

    Public Sub SetValue(ByVal lsField As String, ByVal liRow As Integer, ByVal lsValue As String)
        ioRecords(CheckRow(liRow))(Field(lsField)) = If(lsValue, "")
    End Sub

    Public Sub SetValue(ByVal lsField As String, ByVal lsValue As String)
        SetValue(lsField, Offset, lsValue)
    End Sub

    Public Sub Clear()
        ioRecords.Clear()
        Offset = 0
    End Sub

    Public Sub InsertRecord(ByVal liPosition As Integer, Optional ByVal lbOffsetToNewRow As Boolean = False)
        liPosition = Math.Min(Math.Max(liPosition, 0), Size)
        ioRecords.Insert(liPosition, Enumerable.Repeat("", Fields.Count).ToArray())
        If lbOffsetToNewRow Then Offset = liPosition
    End Sub

    Public Sub RemoveRecord(ByVal liRow As Integer)
        ioRecords.RemoveAt(CheckRow(liRow))
        If Offset >= Size Then Offset = Math.Max(Size - 1, 0)
    End Sub

    Public Sub RemoveRecords(ByVal lsFilter As String)
        For Each liRow As Integer In SelectRecords(lsFilter).Reverse()
            RemoveRecord(liRow)
        Next
    End Sub

    ''' <summary>Moves to record liRow and gives it back, or -1 when there is no such record.</summary>
    Public Function SelectRecord(ByVal liRow As Integer) As Integer
        If liRow < 0 OrElse liRow >= Size Then Return -1
        Offset = liRow
        Return liRow
    End Function

    Public Function SelectRecords(ByVal lsFilter As String) As Integer()
        Return New RecordFilter(lsFilter).[Select](Size, Function(c, r) GetValue(c, r))
    End Function

    Private Function CheckRow(ByVal liRow As Integer) As Integer
        If liRow < 0 OrElse liRow >= Size Then Throw New Exception("DBDataSource " & TableName & ": record " & liRow & " does not exist")
        Return liRow
    End Function

    Private Function Field(ByVal lsField As String) As Integer
        Dim liField As Integer = Fields.Find(lsField)
        If liField < 0 Then Throw New Exception("DBDataSource " & TableName & ": field " & lsField & " does not exist")
        Return liField
    End Function
End Class
