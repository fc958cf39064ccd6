' The example's host on the demo data, for the tests: actions in, screen text out.
Imports boUIExt
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestHost
    Private ReadOnly ioOut As New IO.StringWriter
    Public ReadOnly Property Host As Example.Host
    Public ReadOnly Property ExampleDir As String

    Public Sub New()
        Dim lsDir As String = AppContext.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(lsDir, "example", "demo.sql"))
            lsDir = IO.Path.GetDirectoryName(lsDir)
        End While
        ExampleDir = IO.Path.Combine(lsDir, "example")
        Host = New Example.Host(ioOut, ExampleDir)
        Run("sql demo.sql")
    End Sub

    ''' <summary>Runs the actions and gives what they printed.</summary>
    Public Function Run(ParamArray laLines() As String) As String
        ioOut.GetStringBuilder().Clear()
        For Each lsLine In laLines
            Host.Run(lsLine)
        Next
        Return ioOut.ToString()
    End Function

    ''' <summary>Opens the example document, registers it (a file of example/reg) and types its lines, "ITEM WHS QTY" each.</summary>
    Public Function OpenDocument(ByVal lsRegistration As String, ByVal lsMatrix As String, ParamArray laLines() As String) As String
        Dim loActions As New List(Of String) From {"title 库存管理 - 分支 上海店", "open B3DOC"}
        If lsRegistration <> "" Then loActions.Add("invoke B3_RegForBatchOrBin @reg/" & lsRegistration)
        For i As Integer = 0 To laLines.Length - 1
            If i > 0 Then loActions.Add("addrow " & lsMatrix)
            Dim laWords As String() = laLines(i).Split(" "c)
            loActions.Add("cell " & lsMatrix & " ItemCode " & (i + 1) & " " & laWords(0))
            loActions.Add("cell " & lsMatrix & " WhsCode " & (i + 1) & " " & laWords(1))
            loActions.Add("cell " & lsMatrix & " Quantity " & (i + 1) & " " & laWords(2))
        Next
        Return Run(loActions.ToArray())
    End Function

    ''' <summary>Opens the example document's layout as a form type that no module handles, so nothing answers the add-on's questions.</summary>
    Public Sub OpenBareDocument(ByVal lsRegistration As String, ByVal lsLine As String)
        Dim loFcp As FormCreationParams = CType(Host.App.CreateObject(BoCreatableObjectType.cot_FormCreationParams), FormCreationParams)
        loFcp.FormType = "B3BARE"
        loFcp.XmlData = IO.File.ReadAllText(IO.Path.Combine(ExampleDir, "Forms", "B3DOC.xml"))
        Run("title 库存管理 - 分支 上海店")
        Host.App.Forms.AddEx(loFcp)
        Form.DataSources.DBDataSources.Item("@B3DOC1").SetValue("LineId", 0, "1")
        Matrix("38").LoadFromDataSource()
        Dim laWords As String() = lsLine.Split(" "c)
        Run("invoke B3_RegForBatchOrBin @reg/" & lsRegistration, "cell 38 ItemCode 1 " & laWords(0), "cell 38 WhsCode 1 " & laWords(1), "cell 38 Quantity 1 " & laWords(2))
    End Sub

    ''' <summary>Opens a picker on the active document under another operation type, as another module would.</summary>
    Public Sub OpenPicker(ByVal lsFormType As String, ByVal lsRegistration As String, ByVal liOpType As B3070.B3_FormOpType)
        Dim loReg As B3070.ItemLocation = Ti.Utils.XmlUtils.Deserialize(Of B3070.ItemLocation)(IO.File.ReadAllText(IO.Path.Combine(ExampleDir, "reg", lsRegistration)))
        loReg.FormOpType = liOpType
        Dim loFcp As FormCreationParams = CType(Host.App.CreateObject(BoCreatableObjectType.cot_FormCreationParams), FormCreationParams)
        loFcp.FormType = lsFormType
        loFcp.Modal = True
        loFcp.Params.Add("ItemLocation", loReg, BoParamPermission.bpp_Modifiable)
        Host.App.Forms.AddEx(loFcp).InvokeMethod("B3_AutoSelectRowMtx10", Nothing)
    End Sub

    Public ReadOnly Property Form As Form
        Get
            Return Host.App.ActiveForm
        End Get
    End Property

    Public Function Matrix(ByVal lsUid As String) As Matrix
        Return CType(Form.Items.Item(lsUid).Specific, Matrix)
    End Function

    ''' <summary>The values of a matrix column, top to bottom.</summary>
    Public Function Column(ByVal lsMatrix As String, ByVal lsColumn As String) As String()
        Dim loMatrix As Matrix = Matrix(lsMatrix)
        Return Enumerable.Range(1, loMatrix.VisualRowCount).Select(Function(r) loMatrix.GetValue(lsColumn, r)).ToArray()
    End Function

    ''' <summary>The records of a DBDataSource of the active form, as "field=value,..." text.</summary>
    Public Function Records(ByVal lsTable As String, ParamArray laFields() As String) As String()
        Dim loDbds As DBDataSource = Form.DataSources.DBDataSources.Item(lsTable)
        Return Enumerable.Range(0, loDbds.Size).Select(Function(r) String.Join(",", laFields.Select(Function(f) loDbds.GetValue(f, r)))).ToArray()
    End Function

    ''' <summary>Fills a DBDataSource of the active form from its first record on: lsFields and each row are "a,b,..." text.</summary>
    Public Sub SetRecords(ByVal lsTable As String, ByVal lsFields As String, ParamArray laRows() As String)
        Dim loDbds As DBDataSource = Form.DataSources.DBDataSources.Item(lsTable)
        Dim laFields As String() = lsFields.Split(","c)
        For liRow As Integer = 0 To laRows.Length - 1
            If liRow > 0 Then loDbds.InsertRecord(liRow)
            Dim laValues As String() = laRows(liRow).Split(","c)
            For i As Integer = 0 To laFields.Length - 1
                loDbds.SetValue(laFields(i), liRow, laValues(i))
            Next
        Next
    End Sub
End Class
