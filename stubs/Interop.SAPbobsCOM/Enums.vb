' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): the enumerations, with the values
' that the code names. Object types of business objects carry the object codes that the database
' tables use (ObjType, ONNM.ObjectCode); the others are this stand-in's own.

Namespace SAPbobsCOM

    Public Enum BoObjectTypes
        BoRecordset = 300
    End Enum

    Public Enum BoDataServerTypes
        dst_MSSQL = 1
        dst_MSSQL2005 = 4
        dst_MSSQL2008 = 6
        dst_MSSQL2012 = 7
        dst_HANADB = 9
    End Enum

    Public Enum BoXmlExportTypes
        xet_ExportImportMode = 3
    End Enum

    Public Enum BoWfTransOpt
        wf_Commit = 0
        wf_RollBack = 1
    End Enum

    Public Enum BoFieldTypes
        db_Alpha = 0
        db_Memo = 1
        db_Numeric = 2
        db_Date = 3
        db_Float = 4
    End Enum

End Namespace
