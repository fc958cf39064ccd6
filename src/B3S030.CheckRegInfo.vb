Partial Public Class B3S030

	''' <summary>
	''' 检查注册的信息: rejects a registration that the rest of B3S030 cannot work with. The matrix and
	''' its line columns are read everywhere, the bin source by the refresh, the check and the
	''' allocation; the batch source and the check button only where the check or the allocation runs.
	''' </summary>
	Private Sub CheckRegInfo(ByVal loItemLocation As B3070.ItemLocation)
		Dim lsWrong As String = String.Empty
		If String.IsNullOrEmpty(loItemLocation.RegKey) Then
			lsWrong = "RegKey为空"
		ElseIf loItemLocation.FatherFormUid <> MyForm.UniqueID Then
			lsWrong = "FatherFormUid不是当前窗口"
		ElseIf String.IsNullOrEmpty(loItemLocation.MatrixUid) OrElse (Not MyForm.Items.Exists(loItemLocation.MatrixUid)) OrElse (Not TypeOf GetItemSpecific(loItemLocation.MatrixUid) Is boUIExt.Matrix) Then
			lsWrong = "MatrixUid不存在"
		Else
			Dim loMatrix As boUIExt.Matrix = GetItemSpecific(loItemLocation.MatrixUid)
			For Each lsColUid As String In {loItemLocation.LineIdColUid, loItemLocation.ItemCodeColUid, loItemLocation.ItemVerColUid, loItemLocation.LocCodeColUid, loItemLocation.QuantityColUid}
				If String.IsNullOrEmpty(lsColUid) OrElse Not loMatrix.Columns.Exists(lsColUid) Then lsWrong = "矩阵列" & lsColUid & "不存在"
			Next
			If (Not String.IsNullOrEmpty(loItemLocation.BinAllocColUid)) AndAlso Not loMatrix.Columns.Exists(loItemLocation.BinAllocColUid) Then lsWrong = "BinAllocColUid不存在"
		End If
		If lsWrong = String.Empty AndAlso loItemLocation.BinLocation Is Nothing Then
			lsWrong = "BinLocation为空"
		ElseIf lsWrong = String.Empty AndAlso loItemLocation.BatchLocation Is Nothing AndAlso (loItemLocation.QtyCheck OrElse loItemLocation.FormOpType = B3070.B3_FormOpType.MATR_SN_BTCH_BIN) Then
			lsWrong = "BatchLocation为空"
		ElseIf lsWrong = String.Empty AndAlso loItemLocation.QtyCheck AndAlso (String.IsNullOrEmpty(loItemLocation.CheckButtonUid) OrElse Not MyForm.Items.Exists(loItemLocation.CheckButtonUid)) Then
			lsWrong = "CheckButtonUid不存在"
		End If
		If lsWrong <> String.Empty Then
			Throw New Exception("Invoke Method：RegForBatchOrBin, " & lsWrong & "!")
		End If
	End Sub

End Class
