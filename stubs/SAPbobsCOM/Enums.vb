' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): the enumerations the library uses,
' with the SDK's names and numeric values (SAP Business One SDK 10.0 help, "Enumerations").
' Where the help gave no value, the comment on the member says the value was picked here.
Namespace SAPbobsCOM

    ''' <summary>Object types of Company.GetBusinessObject; each value is also the object's ID (ObjType).</summary>
    Public Enum BoObjectTypes
        oChartOfAccounts = 1
        oBusinessPartners = 2
        oItems = 4
        oPriceLists = 6
        oSpecialPrices = 7
        oUsers = 12
        oInvoices = 13
        oCreditNotes = 14
        oDeliveryNotes = 15
        oReturns = 16
        oOrders = 17
        oPurchaseInvoices = 18
        oPurchaseCreditNotes = 19
        oPurchaseDeliveryNotes = 20
        oPurchaseReturns = 21
        oPurchaseOrders = 22
        oQuotations = 23
        oJournalEntries = 30
        oContacts = 33
        oBankPages = 42
        oInventoryGenEntry = 59
        oInventoryGenExit = 60
        oWarehouses = 64
        oStockTransfer = 67
        ' The values below are the objects' IDs (OSCN 73, ODRF 112, CUFD 152, OUTB 153, OUDO 206,
        ' OUPT 214) and the SDK's raw-access objects (300, 305); the help pages at hand cut the
        ' enumeration off before them, so they were not checked against it.
        oAlternateCatNum = 73
        oDrafts = 112
        oUserFields = 152
        oUserTables = 153
        oUserObjectsMD = 206
        oUserPermissionTree = 214
        BoRecordset = 300
        oRecordSet = 300
        BoBridge = 305
        oBridge = 305
    End Enum

    Public Enum BoYesNoEnum
        tNO = 0
        tYES = 1
    End Enum

    Public Enum BoDataServerTypes
        dst_MSSQL = 1
        dst_DB_2 = 2
        dst_SYBASE = 3
        dst_MSSQL2005 = 4
        dst_MAXDB = 5
        dst_MSSQL2008 = 6
        dst_MSSQL2012 = 7
        dst_MSSQL2014 = 8
        dst_HANADB = 9
        dst_MSSQL2016 = 10
        dst_MSSQL2017 = 11
        dst_MSSQL2019 = 15
        dst_MSSQL2022 = 17
    End Enum

    Public Enum BoWfTransOpt
        wf_Commit = 0
        wf_RollBack = 1
    End Enum

    ''' <summary>Types of database fields (Recordset fields, user-defined fields).</summary>
    Public Enum BoFieldTypes
        db_Alpha = 0
        db_Memo = 1
        db_Numeric = 2
        db_Date = 3
        db_Float = 4
    End Enum

    Public Enum BoFldSubTypes
        st_None = 0
        st_Phone = 35
        st_Percentage = 37
        st_Address = 63
        st_Link = 66
        st_Checkbox = 67
        st_Image = 73
        st_Measurement = 77
        st_Price = 80
        st_Quantity = 81
        st_Rate = 82
        st_Sum = 83
        st_Time = 84
    End Enum

    Public Enum BoDateTemplate
        dt_DDMMYY = 0
        dt_DDMMCCYY = 1
        dt_MMDDYY = 2
        dt_MMDDCCYY = 3
        dt_CCYYMMDD = 4
        dt_DDMonthYYYY = 5
        dt_YYMMDD = 6
    End Enum

    Public Enum BoCardTypes
        cCustomer = 0
        cSupplier = 1
        cLid = 2
    End Enum

    Public Enum BoVatStatus
        vExempted = 0
        vLiable = 1
        vEC = 2
    End Enum

    Public Enum BoAddressType
        bo_ShipTo = 0
        bo_BillTo = 1
    End Enum

    Public Enum BoActivities
        cn_Conversation = 0
        cn_Meeting = 1
        cn_Task = 2
        cn_Other = 3
        cn_Note = 4
        cn_Campaign = 5
    End Enum

    Public Enum BoItemTreeTypes
        iNotATree = 0
        iAssemblyTree = 1
        iSalesTree = 2
        iProductionTree = 3
        iTemplateTree = 4
        iIngredient = 5
    End Enum

    ''' <summary>Values picked here (glm_WH, glm_ItemClass, glm_ItemLevel in that order): not found in the help.</summary>
    Public Enum BoGLMethods
        glm_WH = 0
        glm_ItemClass = 1
        glm_ItemLevel = 2
    End Enum

    Public Enum BoManageMethod
        bomm_OnEveryTransaction = 0
        bomm_OnReleaseOnly = 1
    End Enum

    Public Enum BoAccountTypes
        at_Revenues = 0
        at_Expenses = 1
        at_Other = 2
    End Enum

    Public Enum BoQueryConditions
        bqc_Equal = 0
        bqc_NotEqual = 1
        bqc_Like = 2
    End Enum

    ''' <summary>Values picked here (open 0, closed 1, paid 2, delivered 3): not found in the help.</summary>
    Public Enum BoStatus
        bost_Open = 0
        bost_Close = 1
        bost_Paid = 2
        bost_Delivered = 3
    End Enum

    Public Enum BoDocumentTypes
        dDocument_Items = 0
        dDocument_Service = 1
    End Enum

    Public Enum BoDocLineType
        dlt_Regular = 0
        dlt_Alternative = 1
    End Enum

    Public Enum BoUTBTableType
        bott_NoObject = 0
        bott_MasterData = 1
        bott_MasterDataLines = 2
        bott_Document = 3
        bott_DocumentLines = 4
        bott_NoObjectAutoIncrement = 5
    End Enum

    Public Enum BoUDOObjType
        boud_MasterData = 1
        boud_Document = 3
    End Enum

    Public Enum BoUPTOptions
        bou_FullReadNone = 0
        bou_FullNone = 1
    End Enum

    Public Enum ServiceTypes
        MessagesService = 81
    End Enum

    ''' <summary>Only the blob interfaces (for the project's Crystal layout export, CR/ExportCRHelper).</summary>
    Public Enum CompanyServiceDataInterfaces
        csdiBlob = 7
        csdiBlobParams = 8
    End Enum

    Public Enum MessagesServiceDataInterfaces
        msdiMessage = 0
        msdiMessageHeader = 1
        msdiMessageHeaders = 2
    End Enum

End Namespace
