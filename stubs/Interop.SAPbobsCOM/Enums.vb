' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): the enumerations, with the members
' that the code names. Object types of business objects carry the object codes that the database
' keeps (ObjType, ONNM.ObjectCode); other numbers are this stand-in's own. DbValue gives the value a
' member is kept as in the database (and what ConvertEnumValueToValidValue gives).

Namespace SAPbobsCOM

    Public Enum BoObjectTypes
        oBusinessPartners = 2
        oQuotations = 23
        oCustomerEquipmentCards = 176
        oServiceContracts = 190
        BoRecordset = 1000
        BoBridge = 1001
        oUserTables = 1002
        oUserFields = 1003
        oUserKeys = 1004
        oUserPermissionTree = 1005
        oQueryCategories = 1006
        oUserQueries = 1007
        oFormattedSearches = 1008
    End Enum

    ''' <summary>
    ''' The library numbers these members differently and has more server types between them, such
    ''' as DB2 and Sybase. A raw number stored or compared against the library's enumeration
    ''' therefore does not match these values.
    ''' </summary>
    Public Enum BoDataServerTypes
        dst_MSSQL = 1
        dst_MSSQL2005 = 2
        dst_MSSQL2008 = 3
        dst_MSSQL2012 = 4
        dst_HANADB = 5
    End Enum

    Public Enum BoXmlExportTypes
        xet_ExportImportMode = 0
    End Enum

    Public Enum BoWfTransOpt
        wf_Commit = 0
        wf_RollBack = 1
    End Enum

    Public Enum BoYesNoEnum
        <DbValue("N")> tNO = 0
        <DbValue("Y")> tYES = 1
    End Enum

    Public Enum BoFieldTypes
        <DbValue("A")> db_Alpha = 0
        <DbValue("M")> db_Memo = 1
        <DbValue("N")> db_Numeric = 2
        <DbValue("D")> db_Date = 3
        <DbValue("B")> db_Float = 4
    End Enum

    Public Enum BoFldSubTypes
        <DbValue("")> st_None = 0
        <DbValue("?")> st_Address = 1
        <DbValue("Q")> st_Quantity = 2
        <DbValue("%")> st_Percentage = 3
        <DbValue("I")> st_Image = 4
        <DbValue("B")> st_Link = 5
        <DbValue("M")> st_Measurement = 6
        <DbValue("#")> st_Phone = 7
        <DbValue("P")> st_Price = 8
        <DbValue("T")> st_Time = 9
        <DbValue("R")> st_Rate = 10
        <DbValue("S")> st_Sum = 11
    End Enum

    Public Enum BoUTBTableType
        bott_NoObject = 0
    End Enum

    Public Enum BoCardTypes
        <DbValue("C")> cCustomer = 0
        <DbValue("S")> cSupplier = 1
        <DbValue("L")> cLid = 2
    End Enum

    Public Enum BoAddressType
        <DbValue("B")> bo_BillTo = 0
        <DbValue("S")> bo_ShipTo = 1
    End Enum

    Public Enum DiscountGroupBaseObjectEnum
        dgboItemGroups = 0
        dgboItemProperties = 1
        dgboManufacturer = 2
    End Enum

    Public Enum BoContractTypes
        <DbValue("C")> ct_Customer = 0
        <DbValue("I")> ct_ItemGroup = 1
        <DbValue("S")> ct_SerialNumber = 2
    End Enum

    ' Contract status, service type and time units: the stand-in's own members.
    Public Enum BoSvcContractStatus
        <DbValue("A")> scs_Approved = 0
        <DbValue("D")> scs_Draft = 1
        <DbValue("T")> scs_Terminated = 2
    End Enum

    Public Enum BoSvcContractTypes
        <DbValue("R")> sct_Regular = 0
        <DbValue("W")> sct_Warranty = 1
    End Enum

    Public Enum BoSvcTimeUnits
        <DbValue("H")> stu_Hours = 0
        <DbValue("D")> stu_Days = 1
    End Enum

    Public Enum BoDocumentSubType
        <DbValue("--")> bod_None = 0
    End Enum

    Public Enum BoDocWhsUpdateTypes
        dwh_No = 0
    End Enum

    Public Enum BoStatus
        <DbValue("O")> bost_Open = 0
        <DbValue("C")> bost_Close = 1
    End Enum

    Public Enum BoItemTreeTypes
        <DbValue("N")> iNotATree = 0
        <DbValue("S")> iSalesTree = 1
        <DbValue("I")> iIngredient = 2
    End Enum

    Public Enum BoUPTOptions
        bou_FullReadNone = 0
    End Enum

    Public Enum BoFormattedSearchActionEnum
        bofsaQuery = 2
    End Enum

    Public Enum BoPermission
        <DbValue("F")> boper_Full = 0
        <DbValue("R")> boper_ReadOnly = 1
        <DbValue("N")> boper_None = 2
    End Enum

    Public Enum BoMoneyPrecisionTypes
        mpt_Price = 0
    End Enum

    Public Enum ServiceTypes
        SeriesService = 0
    End Enum

    Public Enum SeriesServiceDataInterfaces
        ssdiSeries = 0
        ssdiDocumentTypeParams = 1
    End Enum

End Namespace
