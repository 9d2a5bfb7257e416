' Shared helper state for an SAP Business One add-on: it holds the UI application and DI company
' objects, checks for SQL views, functions and procedures, extracts embedded resources to the temp
' folder, manages logging settings, and creates the add-on's user tables and fields. Assigning
' SBOcomp sets IsB1HVersion, and SQL_ObjectExist uses that flag to choose between HANA and SQL
' Server catalog syntax. The shared constructor calls LoadSettings before any shared member is
' first used, and SBOcomp is still Nothing at that moment. So only registry values apply until
' LoadSettings is called again after the company is connected, which adds the per-user overrides
' from the log-parameter table.
Imports LorriNo.RequeteSQL
Imports LorriNo.Params
Imports ADODB
Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports LorriNo.Ressources


Partial Public Class SBOTools

#Region "Global Variables"
    Public Shared WithEvents SBOapp As SAPbouiCOM.Application
    ''' <summary>
    ''' The setter ignores Nothing, so once a company is set it can be replaced but never cleared.
    ''' Each assignment recomputes IsB1HVersion, which is True only for a HANA server.
    ''' </summary>
    Public Shared Property SBOcomp As SAPbobsCOM.Company
        Get
            Return _SboComp
        End Get
        Set(value As SAPbobsCOM.Company)
            If value IsNot Nothing Then
                _SboComp = value
                IsB1HVersion = _SboComp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
            End If
        End Set
    End Property
    Private Shared _SboComp As SAPbobsCOM.Company
    Public Shared IsB1HVersion As Boolean = False

    Public Shared SBOforms As SAPbouiCOM.Forms

    Private Const _K As String = "<KEY_PLACEHOLDER>"

    Public Shared LastErrorNum As Integer
    Public Shared LastErrorString As String
    Public Shared LastErrorSource As String

#End Region

#Region "Fonctions"
    ''' <summary>
    ''' The ADO connection and the schema it was opened for are Static, so they persist across
    ''' calls. On the first call _Schema is empty, so a connection is opened. A later call reopens
    ''' it only when SBOcomp.CompanyDB has changed. The function returns True when the query yields
    ''' at least one row.
    ''' </summary>
    Public Shared Function SQL_ObjectExist(pName As String, pType As Sql_Object_Type) As Boolean
        Static oRSet As ADODB.Connection = Nothing
        Static _Schema As String = ""
        Dim query As String

        ' On HANA the company database name doubles as the schema name used in the filter below.
        If _Schema = "" OrElse _Schema <> SBOcomp.CompanyDB Then
            oRSet = GetADOcnx()
            _Schema = SBOcomp.CompanyDB
        End If

        ' If pType matches none of the Select cases, no type filter is added, so any object with
        ' that name counts as existing.
        query = "select 1 from sys.objects"
        If IsB1HVersion Then
            ' Single quotes are doubled, so a name O'X is sent as 'O''X'.
            query += " where object_name = '" & Replace(pName, "'", "''") & "'" & _
                                    "  and Schema_Name='" & _Schema & "'" & _
                                    " "
            Select Case pType
                Case SBOTools.Sql_Object_Type.Vue
                    query += " and Object_type ='VIEW'"
                Case SBOTools.Sql_Object_Type.Fonction
                    query += " and Object_type ='FUNCTION' "
                Case SBOTools.Sql_Object_Type.Procedure
                    query += " and Object_type ='PROCEDURE' "
            End Select
        Else
            ' These are SQL Server sys.objects type codes: V is a view; IF, FN and TF are inline,
            ' scalar and table-valued functions; P is a stored procedure.
            query += " where name = '" & Replace(pName, "'", "''") & "'  "
            Select Case pType
                Case SBOTools.Sql_Object_Type.Vue
                    query += " and type ='V'"
                Case SBOTools.Sql_Object_Type.Fonction
                    query += " and type  in ('IF','FN','TF')"
                Case SBOTools.Sql_Object_Type.Procedure
                    query += " and type ='P' "
            End Select
        End If
        Return Not oRSet.Execute(query).EOF
    End Function

    ''' <summary>
    ''' The resource is extracted into the user's temp folder, and the function returns the expected
    ''' path without checking that the file exists.
    ''' </summary>
    Friend Shared Function GetEmbeddedFile(pFileName As String) As String
        Dim TempDir As String = My.Computer.FileSystem.SpecialDirectories.Temp
        ' The resource is looked up under the "LorriNo." prefix, and the returned path assumes
        ' extraction into the temp folder.
        ObsaTix.Objets.ExtractRessource("LorriNo." & pFileName, My.Computer.FileSystem.SpecialDirectories.Temp, New SBOTools().GetType())
        Return TempDir & "\" & pFileName
    End Function
#End Region

#Region "Log"

    ''' <summary>
    ''' The default log path is the temp folder plus the product name passed through CleanNomChamp,
    ''' with a .log extension. LoadSettings may override it.
    ''' </summary>
    Public Shared LogFile As String = System.Environment.GetEnvironmentVariable("temp") & "\" & ObsaTix.Objets.CleanNomChamp(My.Application.Info.ProductName) & ".log"
    Public Shared LogAutoType As EnumLogType = EnumLogType.LogError
    Public Shared LogInDB As Boolean = False
    Public Shared LogInFile As Boolean = True
    Public Shared LogLevel As Integer = 2

    Public Shared Sub LoadSettings(Optional ByVal AppName As String = "")

        If AppName = "" Then AppName = My.Application.Info.ProductName

        LogInFile = CBool(GetSetting(AppName, "Config", "LogInFile", LogInFile))
        LogInDB = CBool(GetSetting(AppName, "Config", "LogInDB", LogInDB))
        LogLevel = CInt(GetSetting(AppName, "Config", "LogLevel", LogLevel))
        LogAutoType = CType(GetSetting(AppName, "Config", "LogAutoType", LogAutoType), EnumLogType)
        LogFile = GetSetting(AppName, "Config", "LogFile", LogFile)

        If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
            Dim CurrentUser As String
            Dim CurrentHost As String
            Dim orec As SAPbobsCOM.Recordset
            orec = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            CurrentHost = System.Environment.MachineName
            CurrentUser = System.Environment.UserName
            ' The lookup runs from most to least specific: exact user and host, then the user on
            ' any host ('*'), then any user on this host, then any user on any host. The first
            ' query that returns a row wins.
            orec.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username"" ='" & ObsaTix.Objets.StrClean(CurrentUser) & "' and ""U_Hostname"" ='" & ObsaTix.Objets.StrClean(CurrentHost) & "'")
            If orec.EoF Then orec.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username""='" & ObsaTix.Objets.StrClean(CurrentUser) & "' and ""U_Hostname""='*'")
            If orec.EoF Then orec.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username""='*' and ""U_Hostname""='" & ObsaTix.Objets.StrClean(CurrentHost) & "'")
            If orec.EoF Then orec.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username""='*' and ""U_Hostname""='*'")

            If Not orec.EoF Then
                ' A "-" in a text column or -1 in a numeric column means "keep the registry
                ' value". For the two flags, "Y" gives True and any other value gives False.
                If orec.Fields.Item("U_LogInFile").Value <> "-" Then LogInFile = (orec.Fields.Item("U_LogInFile").Value = "Y")
                If orec.Fields.Item("U_LogInDB").Value <> "-" Then LogInDB = (orec.Fields.Item("U_LogInDB").Value = "Y")
                If orec.Fields.Item("U_LogLevel").Value <> -1 Then LogLevel = orec.Fields.Item("U_LogLevel").Value
                If orec.Fields.Item("U_LogAutoType").Value <> -1 Then LogAutoType = orec.Fields.Item("U_LogAutoType").Value
                If orec.Fields.Item("U_LogFile").Value.ToString <> "" Then LogFile = orec.Fields.Item("U_LogFile").Value
            End If
            ' The recordset is released explicitly because COM objects from the DI API are not
            ' freed promptly by the .NET garbage collector.
            Marshal.ReleaseComObject(orec)
        End If
        ' %temp% is expanded after both sources have been read, so either the registry or the
        ' table may store the token.
        LogFile = LogFile.Replace("%temp%", System.Environment.GetEnvironmentVariable("temp"))
    End Sub

    ''' <summary>
    ''' Settings are written only to the registry, never to the user table. The temp path is turned
    ''' back into %temp% so the stored value does not depend on the machine. For example,
    ''' &lt;temp&gt;\App.log is saved as %temp%\App.log.
    ''' </summary>
    Public Shared Sub SaveSettings(Optional ByVal AppName As String = "")

        If AppName = "" Then AppName = My.Application.Info.ProductName

        SaveSetting(AppName, "Config", "LogInFile", CStr(LogInFile))
        SaveSetting(AppName, "Config", "LogInDB", CStr(LogInDB))
        SaveSetting(AppName, "Config", "LogLevel", CStr(LogLevel))
        SaveSetting(AppName, "Config", "LogAutoType", CStr(LogAutoType))
        SaveSetting(AppName, "Config", "LogFile", LogFile.Replace(System.Environment.GetEnvironmentVariable("temp"), "%temp%"))
    End Sub
#End Region

#Region "Params"
    ''' <summary>
    ''' The table and both 250-character fields are created only when the table is missing. If the
    ''' table exists, its fields are not checked. The function returns False at the first Add that
    ''' fails, and the later steps are not attempted.
    ''' </summary>
    Public Shared Function InitIXVINOR_SBOTSQL() As Boolean
        Dim ret As Integer
        Dim oUserField As SAPbobsCOM.UserFieldsMD
        Dim oUserTable As SAPbobsCOM.UserTablesMD
        Dim TableName As String = "IXVINOR_SBOTSQL"

        If Not UDTExists(TableName) Then
            oUserTable = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = TableName
            oUserTable.TableDescription = "params SQL de IXVINOR_SBOTools"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUserTable.Add()
            Marshal.ReleaseComObject(oUserTable)
            If ret <> 0 Then Return False

            oUserField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = TableName
            oUserField.Name = "SQLLogin"
            oUserField.Description = "Login SQL"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.EditSize = 250
            ret = oUserField.Add()
            Marshal.ReleaseComObject(oUserField)
            If ret <> 0 Then Return False

            oUserField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = TableName
            oUserField.Name = "SQLPass"
            oUserField.Description = "Password SQL"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.EditSize = 250
            ret = oUserField.Add()
            Marshal.ReleaseComObject(oUserField)
            If ret <> 0 Then Return False
        End If
        ' The locals are dropped before GC.Collect so that any remaining COM wrappers can be
        ' finalized.
        oUserTable = Nothing
        oUserField = Nothing
        GC.Collect()
        Return True
    End Function

    ''' <summary>
    ''' The table and the field are checked separately, so a missing field is added even when the
    ''' table already exists. A failure throws with the DI error text. pmodif is only ever set to
    ''' True, so the caller's incoming value is kept when nothing is created.
    ''' </summary>
    Public Shared Sub CheckInstallSBOTParams(ByRef pmodif As Boolean)
        Dim ret As Integer
        Dim oUserField As SAPbobsCOM.UserFieldsMD

        If Not UDTExists("IXVINOR_SBOTPARAMS") Then
            Dim oUserTable As SAPbobsCOM.UserTablesMD = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "IXVINOR_SBOTPARAMS"
            oUserTable.TableDescription = "Paramètres IXVINOR_SBOTOOLS"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUserTable.Add()
            Marshal.ReleaseComObject(oUserTable)
            If ret <> 0 Then
                Throw New Exception("Impossible de créer la table 'IXVINOR_SBOTPARAMS' : " & SBOcomp.GetLastErrorDescription())
            End If
            pmodif = True
        End If

        If Not UDFExists("IXVINOR_SBOTPARAMS", "CORRDOC_EXCL") Then
            oUserField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_SBOTPARAMS"
            oUserField.Name = "CORRDOC_EXCL"
            oUserField.Description = "Excl. nom. corrigedoc"
            ' db_Memo gives an unbounded text field, so no EditSize is set.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ret = oUserField.Add()
            Marshal.ReleaseComObject(oUserField)
            If ret <> 0 Then
                Throw New Exception("Impossible de créer le champ 'CORRDOC_EXCL' pour la table 'IXVINOR_SBOTPARAMS' : " & SBOcomp.GetLastErrorDescription())
            End If
            pmodif = True
        End If
    End Sub
#End Region

#Region "Backup Links"
    Public Shared colBackupLinkServiceContract As New Collection
    Private Shared SAVcolBackupLinkServiceContract As New Collection
    Public Shared InTransaction As Boolean
    Public Shared oItemGroupsDeLink As Integer = 0
    Public Shared colBackupLinkCustomerEquipmentCard As New Collection
    Private Shared SAVcolBackupLinkCustomerEquipmentCard As New Collection
#End Region

#Region "LOG Object"
    Public Shared logs As New Collection
#End Region

#Region "Documents"
    ''' <summary>
    ''' These are the standard Business One header table names for purchasing documents: invoices,
    ''' credit memos, goods receipts, goods returns and orders.
    ''' </summary>
    Public Shared TablesDocsAchatsEntetes As String() = {"OPCH", "ORPC", "OPDN", "ORPD", "OPOR"}
    ''' <summary>
    ''' These are the standard Business One header table names for sales documents: invoices, credit
    ''' memos, deliveries, returns, orders and quotations.
    ''' </summary>
    Public Shared TablesDocsVentesEntetes As String() = {"OINV", "ORIN", "ODLN", "ORDN", "ORDR", "OQUT"}
#End Region

#Region "Recherche"
    Public Shared Recherche2SQL_DefaultAutoStartWith As Boolean = True
    Public Shared Recherche2SQL_DefaultAutoStrClean As Boolean = True
    Public Shared SQLSaveMode As enSQLSaveMode = enSQLSaveMode.Auto
#End Region

    ''' <summary>
    ''' The constructor runs once, before the first use of any shared member, and loads settings
    ''' under the product name.
    ''' </summary>
    Shared sub New()
        LoadSettings("")
    End Sub
End Class
