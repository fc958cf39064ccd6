' The registration of a document matrix for batch and bin handling: what a form hands to
' B3_RegForBatchOrBin (as an object or as its XML), and the batch and bin sources it names.
Namespace Global.B3070

	Public Enum B3_FormOpType
		MATR_BTCH_BIN
		MATR_SN_BTCH_BIN
		INV_GOODS_RECP_MATR_BTCH_BIN
		INV_GOODS_RECP_MATR_SN_BTCH_BIN
		INV_RECP_FROM_PRDC_ENTRY_BTCH_BIN
		SALES_DELIV_MATR_BTCH_BIN
		CreateBtch
		NewBtchBin
		NewBin
		EditBin
		IB
		IC
		IR
		Add
		Cancel
		Create
		Update
	End Enum

	''' <summary>Where the batch or bin rows live; a registration that says nothing means a DataTable.</summary>
	Public Enum B3_DataSourceType
		DataTable
		DBDataSource
	End Enum

	''' <summary>The ObjType of a batch or bin row: tied to a batch, or not.</summary>
	Public NotInheritable Class B3_SnBObjType
		Public Const Batch As String = "Batch"
		Public Const None As String = "None"
	End Class

	Public Class BatchLocation
		Public Property DataSourceType As B3_DataSourceType
		Public Property DbdsBatchUid As String
		Public Property DtBatchUid As String
		Public Property ItemLineColUid As String
		Public Property ObjTypeColUid As String
		Public Property DistNumberColUid As String
		Public Property QuantityColUid As String
		Public Property Quantity2ColUid As String
		Public Property ItemCodeColUid As String
		Public Property ItemVerColUid As String
		Public Property LocCodeColUid As String
		Public Property MnfSerialColUid As String
		Public Property LotNumberColUid As String
		Public Property StatusColUid As String
		Public Property ExpDateColUid As String
		Public Property MnfDateColUid As String
		Public Property InDateColUid As String
		Public Property NotesColUid As String
		Public Property LocationColUid As String
	End Class

	Public Class BinLocation
		Public Property DataSourceType As B3_DataSourceType
		Public Property DbdsBinUid As String
		Public Property DtBinUid As String
		Public Property ObjType As String
		Public Property ItemLineColUid As String
		Public Property ObjTypeColUid As String
		Public Property BinEntryUid As String
		Public Property BinCodeUid As String
		Public Property QuantityColUid As String
		Public Property DistNumberColUid As String
		Public Property ItemCodeColUid As String
		Public Property ItemVerColUid As String
		Public Property LocCodeColUid As String
	End Class

	Public Class ItemLocation
		Public Property RegKey As String
		Public Property FormOpType As B3_FormOpType
		Public Property FatherFormUid As String
		Public Property FatherFormObjType As String
		Public Property CheckButtonUid As String
		Public Property QtyCheck As Boolean
		Public Property MatrixUid As String
		Public Property LineIdColUid As String
		Public Property ItemCodeColUid As String
		Public Property ItemVerColUid As String
		Public Property LocCodeColUid As String
		Public Property FromLocCodeColUid As String
		Public Property QuantityColUid As String
		Public Property NumPerMsrColUid As String
		Public Property DistNumberColUid As String
		Public Property BinAllocColUid As String
		Public Property BsType As String
		Public Property BsTypeColUid As String
		Public Property BsEntryColUid As String
		Public Property BsLineColUid As String
		Public Property InDateUid As String
		Public Property BatchLocation As BatchLocation
		Public Property BinLocation As BinLocation
	End Class

End Namespace
