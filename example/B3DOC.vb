' The example's document form: what the module that owns a document would hold. It numbers its
' lines, and answers B3S030 and the pickers the questions a document answers.
Imports boUIExt

Public Class B3DOC
    Inherits FormExt

    Private WithEvents ioLines As Matrix
    Private WithEvents ioLinesDt As Matrix

    Private Sub B3DOC_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If BeforeAction Then Return
        ioLines = GetItemSpecific("38")
        ioLinesDt = GetItemSpecific("Mtx_DT")
        ' A new document starts with line 1.
        GetDBDataSource("@B3DOC1").SetValue("LineId", 0, "1")
        GetDataTable("DT_Lines").Rows.Add(1)
        GetDataTable("DT_Lines").SetValue("LineId", 0, 1)
        For Each loMatrix In {ioLines, ioLinesDt}
            loMatrix.Columns.Item("BinAlloc").ColumnSetting.SumType = BoColumnSumType.st_Sum
            loMatrix.LoadFromDataSource()
        Next
    End Sub

    Private Sub B3DOC_On_InvokeMethod(ByVal MethodName As String, ByVal Params() As Object, ByRef Result As Object) Handles Me.On_InvokeMethod
        Select Case MethodName
            Case "B3_NeedBatchOrBin"
                Result = True
            Case "B3_IsBtchBinReadOnly"
                Result = MyForm.Mode = BoFormMode.fm_VIEW_MODE OrElse MyForm.Mode = BoFormMode.fm_FIND_MODE
        End Select
    End Sub

    ''' <summary>A new line gets the next LineId and reaches the line source.</summary>
    Private Sub Lines_On_RowAdd(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioLines.On_RowAdd, ioLinesDt.On_RowAdd
        If BeforeAction Then Return
        Dim loMatrix As Matrix = GetItemSpecific(ItemUID)
        Dim liMax As Integer = Enumerable.Range(1, loMatrix.VisualRowCount).Max(Function(r) Val(loMatrix.GetValue("LineNum", r)))
        For liRow As Integer = StartRow To StartRow + RowCount - 1
            liMax += 1
            loMatrix.SetValue("LineNum", liRow, liMax)
        Next
        loMatrix.FlushToDataSource()
    End Sub
End Class
