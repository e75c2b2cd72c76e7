' Stand-in for SAP Business One's UI API (test double): the enumerations, with the SDK's member
' names and numeric values (SAP Business One SDK 10.0 help, "SAPbouiCOM~Enumerations~...").
Namespace SAPbouiCOM

    ''' <summary>Item, form data, right-click, menu and print event types.</summary>
    Public Enum BoEventTypes
        et_ALL_EVENTS = 0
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
        ' The documentation excerpt available here ends at et_FORM_UNLOAD; the values below follow
        ' the SDK's numbering as far as known and are at least distinct.
        et_FORM_ACTIVATE = 18
        et_FORM_DEACTIVATE = 19
        et_FORM_CLOSE = 20
        et_FORM_RESIZE = 21
        et_FORM_KEY_DOWN = 22
        et_FORM_MENU_HILIGHT = 23
        et_PRINT = 24
        et_PRINT_DATA = 25
        et_EDIT_REPORT = 26
        et_CHOOSE_FROM_LIST = 27
        et_RIGHT_CLICK = 28
        et_MENU_CLICK = 32
        et_FORM_DATA_ADD = 33
        et_FORM_DATA_UPDATE = 34
        et_FORM_DATA_DELETE = 35
        et_FORM_DATA_LOAD = 36
        et_PICKER_CLICKED = 37
        et_GRID_SORT = 38
        et_Drag = 39
        et_FORM_DRAW = 40
        et_UDO_FORM_BUILD = 41
        et_UDO_FORM_OPEN = 42
    End Enum

    ''' <summary>Application event types (Application.AppEvent).</summary>
    Public Enum BoAppEventTypes
        aet_ShutDown = 64
        aet_CompanyChanged = 65
        aet_LanguageChanged = 66
        aet_FontChanged = 129
    End Enum

    Public Enum BoFormItemTypes
        it_BUTTON = 4
        it_STATIC = 8
        it_EDIT = 16
        it_FOLDER = 99
        it_RECTANGLE = 100
        it_ACTIVE_X = 102
        it_PANE_COMBO_BOX = 104
        it_COMBO_BOX = 113
        it_LINKED_BUTTON = 116
        it_PICTURE = 117
        it_EXTEDIT = 118
        it_CHECK_BOX = 121
        it_OPTION_BUTTON = 122
        it_MATRIX = 127
        it_GRID = 128
        it_BUTTON_COMBO = 129
        it_WEB_BROWSER = 131
    End Enum

    Public Enum BoFormMode
        fm_FIND_MODE = 0
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
        fm_ADD_MODE = 3
        fm_VIEW_MODE = 4
        fm_PRINT_MODE = 5
        fm_ARCHIVE_MODE = 7
    End Enum

    ''' <summary>Mask values for Form.SupportedModes.</summary>
    Public Enum BoAutoFormMode
        afm_All = -1
        afm_Ok = 1
        afm_Add = 2
        afm_Find = 4
        afm_View = 8
    End Enum

    Public Enum BoCellClickType
        ct_Regular = 0
        ct_Double = 1
        ct_Linked = 2
        ct_Collapsed = 3
        ct_Right = 4
        ct_RightNoBlocking = 5
    End Enum

    Public Enum BoColumnSumType
        bst_None = 0
        bst_Manual = 1
        bst_Auto = 3
    End Enum

    Public Enum BoComboDisplayType
        cdt_Value = 0
        cdt_Description = 1
        cdt_both = 2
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
        cr_AND = 98
        cr_OR = 99
    End Enum

    ''' <summary>Types of objects made by Application.CreateObject.</summary>
    Public Enum BoCreatableObjectType
        cot_MenuCreationParams = 0
        cot_FormCreationParams = 1
        cot_Conditions = 2
        cot_ChooseFromListCreationParams = 3
        cot_WidgetRegParams = 4
        cot_WidgetCategoryRegParams = 5
    End Enum

    ''' <summary>Data types of user data sources.</summary>
    Public Enum BoDataType
        dt_LONG_NUMBER = 0
        dt_SHORT_NUMBER = 1
        dt_QUANTITY = 2
        dt_PRICE = 3
        dt_RATE = 4
        dt_MEASURE = 5
        dt_SUM = 6
        dt_PERCENT = 7
        dt_LONG_TEXT = 8
        dt_SHORT_TEXT = 9
        dt_DATE = 10
    End Enum

    ''' <summary>Field types of DataTable and DBDataSource fields.</summary>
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
        ' Not in the SDK 10 documentation's list; the library names it, so it gets a value of
        ' its own after the documented ones.
        ft_AutoNumeric = 13
    End Enum

    Public Enum BoGridColumnType
        gct_EditText = 16
        gct_ComboBox = 113
        gct_Picture = 117
        gct_CheckBox = 121
    End Enum

    ''' <summary>Target objects of a linked button (the business object type numbers).</summary>
    Public Enum BoLinkedObject
        lf_None = -1
        lf_UserDefinedObject = 0
        lf_GLAccounts = 1
        lf_BusinessPartner = 2
        lf_Items = 4
        ' The documentation excerpt available here is cut before the document entries; these
        ' take the documents' object type numbers, as the documented entries do.
        lf_Invoice = 13
        lf_InvoiceCreditMemo = 14
        lf_DeliveryNotes = 15
        lf_Order = 17
        lf_PurchaseInvoice = 18
        lf_PurchaseInvoiceCreditMemo = 19
        lf_Deposit = 25
        lf_JournalPosting = 30
        lf_RecurringTransactions = 34
        lf_PaymentTermsTypes = 40
        lf_SalesEmployee = 53
        lf_TransactionTemplates = 55
        lf_CheckForPayment = 57
        lf_LoadingFactors = 62
        lf_Warehouses = 64
        lf_ProductTree = 66
        lf_ImportFile = 69
        lf_DueDates = 71
        lf_PredatedDeposit = 76
        lf_BudgetSystem = 78
        lf_RunExternalsApplications = 86
        lf_UserDefaults = 93
        lf_SalesOpportunity = 97
        lf_FinancePeriod = 111
        lf_ConfirmationLevel = 120
        lf_ConfirmationTemplates = 121
        lf_SalesTaxAuthorities = 126
        lf_SalesTaxCodes = 128
    End Enum

    Public Enum BoMatrixSelect
        ms_None = 0
        ms_Auto = 1
        ms_Single = 2
        ms_NotSupported = 3
    End Enum

    Public Enum BoMatrixXmlSelect
        mxs_All = 0
        mxs_MetaData = 1
    End Enum

    ''' <summary>How long a status bar message stays (seconds).</summary>
    Public Enum BoMessageTime
        bmt_Short = 5
        bmt_Medium = 20
        bmt_Long = 50
    End Enum

    Public Enum BoOrderType
        ot_SelectionOrder = 0
        ot_RowOrder = 1
    End Enum

    Public Enum BoSearchKey
        psk_ByValue = 0
        psk_ByDescription = 1
        psk_Index = 2
    End Enum

    Public Enum BoStatusBarMessageType
        smt_None = -1
        smt_Warning = 1
        smt_Error = 2
        smt_Success = 3
    End Enum

    Public Enum BoMenuType
        mt_STRING = 1
        mt_POPUP = 2
        mt_SEPERATOR = 3
    End Enum

End Namespace
