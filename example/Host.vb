' The host's part for trying the add-on: starts the stand-in application with the add-on and this
' example's document form, and carries out the user's actions, printing what the screen shows.
Imports System.Globalization
Imports boUIExt

Public Class Host
    Private ReadOnly ioOut As IO.TextWriter
    Private ReadOnly isDir As String
    Public ReadOnly Property App As Application

    ''' <summary>lsDir: where the files a script names (sql, invoke @FILE) are looked up.</summary>
    Public Sub New(ByVal loOut As IO.TextWriter, ByVal lsDir As String)
        ioOut = loOut
        isDir = lsDir
        ' Both assemblies are handed over: the one holding B3060.B3S030 and the one holding this
        ' example's forms. The application's own output goes to the same writer, so its messages
        ' interleave with the echoed actions.
        App = New Application(GetType(B3060.B3S030).Assembly, GetType(Host).Assembly) With {.Out = loOut}
    End Sub

    ''' <summary>
    ''' This is read again on every use, so each action applies to whichever form App.ActiveForm
    ''' names at that moment.
    ''' </summary>
    Private ReadOnly Property Form As Form
        Get
            Return App.ActiveForm
        End Get
    End Property

    ''' <summary>
    ''' If the item is not a matrix, the cast throws; Run catches this and prints it as an error
    ''' line.
    ''' </summary>
    Private Function Matrix(ByVal lsUid As String) As Matrix
        Return CType(Form.Items.Item(lsUid).Specific, Matrix)
    End Function

    ''' <summary>
    ''' One action: title TEXT, open FORMTYPE, form UID, mode add|ok|update|find|view,
    ''' invoke METHOD [TEXT|@FILE], set ITEM VALUE, cell MATRIX COL ROW VALUE, addrow MATRIX,
    ''' click ITEM, dblclick MATRIX COL ROW, ctrltab MATRIX COL ROW, row MATRIX ROW [ctrl|shift],
    ''' combo ITEM VALUE, cfl MATRIX COL ROW VALUE, enter ITEM, answer N,
    ''' show MATRIX|DATATABLE|DBTABLE|ITEM, sql FILE, # comment.
    ''' </summary>
    Public Sub Run(ByVal lsLine As String)
        ' Blank lines are skipped without output. Comment lines are echoed unchanged, and actions
        ' are echoed with "> " before them.
        lsLine = lsLine.Trim()
        If lsLine = "" Then Return
        ioOut.WriteLine(If(lsLine.StartsWith("#"), lsLine, "> " & lsLine))
        If lsLine.StartsWith("#") Then Return
        ' The line splits at the first space into the verb and the rest. For example, "cell 38
        ' Quantity 2 5" gives "cell" and "38 Quantity 2 5".
        Dim laArgs As String() = lsLine.Split(" "c, 2)
        Dim lsRest As String = If(laArgs.Length > 1, laArgs(1), "")
        ' w(n) splits the rest into at most n parts, so the last part keeps its spaces. For
        ' example, w(4) of "38 Quantity 2 a b" gives 38, Quantity, 2 and "a b".
        Dim w As Func(Of Integer, String()) = Function(n) lsRest.Split(" "c, n)
        Try
            Select Case laArgs(0)
                Case "title" : App.Forms.Item("169").DataSources.UserDataSources.Item("SYS_91").ValueEx = lsRest
                Case "open"
                    Dim loFcp As FormCreationParams = CType(App.CreateObject(BoCreatableObjectType.cot_FormCreationParams), FormCreationParams)
                    loFcp.FormType = lsRest
                    App.Forms.AddEx(loFcp)
                Case "form" : App.ActiveForm = App.Forms.Item(lsRest)
                ' The mode word is upper-cased into the enum name, so "ok" becomes fm_OK_MODE. An
                ' unknown word makes Enum.Parse throw, and the catch below reports it.
                Case "mode" : Form.Mode = CType([Enum].Parse(GetType(BoFormMode), "fm_" & lsRest.ToUpper() & "_MODE"), BoFormMode)
                Case "invoke"
                    Dim laW As String() = w(2)
                    ' With only a method name, InvokeMethod is called without a parameter.
                    ' Otherwise the rest is passed whole, or, when it starts with "@", the text of
                    ' that file under isDir is passed instead.
                    Dim loResult As Object = If(laW.Length = 1, Form.InvokeMethod(laW(0)),
                        Form.InvokeMethod(laW(0), If(laW(1).StartsWith("@"), IO.File.ReadAllText(IO.Path.Combine(isDir, laW(1).Substring(1))), laW(1))))
                    If loResult IsNot Nothing Then ioOut.WriteLine("result: " & Text(loResult))
                ' When no value is given, ElementAtOrDefault hands Nothing to SetText.
                Case "set" : Form.SetText(w(2)(0), w(2).ElementAtOrDefault(1))
                Case "cell" : Matrix(w(4)(0)).EnterCell(w(4)(1), CInt(w(4)(2)), w(4).ElementAtOrDefault(3))
                Case "addrow" : Matrix(lsRest).AddRowByUser()
                Case "click" : Form.Click(lsRest)
                Case "dblclick" : Matrix(w(3)(0)).DoubleClick(w(3)(1), CInt(w(3)(2)))
                Case "ctrltab" : Matrix(w(3)(0)).CtrlTab(w(3)(1), CInt(w(3)(2)))
                Case "row"
                    Dim laW As String() = w(3)
                    ' Clicks the row-header column "#". Any third word other than ctrl or shift
                    ' means no modifier.
                    Matrix(laW(0)).ClickCell("#", CInt(laW(1)), If(laW.ElementAtOrDefault(2) = "ctrl", BoModifiersEnum.mt_CTRL,
                                                                   If(laW.ElementAtOrDefault(2) = "shift", BoModifiersEnum.mt_SHIFT, BoModifiersEnum.mt_None)))
                Case "combo" : Form.Choose(w(2)(0), w(2)(1))
                ' Unlike cell, a value is required here. Without it, indexing w(4)(3) throws, and
                ' the error is printed.
                Case "cfl" : Matrix(w(4)(0)).ChooseFromList(w(4)(1), CInt(w(4)(2)), w(4)(3))
                Case "enter" : Form.Enter(lsRest)
                Case "answer" : App.Answers.Enqueue(CInt(lsRest))
                Case "show" : Show(lsRest)
                Case "sql" : Database.Execute(IO.File.ReadAllText(IO.Path.Combine(isDir, lsRest)))
                Case Else : ioOut.WriteLine("error: unknown action " & laArgs(0))
            End Select
        Catch ex As Exception
            ' An exception wrapped in TargetInvocationException prints its inner message, so the
            ' handler's own text shows. Run returns normally, so the script goes on with the next
            ' line.
            ioOut.WriteLine("error: " & If(ex.InnerException IsNot Nothing AndAlso TypeOf ex Is Reflection.TargetInvocationException, ex.InnerException, ex).Message)
        End Try
    End Sub

    ''' <summary>
    ''' The name is looked up first as an item, then as a DataTable UID, then as a DBDataSource
    ''' table name. A name used by more than one of these therefore shows the first match in that
    ''' order.
    ''' </summary>
    Private Sub Show(ByVal lsName As String)
        If Form.Items.Exists(lsName) Then
            Dim loItem As Item = Form.Items.Item(lsName)
            Dim loSpec As Object = loItem.Specific
            If TypeOf loSpec Is Matrix Then
                ShowMatrix(lsName, CType(loSpec, Matrix))
                Return
            End If
            Dim lsText As String = lsName & ": " & If(loItem.Visible, "visible", "hidden") & If(loItem.Enabled, "", ", disabled")
            If TypeOf loSpec Is ComboBox Then
                Dim loCombo As ComboBox = CType(loSpec, ComboBox)
                ' Valid values print as value and description pairs, for example "values A Alpha,
                ' B Beta".
                lsText &= ", value " & loCombo.Value & ", values " & String.Join(", ", loCombo.ValidValues.Select(Function(v) v.Value & " " & v.Description))
            ElseIf TypeOf loSpec Is EditText Then
                lsText &= ", value " & CType(loSpec, EditText).Value
            End If
            ioOut.WriteLine(lsText)
        ElseIf Form.DataSources.DataTables.Any(Function(d) d.UniqueID = lsName) Then
            Dim loDt As DataTable = Form.DataSources.DataTables.Item(lsName)
            ioOut.WriteLine("DataTable " & lsName & ":")
            Table(loDt.Columns.Select(Function(c) c.Name), Enumerable.Range(0, loDt.Rows.Count).Select(
                Function(r) Enumerable.Range(0, loDt.Columns.Count).Select(Function(c) Text(loDt.GetValue(c, r)))))
        ElseIf Not Form.DataSources.DBDataSources.Any(Function(d) d.TableName = lsName) Then
            ioOut.WriteLine("error: the form has no item, DataTable or DBDataSource " & lsName)
        Else
            Dim loDbds As DBDataSource = Form.DataSources.DBDataSources.Item(lsName)
            ioOut.WriteLine("DBDataSource " & lsName & ":")
            Dim loFields As List(Of String) = loDbds.Fields.ToList()
            ' DBDataSource values are printed as stored, one row per record from 0 to Size - 1, in
            ' the order of its fields.
            Table(loFields, Enumerable.Range(0, loDbds.Size).Select(Function(r) loFields.Select(Function(f) loDbds.GetValue(f, r))))
        End If
    End Sub

    Private Sub ShowMatrix(ByVal lsUid As String, ByVal loMatrix As Matrix)
        Dim loCols As List(Of Column) = loMatrix.Columns.Where(Function(c) c.Visible).ToList()
        ' Only visible columns are shown. The mode word comes from the enum name, so fm_OK_MODE
        ' becomes "ok". Selected rows are listed 1-based and comma-joined, and the list is empty
        ' when none is selected.
        ioOut.WriteLine("matrix " & lsUid & " (form " & Form.UniqueID & ", " & Form.Mode.ToString().Split("_"c)(1).ToLower() & " mode): active row " & loMatrix.ActiveRow & ", selected " &
                        String.Join(",", Enumerable.Range(1, loMatrix.VisualRowCount).Where(Function(r) loMatrix.IsRowSelected(r))))
        Dim loRows = Enumerable.Range(1, loMatrix.VisualRowCount).Select(Function(r) {r.ToString()}.Concat(loCols.Select(Function(c) loMatrix.GetValue(c.UniqueID, r))))
        ' A sum row is added only when some visible column has a sum type, such as BinAlloc in
        ' B3DOC. Columns without one get an empty cell.
        If loCols.Any(Function(c) c.ColumnSetting.SumType <> BoColumnSumType.st_None) Then
            loRows = loRows.Concat({{"sum"}.Concat(loCols.Select(Function(c) If(c.ColumnSetting.SumType = BoColumnSumType.st_None, "", Text(c.ColumnSetting.SumValue))))})
        End If
        Table({"row"}.Concat(loCols.Select(Function(c) c.UniqueID)), loRows)
    End Sub

    Private Sub Table(ByVal loHead As IEnumerable(Of String), ByVal loRows As IEnumerable(Of IEnumerable(Of String)))
        Dim loAll As List(Of String()) = {loHead.ToArray()}.Concat(loRows.Select(Function(r) r.ToArray())).ToList()
        ' Each column's width is the widest display Width of its cells, header included. Every row
        ' must therefore have at least as many cells as the header.
        Dim laWidth As Integer() = Enumerable.Range(0, loAll(0).Length).Select(Function(c) loAll.Max(Function(r) Width(r(c)))).ToArray()
        For Each laRow In loAll
            ' Cells are padded to their column width, joined with " | ", and trailing spaces are
            ' trimmed. For example, header {row, LineNum} and row {1, 3} give "  row | LineNum"
            ' and "  1   | 3".
            ioOut.WriteLine("  " & String.Join(" | ", laRow.Select(Function(v, c) v & New String(" "c, laWidth(c) - Width(v)))).TrimEnd())
        Next
    End Sub

    ''' <summary>Screen width: Chinese characters take two places.</summary>
    Private Shared Function Width(ByVal lsText As String) As Integer
        ' Characters from U+2E80 upward count as 2. For example, two such characters followed by a
        ' digit have a width of 5, which keeps table columns aligned.
        Return lsText.Sum(Function(ch) If(AscW(ch) >= &H2E80, 2, 1))
    End Function

    Private Shared Function Text(ByVal loValue As Object) As String
        ' Dates print as yyyyMMdd, and other values print in invariant culture, so 1.5 never
        ' prints as "1,5". Nothing prints as "".
        If TypeOf loValue Is Date Then Return CDate(loValue).ToString("yyyyMMdd")
        Return Convert.ToString(loValue, CultureInfo.InvariantCulture)
    End Function
End Class
