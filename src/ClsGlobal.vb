''' <summary>
''' Holds sets of string identifiers, presumably the UIDs of form items, matrix columns and
''' data-source fields, so that one routine can be told where to read item, location, batch and bin
''' values on different screens. Each class is a plain holder with no behaviour: the item-level
''' classes ItemLocationBC and ItemLocationBS carry the matrix and column ids plus a nested batch
''' object and a nested bin object. Every constructor overload only copies its arguments into
''' properties. Any property not covered by the chosen overload stays Nothing. Callers of the
''' shorter overloads must therefore treat unset ids as absent.
''' </summary>
Public Class BatchLocationBS
    Public Property DbdsBatchUid As String
    Public Property ObjTypeUid As String
    Public Property BsLineColUid As String
    Public Property AbsEntryUid As String
    Public Property MnfSerialUid As String
    Public Property DistNumberUid As String
    Public Property SysNumberUid As String
    Public Property BatchQtyUid As String
    Public Property BarCodeUid As String

    ''' <summary>
    ''' Leaves every id Nothing, for callers that fill properties one by one or through an object
    ''' initializer.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Leaves DistNumberUid, MnfSerialUid and SysNumberUid as Nothing, so code reading this object
    ''' must allow for those three being unset.
    ''' </summary>
    Public Sub New(ByVal lsDbdsBatchUid As String, ByVal lsObjTypeUid As String, ByVal lsBsLineColUid As String, ByVal lsAbsEntryUid As String, ByVal lsBatchQtyUid As String, ByVal lsBarCodeUid As String)
        DbdsBatchUid = lsDbdsBatchUid
        ObjTypeUid = lsObjTypeUid
        BsLineColUid = lsBsLineColUid
        AbsEntryUid = lsAbsEntryUid
        BatchQtyUid = lsBatchQtyUid
        BarCodeUid = lsBarCodeUid
    End Sub

    ''' <summary>
    ''' Parameter order differs from declaration order: the distribution-number id comes before the
    ''' manufacturer-serial id here, so positional callers must follow this signature, not the
    ''' property list.
    ''' </summary>
    Public Sub New(ByVal lsDbdsBatchUid As String, ByVal lsObjTypeUid As String, ByVal lsBsLineColUid As String, ByVal lsAbsEntryUid As String, ByVal lsDistNumberUid As String, ByVal lsMnfSerialUid As String, ByVal lsSysNumberUid As String, ByVal lsBatchQtyUid As String, ByVal lsBarCodeUid As String)
        DbdsBatchUid = lsDbdsBatchUid
        ObjTypeUid = lsObjTypeUid
        BsLineColUid = lsBsLineColUid
        AbsEntryUid = lsAbsEntryUid
        DistNumberUid = lsDistNumberUid
        MnfSerialUid = lsMnfSerialUid
        SysNumberUid = lsSysNumberUid
        BatchQtyUid = lsBatchQtyUid
        BarCodeUid = lsBarCodeUid
    End Sub
End Class

''' <summary>
''' Bin counterpart of the batch holder for the item-level ItemLocationBC class: ids of the bin data
''' source, line column, bin entry, bin code, quantity and a unique-number field.
''' </summary>
Public Class BinLocationBC
    Public Property DbdsBinUid As String
    Public Property ObjTypeUid As String
    Public Property BsLineColUid As String
    Public Property BinEntryUid As String
    Public Property BinCodeUid As String
    Public Property BinQtyUid As String
    Public Property UniqueNumUid As String

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Leaves BinCodeUid as Nothing, and the remaining arguments keep the same positions as in the
    ''' seven-argument overload.
    ''' </summary>
    Public Sub New(ByVal lsDbdsBinUid As String, ByVal lsObjTypeUid As String, ByVal lsBsLineColUid As String, ByVal lsBinEntryUid As String, ByVal lsBinQtyUid As String, ByVal lsUniqueNumUid As String)
        DbdsBinUid = lsDbdsBinUid
        ObjTypeUid = lsObjTypeUid
        BsLineColUid = lsBsLineColUid
        BinEntryUid = lsBinEntryUid
        BinQtyUid = lsBinQtyUid
        UniqueNumUid = lsUniqueNumUid
    End Sub

    ''' <summary>
    ''' Same as the six-argument overload with BinCodeUid inserted fifth, before the quantity id.
    ''' </summary>
    Public Sub New(ByVal lsDbdsBinUid As String, ByVal lsObjTypeUid As String, ByVal lsBsLineColUid As String, ByVal lsBinEntryUid As String, ByVal lsBinCodeUid As String, ByVal lsBinQtyUid As String, ByVal lsUniqueNumUid As String)
        DbdsBinUid = lsDbdsBinUid
        ObjTypeUid = lsObjTypeUid
        BsLineColUid = lsBsLineColUid
        BinEntryUid = lsBinEntryUid
        BinCodeUid = lsBinCodeUid
        BinQtyUid = lsBinQtyUid
        UniqueNumUid = lsUniqueNumUid
    End Sub
End Class

''' <summary>
''' Bin holder for the ItemLocationBS side. It uses explicit backing fields, but each accessor only
''' stores or returns the field, so it behaves like auto-properties. It carries SnBMdAbsUid where
''' BinLocationBC has UniqueNumUid.
''' </summary>
Public Class BinLocationBS
    ''' <summary>
    ''' These private fields share their names with the constructor parameters below, which hide
    ''' them inside the constructors.
    ''' </summary>
    Dim lsDbdsBinUid, lsObjTypeUid As String
    Dim lsBsLineColUid, lsBinEntryUid, lsBinCodeUid As String
    Dim lsBinQtyUid, lsSnBMdAbsUid As String
    Public Property DbdsBinUid As String
        Set(ByVal value As String)
            lsDbdsBinUid = value
        End Set
        Get
            Return lsDbdsBinUid
        End Get
    End Property
    Public Property ObjTypeUid As String
        Set(ByVal value As String)
            lsObjTypeUid = value
        End Set
        Get
            Return lsObjTypeUid
        End Get
    End Property
    Public Property BsLineColUid As String
        Set(ByVal value As String)
            lsBsLineColUid = value
        End Set
        Get
            Return lsBsLineColUid
        End Get
    End Property
    Public Property BinEntryUid As String
        Set(ByVal value As String)
            lsBinEntryUid = value
        End Set
        Get
            Return lsBinEntryUid
        End Get
    End Property
    Public Property BinCodeUid As String
        Set(ByVal value As String)
            lsBinCodeUid = value
        End Set
        Get
            Return lsBinCodeUid
        End Get
    End Property
    Public Property BinQtyUid As String
        Set(ByVal value As String)
            lsBinQtyUid = value
        End Set
        Get
            Return lsBinQtyUid
        End Get
    End Property
    Public Property SnBMdAbsUid As String
        Set(ByVal value As String)
            lsSnBMdAbsUid = value
        End Set
        Get
            Return lsSnBMdAbsUid
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Because each parameter hides the field of the same name, the assignments must go through the
    ''' properties. Writing lsDbdsBinUid = lsDbdsBinUid would only reassign the parameter and leave
    ''' the field Nothing. BinCodeUid stays Nothing in this overload.
    ''' </summary>
    Public Sub New(ByVal lsDbdsBinUid As String, ByVal lsObjTypeUid As String, ByVal lsBsLineColUid As String, ByVal lsBinEntryUid As String, ByVal lsBinQtyUid As String, ByVal lsSnBMdAbsUid As String)
        DbdsBinUid = lsDbdsBinUid
        ObjTypeUid = lsObjTypeUid
        BsLineColUid = lsBsLineColUid
        BinEntryUid = lsBinEntryUid
        BinQtyUid = lsBinQtyUid
        SnBMdAbsUid = lsSnBMdAbsUid
    End Sub

    ''' <summary>
    ''' Adds BinCodeUid as the fifth argument. The other arguments keep their six-argument
    ''' positions.
    ''' </summary>
    Public Sub New(ByVal lsDbdsBinUid As String, ByVal lsObjTypeUid As String, ByVal lsBsLineColUid As String, ByVal lsBinEntryUid As String, ByVal lsBinCodeUid As String, ByVal lsBinQtyUid As String, ByVal lsSnBMdAbsUid As String)
        DbdsBinUid = lsDbdsBinUid
        ObjTypeUid = lsObjTypeUid
        BsLineColUid = lsBsLineColUid
        BinEntryUid = lsBinEntryUid
        BinCodeUid = lsBinCodeUid
        BinQtyUid = lsBinQtyUid
        SnBMdAbsUid = lsSnBMdAbsUid
    End Sub
End Class

''' <summary>
''' Item-level description for the BC variant: the parent form id, the matrix id, the ids of the
''' item, version, location and quantity columns, a bin-allocation column id, a bin-support flag,
''' and the nested batch and bin holders.
''' </summary>
Public Class ItemLocationBC
    Public Property FatherFuid As String
    Public Property MatrixUid As String
    Public Property ItemCodeColUid As String
    Public Property ItemVerColUid As String
    Public Property LocCodeColUid As String
    Public Property QuantityColUid As String
    Public Property BinAllocColUid As String
    ''' <summary>
    ''' Defaults to True only when the parameterless constructor is used. Both other overloads
    ''' overwrite it with their argument, so passing False there turns it off.
    ''' </summary>
    Public Property BinSupport As Boolean = True
    Public Property BatchLocationBC As BatchLocationBC
    Public Property BinLocationBC As BinLocationBC
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Leaves BinAllocColUid Nothing. BinLocationBC is a class, so the stored value is the caller's
    ''' own instance, and later changes to it are seen through this property.
    ''' </summary>
    Public Sub New(ByVal lsFatherFuid As String, ByVal lsMatrixUid As String, ByVal lsItemCodeColUid As String, ByVal lsItemVerColUid As String, ByVal lsLocCodeColUid As String, ByVal lsQuantityColUid As String, ByVal lbBinSupport As Boolean, ByVal loBatchLocationBC As BatchLocationBC, ByVal loBinLocationBC As BinLocationBC)
        FatherFuid = lsFatherFuid
        MatrixUid = lsMatrixUid
        ItemCodeColUid = lsItemCodeColUid
        ItemVerColUid = lsItemVerColUid
        LocCodeColUid = lsLocCodeColUid
        QuantityColUid = lsQuantityColUid
        BinSupport = lbBinSupport
        BatchLocationBC = loBatchLocationBC
        BinLocationBC = loBinLocationBC
    End Sub
    ''' <summary>
    ''' Inserts BinAllocColUid eighth, after the bin-support flag and before the two nested holders.
    ''' Positional calls written for the nine-argument form would not compile here, because argument
    ''' types would no longer match.
    ''' </summary>
    Public Sub New(ByVal lsFatherFuid As String, ByVal lsMatrixUid As String, ByVal lsItemCodeColUid As String, ByVal lsItemVerColUid As String, ByVal lsLocCodeColUid As String, ByVal lsQuantityColUid As String, ByVal lbBinSupport As Boolean, ByVal lsBinAllocColUid As String, ByVal loBatchLocationBC As BatchLocationBC, ByVal loBinLocationBC As BinLocationBC)
        FatherFuid = lsFatherFuid
        MatrixUid = lsMatrixUid
        ItemCodeColUid = lsItemCodeColUid
        ItemVerColUid = lsItemVerColUid
        LocCodeColUid = lsLocCodeColUid
        QuantityColUid = lsQuantityColUid
        BinSupport = lbBinSupport
        BinAllocColUid = lsBinAllocColUid
        BatchLocationBC = loBatchLocationBC
        BinLocationBC = loBinLocationBC
    End Sub
End Class

''' <summary>
''' Item-level description for the BS variant. It has the same matrix and column ids as
''' ItemLocationBC, plus a bin column id, a document-type value and ids for type, entry and line
''' columns. It holds the nested BatchLocationBS and BinLocationBS.
''' </summary>
Public Class ItemLocationBS
    Public Property FatherFuid As String
    Public Property MatrixUid As String
    Public Property ItemCodeColUid As String
    Public Property ItemVerColUid As String
    Public Property LocCodeColUid As String
    Public Property QuantityColUid As String
    Public Property BinColUid As String
    ''' <summary>
    ''' Unlike the neighbouring properties, this stores a type value itself rather than the id of a
    ''' column; BsTypeColUid is the column counterpart.
    ''' </summary>
    Public Property BsType As String
    Public Property BsTypeColUid As String
    Public Property BsEntryColUid As String
    Public Property BsLineColUid As String
    Public Property BatchLocationBS As BatchLocationBS
    Public Property BinLocationBS As BinLocationBS

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Leaves BsType, BsTypeColUid, BsEntryColUid and BsLineColUid as Nothing. The batch and bin
    ''' holders are classes stored by reference, so the caller's instances are shared with this
    ''' object.
    ''' </summary>
    Public Sub New(ByVal lsFatherFuid As String, ByVal lsMatrixUid As String, ByVal lsItemCodeColUid As String, ByVal lsItemVerColUid As String, ByVal lsLocCodeColUid As String, ByVal lsQuantityColUid As String, ByVal lsBinColUid As String, ByVal loBatchLocationBS As BatchLocationBS, ByVal loBinLocationBS As BinLocationBS)
        FatherFuid = lsFatherFuid
        MatrixUid = lsMatrixUid
        ItemCodeColUid = lsItemCodeColUid
        ItemVerColUid = lsItemVerColUid
        LocCodeColUid = lsLocCodeColUid
        QuantityColUid = lsQuantityColUid
        BinColUid = lsBinColUid
        BatchLocationBS = loBatchLocationBS
        BinLocationBS = loBinLocationBS
    End Sub
    ''' <summary>
    ''' Full form: the four extra BS arguments sit between the bin column id and the nested holders,
    ''' in the order type value, type column, entry column, line column.
    ''' </summary>
    Public Sub New(ByVal lsFatherFuid As String, ByVal lsMatrixUid As String, ByVal lsItemCodeColUid As String, ByVal lsItemVerColUid As String, ByVal lsLocCodeColUid As String, ByVal lsQuantityColUid As String, ByVal lsBinColUid As String, ByVal lsBsType As String, ByVal lsBsTypeColUid As String, ByVal lsBsEntryColUid As String, ByVal lsBsLineColUid As String, ByVal loBatchLocationBS As BatchLocationBS, ByVal loBinLocationBS As BinLocationBS)
        FatherFuid = lsFatherFuid
        MatrixUid = lsMatrixUid
        ItemCodeColUid = lsItemCodeColUid
        ItemVerColUid = lsItemVerColUid
        LocCodeColUid = lsLocCodeColUid
        QuantityColUid = lsQuantityColUid
        BinColUid = lsBinColUid
        BsType = lsBsType
        BsTypeColUid = lsBsTypeColUid
        BsEntryColUid = lsBsEntryColUid
        BsLineColUid = lsBsLineColUid
        BatchLocationBS = loBatchLocationBS
        BinLocationBS = loBinLocationBS
    End Sub
End Class
