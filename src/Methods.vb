' Shared helpers for turning dates into yyyyMMdd text and Chinese weekday names. It also fetches
' single values: user id, employee id, the company serial-field setting, an item's batch flag and
' a warehouse's bin flag. Each lookup doubles single quotes in its SQL and runs it on a temporary
' DataTable from DataTable.GetDataTable(False). That table is cleared in Finally on every path.
Imports boUIExt
Imports boUIExt.Extensions

Public Class Methods

	''' <summary>得到标准格式日期时间</summary>
	Public Shared Function GetStandardDate(ByRef lsDateStr As String) As Date
		Dim ldDate As Date
		' An eight-character string that Date.TryParse rejects is split into year, month and day
		' and rebuilt as yyyy-MM-dd. Because the parameter is ByRef, the caller's variable then
		' holds the dashed text. Other text goes straight to Date.Parse, which throws if it cannot
		' read it.
		If Date.TryParse(lsDateStr, ldDate) = False And lsDateStr.Length = 8 Then
			Dim lsY As String = lsDateStr.Substring(0, 4)
			Dim lsM As String = lsDateStr.Substring(4, 2)
			Dim lsD As String = lsDateStr.Substring(6, 2)
			lsDateStr = lsY + "-" + lsM + "-" + lsD
			ldDate = Date.Parse(lsDateStr)
		Else
			ldDate = Date.Parse(lsDateStr)
		End If
		Return ldDate
	End Function

	''' <summary>得到标准格式日期时间字符串yyyyMMdd</summary>
	Public Shared Function GetStandardDateStr(ByRef lsDateStr As String) As String
		' Since the argument is passed on ByRef, an eight-digit input is also rewritten in the
		' caller's variable.
		Return GetStandardDate(lsDateStr).ToString("yyyyMMdd")
	End Function


	''' <summary>得到标准字符串</summary> 
	Public Shared Function GetStandardDateStr(ByRef ldDate As Date) As String
		Return ldDate.ToString("yyyyMMdd")
	End Function

	''' <summary>根据日期获取星期</summary>   
	Public Shared Function GetWeekWorkByDate(ByRef ldDate As Date) As String
		' DayOfWeek counts Sunday as 0, which matches the Case numbering below.
		Dim liIndex As Integer = ldDate.DayOfWeek
		Return GetWeekWorkByIndex(liIndex)
	End Function

	''' <summary>根据日期索引获取星期</summary>   
	Public Shared Function GetWeekWorkByIndex(ByRef liIndex As Integer) As String
		Dim ltWeekWork As String = String.Empty
		' Any index outside 0 to 6 gives an empty string.
		Select Case liIndex
			Case 0
				ltWeekWork = "星期日"
			Case 1
				ltWeekWork = "星期一"
			Case 2
				ltWeekWork = "星期二"
			Case 3
				ltWeekWork = "星期三"
			Case 4
				ltWeekWork = "星期四"
			Case 5
				ltWeekWork = "星期五"
			Case 6
				ltWeekWork = "星期六"
		End Select
		Return ltWeekWork
	End Function

	Public Shared Function GetUserID(ByVal lsUserCode As String) As String
		' Returns the first column of the first row; no match and a failed query both give "", so
		' callers cannot tell them apart.
		Dim lt As String = " Select USERID  From OUSR  where USER_CODE='" & Replace(lsUserCode, "'", "''") & "' "

		Dim ld As DataTable = DataTable.GetDataTable(False)

		Try
			Call ld.ExecuteQuery(lt)
			If ld.Rows.Count > 0 Then
				Return ld.GetValue(0, 0)
			Else : Return ""
			End If
		Catch ex As Exception
			Return ""
		Finally
			ld.Clear()
		End Try
	End Function

	Public Shared Function GetEmpID(ByVal lsUserCode As String) As String
		' A user without a linked OHEM employee yields "".
		Dim lt As String = " select t10.empID from OHEM t10 inner join OUSR t11 on t10.userId = t11.USERID where t11.USER_CODE = '" & Replace(lsUserCode, "'", "''") & "'"

		Dim ld As DataTable = DataTable.GetDataTable(False)

		Try
			Call ld.ExecuteQuery(lt)
			If ld.Rows.Count > 0 Then
				Return ld.GetValue(0, 0)
			Else : Return ""
			End If
		Catch ex As Exception
			Return ""
		Finally
			ld.Clear()
		End Try
	End Function

	''' <summary>
	''' Applies the same conversion as the GetValueStr extension, so values from either path format
	''' alike.
	''' </summary>
	Public Shared Function GetStandardStr(ByVal loValue As Object) As String
		'标准字符串
		Dim lsStr As String = String.Empty

		If Not loValue Is Nothing Then

			If TypeOf loValue Is DateTime Then
				lsStr = CDate(loValue).ToString("yyyyMMdd")
			ElseIf TypeOf loValue Is Decimal Then
				lsStr = Convert.ToString(loValue)
			Else
				lsStr = CStr(loValue)
			End If

		Else
			lsStr = String.Empty
		End If
		Return lsStr
	End Function

	''' <summary>得到正确的序列号或者批次号字段名（DBDatasource）</summary>  
	Public Shared Function GetDfltSerialNumberUid(Optional ByVal lbBatch As Boolean = False) As String
		' "3" is the default when the query returns no row. With lbBatch the query is skipped, so
		' the result is always DistNumber. Otherwise "2" maps to MnfSerial, "4" to LotNumber, and
		' anything else to DistNumber.
		Dim lsUid As String = "3"
		Dim lsUid_Out As String
		If lbBatch = True Then
			lsUid_Out = "3"
		Else
			'（SQL）查询标尺上序列号设置
			Dim lsSql As String = "select SriUniqFld from OADM"
			Dim loDt As DataTable = DataTable.GetDataTable(False)
			Try
				loDt.ExecuteQuery(lsSql)
				If Not loDt.IsEmpty Then
					lsUid = loDt.GetValue(0, 0)
				End If
			Catch ex As Exception
				Throw ex
			Finally
				loDt.Clear()
			End Try
		End If
		If lsUid = "2" Then
			lsUid_Out = "MnfSerial"
		ElseIf lsUid = "4" Then
			lsUid_Out = "LotNumber"
		Else
			lsUid_Out = "DistNumber"
		End If
		Return lsUid_Out
	End Function

	''' <summary>判断物料是否创建批次</summary> 
	Public Shared Function IsItemManBatchNum(ByVal lsItemCode As String) As Boolean
		Dim loDt As DataTable = DataTable.GetDataTable(False)
		Try
			Dim ltRes As Boolean = False
			If Not String.IsNullOrEmpty(lsItemCode) Then
				Dim lsSql = String.Format("select t10.ManBtchNum from OITM t10 where t10.ItemCode = '{0}'", lsItemCode.Replace("'", "''"))
				loDt.ExecuteQuery(lsSql)
				' True only when the item exists and ManBtchNum is "Y"; an empty code returns
				' False without querying.
				If (loDt.Rows.Count > 0 AndAlso loDt.GetValue(0, 0) = "Y") Then
					ltRes = True
				End If
			End If
			Return ltRes
		Catch ex As Exception
			Throw
		Finally
			loDt.Clear()
		End Try
	End Function

	''' <summary>判断仓库是否启用库位</summary> 
	Public Shared Function IsLocBinActivate(ByVal lsLocCode As String) As Boolean
		Dim loDt As DataTable = DataTable.GetDataTable(False)
		Try
			Dim ltRes As Boolean = False
			If Not String.IsNullOrEmpty(lsLocCode) Then
				Dim lsSql = String.Format("select t10.BinActivat from OWHS t10 where t10.WhsCode = '{0}'", lsLocCode.Replace("'", "''"))
				loDt.ExecuteQuery(lsSql)
				' Same rule for the warehouse: true only when a row is found and BinActivat is
				' "Y".
				If (loDt.Rows.Count > 0 AndAlso loDt.GetValue(0, 0) = "Y") Then
					ltRes = True
				End If
			End If
			Return ltRes
		Catch ex As Exception
			Throw
		Finally
			loDt.Clear()
		End Try
	End Function

End Class
