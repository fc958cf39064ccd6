' Extension methods for forms, DataTables and DBDataSources. They cover freezing a form around an
' action, asking the form about a registration key, finding a column's largest integer, reading
' cells as normalized text, and copying rows between tables. The copy routines read each source
' cell through GetValueStr, so dates arrive in the target as yyyyMMdd text before SetValue writes
' them.
Imports boUIExt
Imports boUIExt.Extensions
Imports System.Runtime.CompilerServices
Imports B3070

Module ExtMethods

	''' <summary>自定义冻结、操作、解冻窗体</summary>   
	<Extension()>
	Public Sub FreezeForm(ByRef loForm As boUIExt.Form, ByRef loCustomActions As Action)
		Try
			loForm.Freeze(True)
			loCustomActions.Invoke()
		Catch ex As Exception
			Throw
		Finally
			' Finally unfreezes the form even when the action throws, and the Catch rethrows the
			' original exception unchanged.
			loForm.Freeze(False)
		End Try
	End Sub

	''' <summary>检查Reg是否注册</summary>   
	<Extension()>
	Public Function IsRegKeyReged(ByRef loForm As Form, ByVal lsRegKey As String) As Boolean
		Dim ltRes As Boolean = False
		Dim lo As Object = loForm.InvokeMethod("B3_IsRegKeyReged", lsRegKey)
		' Only a reply that is exactly a Boolean is used; Nothing or any other type gives False.
		If lo IsNot Nothing AndAlso ltRes.GetType() = lo.GetType() Then
			ltRes = CBool(lo)
		End If
		Return ltRes
	End Function

	<Extension()>
	Public Function GetMaxId(ByRef loDt As DataTable, ByVal lsColUid As String) As Integer
		Dim liMax = 0
		Dim liValue As Integer
		For i As Integer = 0 To loDt.Rows.Count - 1
			' TryParse sets liValue to 0 for text that is not an integer, so such cells count as
			' 0. For "3", "x", "7" the result is 7, and an empty table gives 0.
			Integer.TryParse(loDt.GetValue(lsColUid, i), liValue)
			If liValue > liMax Then
				liMax = liValue
			End If
		Next
		Return liMax
	End Function

	''' <summary>获取标准日期字符串</summary>   
	<Extension()>
	Public Function GetValueStr(ByRef loDt As DataTable, ByVal lsColumn As String) As String

		'标准字符串
		Dim lsStr As String = String.Empty

		Dim lo As Object
		' Reads at the table's current Rows.Offset, so callers must set the offset first, as
		' CopyLine does.
		lo = loDt.GetValue(lsColumn, loDt.Rows.Offset)

		If Not lo Is Nothing Then

			' A date becomes yyyyMMdd, a Decimal goes through Convert.ToString, anything else
			' through CStr, and Nothing gives an empty string.
			If TypeOf lo Is DateTime Then
				lsStr = CDate(lo).ToString("yyyyMMdd")
			ElseIf TypeOf lo Is Decimal Then
				lsStr = Convert.ToString(lo)
			Else
				lsStr = CStr(lo)
			End If

		Else
			lsStr = String.Empty
		End If

		Return lsStr

	End Function

	''' <summary>获取标准的日期字符串</summary>   
	<Extension()>
	Public Function GetValueStr(ByRef loDt As DataTable, ByVal lsColumn As String, ByVal liRowIndex As Integer) As String

		'标准字符串
		Dim lsStr As String = String.Empty

		Dim lo As Object
		lo = loDt.GetValue(lsColumn, liRowIndex)

		If Not lo Is Nothing Then

			If TypeOf lo Is DateTime Then
				lsStr = CDate(lo).ToString("yyyyMMdd")
			ElseIf TypeOf lo Is Decimal Then
				lsStr = Convert.ToString(lo)
			Else
				lsStr = CStr(lo)
			End If

		Else
			lsStr = String.Empty
		End If

		Return lsStr

	End Function

	''' <summary>拷贝行，用后者覆盖前者数据</summary>   
	<Extension()>
	Public Sub CopyFromEx(ByRef loDt As DataTable, ByRef loDt_Source As DataTable, ByVal liStartRow As Integer, ByVal liRowCount As Integer, ByVal lbKeepData As Boolean)

		Dim lsColumnUid As String

		'清空行
		If lbKeepData = False Then
			loDt.Rows.Clear()
		End If

		'添加行
		loDt.Rows.Add(liRowCount)

		'获取BoItems
		For i As Integer = 0 To loDt_Source.Columns.Count - 1
			' Columns are matched by the source's names, so the target must have a column of each
			' name.
			lsColumnUid = loDt_Source.Columns.Item(i).Name

			'执行复制
			For j As Integer = 0 To liRowCount - 1
				loDt.SetValue(lsColumnUid, loDt.Rows.Count - liRowCount + j, loDt_Source.GetValueStr(lsColumnUid, j + liStartRow))
			Next
		Next

	End Sub

	<Extension()>
	Public Sub CopyLine(ByRef loDt As DataTable, ByRef loDt_Source As DataTable, ByVal liOffset As Integer, ByVal liSourceOffset As Integer)

		Dim lsColumnUid As String
		' Both offsets stay moved after the method returns.
		loDt.Rows.Offset = liOffset
		loDt_Source.Rows.Offset = liSourceOffset

		'获取
		For i As Integer = 0 To loDt_Source.Columns.Count - 1
			lsColumnUid = loDt_Source.Columns.Item(i).Name

			loDt.SetValue(lsColumnUid, loDt_Source.GetValueStr(lsColumnUid))
		Next

	End Sub

	<Extension()>
	Public Function GetMaxId(ByRef loDbds As DBDataSource, ByVal lsColUid As String) As Integer
		Dim liMax = 0
		Dim liValue As Integer
		' Same rule as the DataTable version, but it walks the DBDataSource by Size.
		For i As Integer = 0 To loDbds.Size - 1
			Integer.TryParse(loDbds.GetValue(lsColUid, i), liValue)
			If liValue > liMax Then
				liMax = liValue
			End If
		Next
		Return liMax
	End Function

End Module
