' Stand-in for the enumerations of SAP Business One's DI API (SAPbobsCOM) that the project's files name.
Namespace SAPbobsCOM
    ''' <summary>
    ''' Enumerations that the program's DI API calls name, each member fixed to an integer code;
    ''' BoRecordset and oRecordset share the value 300, so GetBusinessObject gets the same object
    ''' type from either name.
    ''' </summary>
    Public Enum BoObjectTypes
        oBusinessPartners = 2
        oSpecialPrices = 7
        oItems = 4
        oInvoices = 13
        oDeliveryNotes = 15
        oOrders = 17
        oPurchaseInvoices = 18
        oPurchaseDeliveryNotes = 20
        oPurchaseOrders = 22
        oQuotations = 23
        oWarehouses = 64
        oDrafts = 112
        oUserFields = 152
        oUserTables = 153
        oUserKeys = 155
        oMultiLanguageTranslations = 231
        BoRecordset = 300
        oRecordset = 300
        BoBridge = 305
        oPurchaseQuotations = 540000006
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
    End Enum

    Public Enum BoWfTransOpt
        wf_Commit = 0
        wf_RollBack = 1
    End Enum

    Public Enum BoYesNoEnum
        tNO = 0
        tYES = 1
    End Enum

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
        st_Address = 43
        st_Link = 66
        st_Image = 73
        st_Measurement = 77
        st_Price = 80
        st_Quantity = 81
        st_Rate = 82
        st_Sum = 83
        st_Time = 84
    End Enum

    Public Enum BoUTBTableType
        bott_NoObject = 0
        bott_MasterData = 1
        bott_MasterDataLines = 2
        bott_Document = 3
        bott_DocumentLines = 4
        bott_NoObjectAutoIncrement = 5
    End Enum

    Public Enum BoStatus
        bost_Open = 0
        bost_Close = 1
    End Enum

    Public Enum BoDocSpecialLineType
        dslt_Text = 0
        dslt_Subtotal = 1
    End Enum

    Public Enum BoDocLineType
        dlt_Regular = 0
        dlt_Alternative = 1
    End Enum

    Public Enum BoXmlExportTypes
        xet_AllNodes = 0
        xet_ValidNodesOnly = 1
        xet_NodesAsProperties = 2
        xet_ExportImportMode = 3
    End Enum

    Public Enum BoAddressType
        bo_ShipTo = 0
        bo_BillTo = 1
    End Enum
End Namespace
