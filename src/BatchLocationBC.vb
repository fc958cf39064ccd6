' Holds the uid of a batch data source and the uids of its columns, such as batch number,
' quantity, dates, location and barcode, so callers can pass one object instead of fifteen
' separate names. Nothing here reads, checks or resolves the names; they are only stored.
Imports boUIExt

Public Class BatchLocationBC

	''' <summary>
	''' Names the data source, while each property ending in ColUid names a column within it.
	''' </summary>
	Public Property DbdsBatchUid As String

	Public Property ObjTypeUid As String

	Public Property BsLineColUid As String

	Public Property DistNumberColUid As String

	Public Property QuantityColUid As String

	Public Property MnfSerialColUid As String

	Public Property LotNumberColUid As String

	Public Property StatusColUid As String

	Public Property ExpDateColUid As String

	Public Property MnfDateColUid As String

	Public Property InDateColUid As String

	Public Property LocationColUid As String

	Public Property NotesColUid As String

	Public Property ItemVerColUid As String

	Public Property BarCodeColUid As String

	''' <summary>
	''' Leaves every property Nothing, so callers set only the uids they need.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' The parameter order differs from the property order: notes is the twelfth argument and
	''' location the thirteenth, so positional callers must follow this signature.
	''' </summary>
	Public Sub New(ByVal lsDbdsBatchUid As String,
				ByVal lsObjTypeUid As String,
				ByVal lsBsLineColUid As String,
				ByVal lsDistNumberColUid As String,
				ByVal lsQuantityColUid As String,
				ByVal lsMnfSerialColUid As String,
				ByVal lsLotNumberColUid As String,
				ByVal lsStatusColUid As String,
				ByVal lsExpDateColUid As String,
				ByVal lsMnfDateColUid As String,
				ByVal lsInDateColUid As String,
				ByVal lsNotesColUid As String,
				ByVal lsLocationColUid As String,
				ByVal lsItemVerColUid As String,
				ByVal lsBarCodeColUid As String)

		Me.DbdsBatchUid = lsDbdsBatchUid
		Me.ObjTypeUid = lsObjTypeUid
		Me.BsLineColUid = lsBsLineColUid
		Me.DistNumberColUid = lsDistNumberColUid
		Me.QuantityColUid = lsQuantityColUid
		Me.MnfSerialColUid = lsMnfSerialColUid
		Me.LotNumberColUid = lsLotNumberColUid
		Me.StatusColUid = lsStatusColUid
		Me.ExpDateColUid = lsExpDateColUid
		Me.MnfDateColUid = lsMnfDateColUid
		Me.InDateColUid = lsInDateColUid
		Me.NotesColUid = lsNotesColUid
		Me.LocationColUid = lsLocationColUid
		Me.ItemVerColUid = lsItemVerColUid
		Me.BarCodeColUid = lsBarCodeColUid
	End Sub

End Class
