' Stand-in for the ERP client's UI API (the COM library SAPbouiCOM): the enumerations the add-on uses.
' Numbers follow the callers where they use raw numbers (form modes, SupportedModes flags, item types of the layout XML).
Public Enum BoFormMode
    fm_FIND_MODE = 0
    fm_OK_MODE = 1
    fm_UPDATE_MODE = 2
    fm_ADD_MODE = 3
    fm_VIEW_MODE = 4
End Enum

'Form.SupportedModes flags: 1 + 2 + 4 + 8 = 15 (ok, add, find, view), -1 all
Public Enum BoAutoFormMode
    afm_All = -1
    afm_Ok = 1
    afm_Add = 2
    afm_Find = 4
    afm_View = 8
    afm_Update = 16
End Enum

Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_FOLDER = 99
    it_RECTANGLE = 100
    it_COMBO_BOX = 113
    it_LINKED_BUTTON = 116
    it_PICTURE = 117
    it_EXTEDIT = 118
    it_CHECK_BOX = 121
    it_OPTION_BUTTON = 122
    it_MATRIX = 127
    it_GRID = 128
    it_BUTTON_COMBO = 129
End Enum

Public Enum BoEventTypes
    et_ITEM_PRESSED = 1
    et_KEY_DOWN
    et_GOT_FOCUS
    et_LOST_FOCUS
    et_COMBO_SELECT
    et_CLICK
    et_DOUBLE_CLICK
    et_MATRIX_LINK_PRESSED
    et_MATRIX_COLLAPSE_PRESSED
    et_VALIDATE
    et_FORM_LOAD
    et_FORM_UNLOAD
    et_FORM_ACTIVATE
    et_FORM_DEACTIVATE
    et_FORM_CLOSE
    et_FORM_RESIZE
    et_CHOOSE_FROM_LIST
    et_RIGHT_CLICK
    et_FORM_DATA_ADD
    et_FORM_DATA_UPDATE
    et_FORM_DATA_DELETE
    et_FORM_DATA_LOAD
    et_Drag
End Enum

Public Enum BoAppEventTypes
    aet_ShutDown = 1
    aet_CompanyChanged
    aet_LanguageChanged
    aet_ServerTerminition
End Enum

Public Enum BoMessageTime
    bmt_Short
    bmt_Medium
    bmt_Long
End Enum

Public Enum BoStatusBarMessageType
    smt_None
    smt_Warning
    smt_Error
    smt_Success
End Enum

Public Enum BoCellClickType
    ct_Regular
End Enum

Public Enum BoSearchKey
    psk_Index
    psk_ByValue
    psk_ByDescription
End Enum

Public Enum BoOrderType
    ot_RowOrder
    ot_SelectionOrder
End Enum

Public Enum BoMatrixSelect
    ms_None
    ms_Single
    ms_Auto
End Enum

Public Enum BoGridColumnType
    gct_EditText
    gct_CheckBox
End Enum

Public Enum BoColumnSumType
    bst_None
    bst_Auto
End Enum

Public Enum BoExpandType
    et_ValueOnly
    et_DescriptionOnly
End Enum

Public Enum BoConditionOperation
    co_NONE
    co_EQUAL
End Enum

Public Enum BoConditionRelationship
    cr_NONE
    cr_AND
    cr_OR
End Enum

Public Enum BoCreatableObjectType
    cot_MenuCreationParams
End Enum

'user data source types (the layout XML gives them as numbers)
Public Enum BoDataType
    dt_SHORT_TEXT = 9
    dt_DATE = 10
End Enum

'data table column types (the layout XML gives them as numbers: 1 = text)
Public Enum BoFieldsType
    ft_AlphaNumeric = 1
    ft_Integer
    ft_Text
    ft_Date
    ft_Float
End Enum

Public Enum BoFontStyle
    fs_Plain = 0
    fs_Bold = 1
End Enum

Public Enum BoMenuType
    mt_STRING
    mt_POPUP
End Enum

Public Enum BoModeVisualBehavior
    mvb_False
    mvb_True
End Enum

Public Enum BoAutoManagedAttr
    ama_Editable
End Enum

Public Enum BoWindowsMessageType
    bo_WM_TIMER
End Enum

'the client's document forms, numbered as the object types the callers pass beside them
Public Enum BoFormObjectEnum
    fo_DeliveryNotes = 15
    fo_DeliveryNotesReturns = 16
    fo_GoodsReturns = 21
    fo_GoodsReceipt = 59
    fo_GoodsIssue = 60
    fo_StockTransfers = 67
End Enum
