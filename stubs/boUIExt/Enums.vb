' Stand-in for the host's UI API: the enumerations the add-on and this stand-in use.

Public Enum BoFormMode
    fm_FIND_MODE = 0
    fm_OK_MODE = 1
    fm_UPDATE_MODE = 2
    fm_ADD_MODE = 3
    fm_VIEW_MODE = 4
End Enum

Public Enum BoEventTypes
    et_ITEM_PRESSED = 1
    et_KEY_DOWN = 2
    et_COMBO_SELECT = 5
    et_CLICK = 6
    et_DOUBLE_CLICK = 7
    et_VALIDATE = 10
    et_CHOOSE_FROM_LIST = 27
End Enum

Public Enum BoModifiersType
    mt_None = 0
    mt_SHIFT = 1
    mt_CTRL = 2
End Enum

Public Enum BoModifiersEnum
    mt_None = 0
    mt_SHIFT = 1
    mt_CTRL = 2
End Enum

Public Enum BoCreatableObjectType
    cot_FormCreationParams = 0
End Enum

Public Enum BoParamPermission
    bpp_Modifiable = 0
    cpp_READ_WRITE = 1
End Enum

Public Enum BoMessageTime
    bmt_Short = 0
    bmt_Medium = 1
End Enum

Public Enum BoStatusBarMessageType
    smt_Error = 0
    smt_Warning = 1
    smt_Success = 2
End Enum

Public Enum BoDataBindType
    dbs_None = 0
    dbs_DataTable = 1
    dbs_DBDataSource = 2
    dbs_UserDataSource = 3
End Enum

Public Enum BoMatrixSelect
    ms_Single = 1
    ms_Auto = 2
End Enum

Public Enum BoColumnSumType
    st_None = 0
    st_Sum = 1
    bst_Auto = 2
End Enum

Public Enum BoOrderType
    ot_RowOrder = 0
    ot_SelectionOrder = 1
End Enum

Public Enum BoAutoManagedAttr
    ama_Editable = 0
    ama_Enable = 1
End Enum

Public Enum BoModeVisualBehavior
    mvb_False = 0
    mvb_True = 1
End Enum

''' <summary>Bit flags: modes are summed; -1 stands for every mode.</summary>
Public Enum BoAutoFormMode
    ''' <summary>
    ''' Unlike the real enumeration, which names the sum of every mode afm_All, this stub has no
    ''' member for -1, so that value has no name here.
    ''' </summary>
    afm_Ok = 1
    afm_Add = 2
    afm_Find = 4
    afm_View = 8
End Enum

Public Enum BoCellClickType
    ct_Regular = 0
End Enum

Public Enum BoSearchKey
    psk_Index = 0
    psk_ByValue = 1
End Enum

Public Enum BoDataTableXmlSelect
    dxs_All = 0
End Enum

Public Enum BoObjectType
    NONE = 0
    UDO = 1
End Enum
