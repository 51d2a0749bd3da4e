' Stand-in for the enumerations of the SAP Business One client's UI API (SAPbouiCOM) that the project's files name.
Namespace SAPbouiCOM
    ''' <summary>
    ''' Only the event types listed here exist in this stub; the UI API's BoEventTypes has more,
    ''' such as et_PRINT.
    ''' </summary>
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
        et_MATRIX_COLLAPSE_PRESSED = 9
        et_VALIDATE = 10
        et_MATRIX_LOAD = 11
        et_DATASOURCE_LOAD = 12
        et_FORM_LOAD = 16
        et_FORM_UNLOAD = 17
        et_FORM_ACTIVATE = 18
        et_FORM_DEACTIVATE = 19
        et_FORM_CLOSE = 20
        et_FORM_RESIZE = 21
        et_FORM_KEY_DOWN = 22
        et_FORM_MENU_HILIGHT = 23
        et_CHOOSE_FROM_LIST = 27
        et_RIGHT_CLICK = 28
        et_MENU_CLICK = 32
        et_FORM_DATA_ADD = 33
        et_FORM_DATA_UPDATE = 34
        et_FORM_DATA_DELETE = 35
        et_FORM_DATA_LOAD = 36
        et_GRID_SORT = 38
    End Enum

    Public Enum BoAppEventTypes
        aet_ShutDown = 1
        aet_CompanyChanged = 2
        aet_LanguageChanged = 3
        aet_ServerTerminition = 4
        aet_FontChanged = 5
    End Enum

    Public Enum BoMessageTime
        bmt_Short = 0
        bmt_Medium = 1
        bmt_Long = 2
    End Enum

    Public Enum BoStatusBarMessageType
        smt_None = 0
        smt_Warning = 1
        smt_Error = 2
        smt_Success = 3
    End Enum

    Public Enum BoOrderType
        ot_SelectionOrder = 0
        ot_RowOrder = 1
    End Enum

    Public Enum BoFormMode
        fm_FIND_MODE = 0
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
        fm_ADD_MODE = 3
        fm_VIEW_MODE = 4
        fm_PRINT_MODE = 5
        fm_EDIT_MODE = 6
    End Enum

    Public Enum BoAutoFormMode
        afm_All = -1
        afm_Ok = 1
        afm_Add = 2
        afm_Find = 4
        afm_View = 8
    End Enum

    Public Enum BoMenuType
        mt_STRING = 1
        mt_POPUP = 2
        mt_SEPERATOR = 3
    End Enum

    Public Enum BoCellClickType
        ct_Regular = 0
        ct_Double = 1
        ct_Collapsed = 2
        ct_Linked = 3
    End Enum

    ''' <summary>Data types of user data sources and DataTable columns (the numbers used in .srf files).</summary>
    Public Enum BoDataType
        dt_SHORT_NUMBER = 1
        dt_LONG_NUMBER = 2
        dt_QUANTITY = 3
        dt_PRICE = 4
        dt_RATE = 5
        dt_MEASURE = 6
        dt_SUM = 7
        dt_PERCENT = 8
        dt_SHORT_TEXT = 9
        dt_DATE = 10
        dt_LONG_TEXT = 11
    End Enum

    ''' <summary>Item types (the numbers used in .srf files).</summary>
    Public Enum BoFormItemTypes
        ''' <summary>
        ''' This stub lists only some item types; the UI API's BoFormItemTypes also has others, such
        ''' as it_ACTIVE_X, which cannot be named here.
        ''' </summary>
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

    Public Enum BoGridColumnType
        gct_EditText = 16
        gct_ComboBox = 113
        gct_CheckBox = 121
    End Enum

    Public Enum BoFieldsType
        ft_NotDefined = 0
        ft_AlphaNumeric = 1
        ft_Integer = 2
        ft_Text = 3
        ft_Date = 4
        ft_Float = 5
        ft_ShortNumber = 6
        ft_Quantity = 7
        ft_Price = 8
        ft_Rate = 9
        ft_Measure = 10
        ft_Sum = 11
        ft_Percent = 12
    End Enum

    Public Enum BoComboDisplayType
        cdt_Value = 0
        cdt_Description = 1
        cdt_both = 2
    End Enum

    Public Enum BoExpandType
        et_ValueOnly = 0
        et_DescriptionOnly = 1
        et_ValueDescription = 2
    End Enum

    Public Enum BoConditionOperation
        co_NONE = 0
        co_EQUAL = 1
        co_GRATER_THAN = 2
        co_LESS_THAN = 3
        co_GRATER_EQUAL = 4
        co_LESS_EQUAL = 5
        co_NOT_EQUAL = 6
        co_CONTAIN = 7
        co_NOT_CONTAIN = 8
        co_START = 9
        co_END = 10
        co_BETWEEN = 11
        co_NOT_BETWEEN = 12
        co_IS_NULL = 13
        co_NOT_NULL = 14
    End Enum

    Public Enum BoConditionRelationship
        cr_NONE = 0
        cr_AND = 1
        cr_OR = 2
    End Enum

    Public Enum BoCreatableObjectType
        cot_FormCreationParams = 0
        cot_Conditions = 1
        cot_ChooseFromListCreationParams = 2
        cot_MenuCreationParams = 3
    End Enum

    Public Enum BoSearchKey
        psk_Index = 0
        psk_ByValue = 1
        psk_ByDescription = 2
    End Enum

    Public Enum BoMatrixSelect
        ms_None = 0
        ms_Single = 1
        ms_Auto = 2
        ms_NotSupported = 3
    End Enum

    ''' <summary>
    ''' This stub has just these two linked objects; the UI API's BoLinkedObject names many more
    ''' business objects, such as documents.
    ''' </summary>
    Public Enum BoLinkedObject
        lf_BusinessPartner = 2
        lf_Items = 4
    End Enum
End Namespace
