' Lets one routine work on rows whether it holds a DBDataSource or a DataTable. Each shared method
' takes both, uses the DBDataSource when it is not Nothing, otherwise the DataTable, and with
' neither returns an empty result or does nothing. Callers pass Nothing for the source they do not
' use. The parameters are ByRef, but no method here reassigns them.
Imports boUIExt

Public Class DbDtMethods


	Public Shared Function GetValue(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal lsIndex As String, ByVal liOffset As Integer) As String
		If Not loDbds Is Nothing Then
			' The DBDataSource returns its own string, while the DataTable branch goes through the
			' GetValueStr extension, so dates come back as yyyyMMdd.
			Return loDbds.GetValue(lsIndex, liOffset)
		ElseIf Not loDt Is Nothing Then
			Return loDt.GetValueStr(lsIndex, liOffset)
		Else
			Return ""
		End If
	End Function

	Public Shared Sub SetValue(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal lsIndex As String, ByVal liOffset As Integer, ByVal lsValue As String)
		If Not loDbds Is Nothing Then
			loDbds.SetValue(lsIndex, liOffset, lsValue)
		ElseIf Not loDt Is Nothing Then
			loDt.SetValue(lsIndex, liOffset, lsValue)
		End If
	End Sub

	''' <summary>
	''' Returns 0 with neither source, so a loop from 0 to size minus 1 runs no times.
	''' </summary>
	Public Shared Function GetSize(ByRef loDbds As DBDataSource, ByRef loDt As DataTable) As Integer
		If Not loDbds Is Nothing Then
			Return loDbds.Size
		ElseIf Not loDt Is Nothing Then
			Return loDt.Rows.Count
		Else
			Return 0
		End If
	End Function

	''' <summary>
	''' With neither source the function ends without a Return and yields 0, the Integer default.
	''' </summary>
	Public Shared Function GetOffset(ByRef loDbds As DBDataSource, ByRef loDt As DataTable) As Integer
		If Not loDbds Is Nothing Then
			Return loDbds.Offset
		ElseIf Not loDt Is Nothing Then
			Return loDt.Rows.Offset()
		End If
	End Function

	Public Shared Sub Clear(ByRef loDbds As DBDataSource, ByRef loDt As DataTable)
		If Not loDbds Is Nothing Then
			loDbds.Clear()
		ElseIf Not loDt Is Nothing Then
			loDt.Rows.Clear()
		End If
	End Sub

	Public Shared Function SelectRecords(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal liOffset As Integer) As Integer
		If Not loDbds Is Nothing Then
			Return loDbds.SelectRecord(liOffset)
		ElseIf Not loDt Is Nothing Then
			Return loDt.SelectRecord(liOffset)
		Else
			' Returns -1 to mark that no source was given; otherwise it passes on whatever the
			' source's SelectRecord returns.
			Return -1
		End If
	End Function

	Public Shared Function SelectRecords(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal lsFilterStr As String) As Integer()
		If Not loDbds Is Nothing Then
			Return loDbds.SelectRecords(lsFilterStr)
		ElseIf Not loDt Is Nothing Then
			Return loDt.SelectRecords(lsFilterStr)
		Else
			' Returns Nothing with neither source, so callers must check before indexing the
			' array.
			Return Nothing
		End If
	End Function

	Public Shared Sub RemoveRecord(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal liOffset As Integer)
		If Not loDbds Is Nothing Then
			loDbds.RemoveRecord(liOffset)
		ElseIf Not loDt Is Nothing Then
			loDt.Rows.Remove(liOffset)
		End If
	End Sub

	Public Shared Sub RemoveRecords(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal lsFilterStr As String)
		If Not loDbds Is Nothing Then
			loDbds.RemoveRecords(lsFilterStr)
		ElseIf Not loDt Is Nothing Then
			loDt.RemoveRecords(lsFilterStr)
		End If
	End Sub

	''' <summary>
	''' For a DataTable, liPosition is ignored and one row is appended at the end, while a
	''' DBDataSource inserts at that position.
	''' </summary>
	Public Shared Sub InsertRecord(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal liPosition As Integer)
		If Not loDbds Is Nothing Then
			loDbds.InsertRecord(liPosition)
		ElseIf Not loDt Is Nothing Then
			loDt.Rows.Add(1)
		End If
	End Sub

	Public Shared Sub InsertRecord(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal liPosition As Integer, ByVal lbOffsetToNewRow As Boolean)
		If Not loDbds Is Nothing Then
			loDbds.InsertRecord(liPosition, lbOffsetToNewRow)
		ElseIf Not loDt Is Nothing Then
			' Again the row is appended, not inserted; only the offset flag is passed through.
			loDt.Rows.Add(1, lbOffsetToNewRow)
		End If
	End Sub

	Public Shared Function FieldExists(ByRef loDbds As DBDataSource, ByRef loDt As DataTable, ByVal lsFieldName As String) As Boolean
		Dim lbExists As Boolean = False
		' An empty or null name gives False without touching either source; a DataTable is checked
		' by column, not by field.
		If String.IsNullOrEmpty(lsFieldName) Then
			lbExists = False
		Else
			If Not loDbds Is Nothing Then
				lbExists = loDbds.Fields.Exists(lsFieldName)
			ElseIf Not loDt Is Nothing Then
				lbExists = loDt.Columns.Exists(lsFieldName)
			End If
		End If
		Return lbExists
	End Function

End Class
