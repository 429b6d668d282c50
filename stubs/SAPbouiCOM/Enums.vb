' Stand-in for the SAP Business One client's UI API (SAPbouiCOM): the enumerations the add-on names.
Namespace SAPbouiCOM

    Public Enum BoEventTypes
        et_ALL_EVENTS = -1
        et_ITEM_PRESSED = 1
        et_KEY_DOWN = 2
        et_GOT_FOCUS = 3
        et_LOST_FOCUS = 4
        et_COMBO_SELECT = 5
        et_CLICK = 6
        et_DOUBLE_CLICK = 7
        et_MATRIX_LINK_PRESSED = 8
        et_VALIDATE = 10
        et_FORM_LOAD = 16
        et_FORM_UNLOAD = 17
        et_FORM_ACTIVATE = 18
        et_FORM_CLOSE = 20
        et_FORM_RESIZE = 21
        et_CHOOSE_FROM_LIST = 27
        et_RIGHT_CLICK = 28
        et_MENU_CLICK = 32
        et_FORM_DATA_ADD = 33
        et_FORM_DATA_UPDATE = 34
        et_FORM_DATA_LOAD = 36
        et_PRINT = 24
        et_PRINT_DATA = 25
    End Enum

    Public Enum BoAppEventTypes
        aet_ShutDown = 1
        aet_CompanyChanged = 2
        aet_LanguageChanged = 3
        aet_ServerTerminition = 4
        aet_FontChanged = 5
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
        it_BUTTON_COMBO = 130
    End Enum

    Public Enum BoDataType
        dt_LONG_NUMBER = 1
        dt_SHORT_NUMBER = 2
        dt_QUANTITY = 3
        dt_PRICE = 4
        dt_RATE = 5
        dt_MEASURE = 6
        dt_SUM = 7
        dt_PERCENT = 8
        dt_LONG_TEXT = 9
        dt_SHORT_TEXT = 10
        dt_DATE = 11
    End Enum

    Public Enum BoMenuType
        mt_STRING = 1
        mt_POPUP = 2
        mt_SEPERATOR = 3
    End Enum

    Public Enum BoCreatableObjectType
        cot_MenuCreationParams = 1
        cot_ChooseFromListCreationParams = 2
        cot_FormCreationParams = 3
        cot_Conditions = 4
    End Enum

    Public Enum BoStatusBarMessageType
        smt_None = 0
        smt_Warning = 1
        smt_Error = 2
        smt_Success = 3
    End Enum

    Public Enum BoMessageTime
        bmt_Short = 0
        bmt_Medium = 1
        bmt_Long = 2
    End Enum

    Public Enum BoSearchKey
        psk_Index = 0
        psk_ByValue = 1
        psk_ByDescription = 2
    End Enum

    Public Enum BoCellClickType
        ct_Regular = 1
        ct_Collapsed = 2
        ct_Linked = 3
    End Enum

    Public Enum BoWindowsMessageType
        bo_WM_TIMER = 1
        bmt_General = 2
    End Enum

    Public Enum BoConditionOperation
        co_NONE = 0
        co_EQUAL = 1
        co_GRATER_THAN = 2
        co_LESS_THAN = 3
        co_START = 4
        co_CONTAIN = 5
        co_NOT_EQUAL = 6
    End Enum

    Public Enum BoConditionRelationship
        cr_NONE = 0
        cr_AND = 1
        cr_OR = 2
    End Enum

    Public Enum BoTextStyle
        ts_PLAIN = 0
        ts_BOLD = 1
        ts_ITALIC = 2
        ts_UNDERLINE = 4
    End Enum

    Public Enum BoMatrixSelect
        ms_None = 0
        ms_Single = 1
        ms_Auto = 2
    End Enum

    Public Enum BoFormStateEnum
        fs_Minimized = 1
        fs_Maximized = 2
        fs_Restore = 3
    End Enum

    Public Enum BoFormMode
        fm_FIND_MODE = 0
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
        fm_ADD_MODE = 3
        fm_VIEW_MODE = 4
    End Enum

    Public Enum BoFormBorderStyle
        fbs_Fixed = 0
        fbs_Sizable = 1
        fbs_FixedNoTitle = 2
        fbs_Floating = 3
        fbs_Modal = 4
    End Enum

    ''' <summary>
    ''' Only four linked objects are named here. The UI API's BoLinkedObject has many more, such as
    ''' the document types.
    ''' </summary>
    Public Enum BoLinkedObject
        lf_None = -1
        lf_GLAccounts = 1
        lf_BusinessPartner = 2
        lf_Items = 4
    End Enum

    Public Enum BoFormObjectEnum
        fo_None = 0
    End Enum

    Public Enum BoAutoFormMode
        afm_All = 0
    End Enum

    Public Enum BoModeVisualBehavior
        mvb_Default = 0
    End Enum

    Public Enum BoFormSizeableItemMode
        fsi_None = 0
    End Enum

End Namespace
