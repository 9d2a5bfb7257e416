' Works out the SQL credentials for the company database and builds connections from them.
' SQLLogin and SQLPassword read and write the credentials in the store set by the shared
' SQLSaveMode. That store is the global registry, the local registry or a user table, and Auto
' mode tries each of them in turn. GetConnectionString fills a template from the SBOcomp company
' object and these properties, and prompts through AskSqlCon when no login is stored or the caller
' asks for it. The three connection getters open an ADO, SqlClient or OleDb connection; on failure
' they retry with SQLSaveMode switched for a while, then restore it. A second part keeps
' reading-connection settings for each application in their own user table and edits them through
' frmReadingParams.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports ObsaTix
Imports SAPbobsCOM

Partial Public Class SBOTools

    ''' <summary>
    ''' Login text read from or written to the store chosen by SQLSaveMode; both registry stores use
    ''' the product name, section "AuthSQL" and key "User", and the table store uses column
    ''' U_SQLLogin.
    ''' </summary>
    Public Shared Property SQLLogin() As String
        Get
            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    Return Objets.GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "", Nothing)
                Case enSQLSaveMode.Local_Registre
                    Return Objets.LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "")
                Case enSQLSaveMode.Database
                    ' The query has no filter, so the result is only unambiguous because the
                    ' setter keeps the table to a single row.
                    Return GetSelect("SELECT ""U_SQLLogin"" FROM ""@IXVINOR_SBOTSQL""")
                Case Else
                    ' Auto, and any other mode, falls back in order: local registry, then global
                    ' registry, then the user table. The table is only created and queried when
                    ' both registry values are empty and the company is connected. Example: local
                    ' empty and global "sa" returns "sa" without touching the database.
                    Dim sRes As String = Objets.LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "")
                    If sRes = "" Then
                        sRes = Objets.GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "", Nothing)
                    End If
                    If sRes = "" AndAlso SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        If Not InitIXVINOR_SBOTSQL() Then
                            ' Failure to create the table is shown to the operator but is not
                            ' fatal; the query below still runs.
                            MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
                        End If
                        sRes = GetSelect("SELECT ""U_SQLLogin"" FROM ""@IXVINOR_SBOTSQL""")
                    End If
                    Return sRes
            End Select

        End Get
        Set(ByVal value As String)
            ' Writes go to one store only; in Auto mode the registry is written only when the
            ' company is not connected.
            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    Objets.GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", value, Nothing)
                Case enSQLSaveMode.Local_Registre
                    Objets.LocalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", value)
                Case enSQLSaveMode.Database, enSQLSaveMode.Auto
                    If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        If Not InitIXVINOR_SBOTSQL() Then
                            MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
                        End If
                        ' The row count decides between INSERT and UPDATE, so this code creates at
                        ' most one row, with Code '1'. The UPDATE has no WHERE clause and sets
                        ' every row.
                        If CDbl(GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_SBOTSQL""")) < 1 Then
                            ' An inserted row fills only U_SQLLogin; a later SQLPassword set
                            ' updates that same row.
                            SQLExec("INSERT INTO ""@IXVINOR_SBOTSQL"" (""Code"", ""Name"", ""U_SQLLogin"") VALUES ('1','1','" & Objets.StrClean(value) & "')")
                        Else
                            SQLExec("UPDATE ""@IXVINOR_SBOTSQL"" SET ""U_SQLLogin""='" & Objets.StrClean(value) & "'")
                        End If

                    Else
                        ' Without a connected company, Database and Auto modes write to the global
                        ' registry instead, so the value is still saved.
                        Objets.GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", value, Nothing)
                    End If

            End Select
        End Set
    End Property
    ''' <summary>
    ''' Password stored encrypted with StrCrypt and decrypted on read. The key depends on where the
    ''' value is kept: registry values use MD5 of the product name plus a fixed suffix, and table
    ''' values use MD5 of _K.
    ''' </summary>
    Public Shared Property SQLPassword() As String
        Get
            ' Default key for the registry stores; it is replaced below whenever the value comes
            ' from the table.
            Dim sKey As Object = Objets.MD5(My.Application.Info.ProductName & "K¨.", False)
            Dim sCrpt As String
            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    sCrpt = Objets.GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "", Nothing)
                Case enSQLSaveMode.Local_Registre
                    sCrpt = Objets.LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "")
                Case enSQLSaveMode.Database
                    sCrpt = GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL""")
                    sKey = Objets.MD5(_K, False)
                Case Else
                    sCrpt = Objets.LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "")
                    If sCrpt = "" Then
                        sCrpt = Objets.GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "", Nothing)
                    End If
                    If sCrpt = "" AndAlso SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        If Not InitIXVINOR_SBOTSQL() Then
                            MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
                        End If
                        sCrpt = GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL""")
                        ' The key is switched only when the table was read, so in Auto mode a
                        ' password found in either registry is still decrypted with the
                        ' product-name key.
                        sKey = Objets.MD5(_K, False)
                    End If

            End Select
            ' Any decryption failure, such as a value encrypted with the other key, yields an
            ' empty password instead of an exception.
            Try
                Return Objets.StrDecrypt(sCrpt, CType(sKey, String), False)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            ' The key choice must match the getter: product-name key for registry writes, MD5 of
            ' _K for the table. Otherwise a later read fails to decrypt and returns "".
            Dim sKey As Object = Objets.MD5(My.Application.Info.ProductName & "K¨.", False)
            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    Objets.GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", Objets.StrCrypt(value, CType(sKey, String)), Nothing)
                Case enSQLSaveMode.Local_Registre
                    Objets.LocalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", Objets.StrCrypt(value, CType(sKey, String)))
                Case enSQLSaveMode.Database, enSQLSaveMode.Auto
                    If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        If Not InitIXVINOR_SBOTSQL() Then
                            MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
                        End If
                        If CDbl(GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_SBOTSQL""")) < 1 Then
                            ' StrCrypt runs before StrClean, so the stored text is the cleaned
                            ' ciphertext. A new row fills only U_SQLPass and leaves U_SQLLogin to
                            ' a separate set.
                            SQLExec("INSERT INTO ""@IXVINOR_SBOTSQL"" (""Code"", ""Name"", ""U_SQLPass"") VALUES ('1','1','" & Objets.StrClean(Objets.StrCrypt(value, Objets.MD5(_K, False))) & "')")

                        Else
                            SQLExec("UPDATE ""@IXVINOR_SBOTSQL"" SET ""U_SQLPass""='" & Objets.StrClean(Objets.StrCrypt(value, Objets.MD5(_K, False))) & "'")
                        End If
                    Else
                        Objets.GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", Objets.StrCrypt(value, CType(sKey, String)), Nothing)
                    End If

            End Select

        End Set
    End Property

    ''' <summary>
    ''' Renvoie la chaine de connexion
    ''' </summary>
    Public Shared Function GetConnectionString(Optional ByVal pForceAsk As Boolean = False, Optional ByVal pWithProviderInfo As Boolean = True) As String
        ' Template with $[...] placeholders. Trusted mode uses Windows authentication and needs no
        ' login or password.
        Dim sRes As String = ""
        If SBOcomp.UseTrusted Then
            sRes = "Integrated Security=SSPI;Data Source=$[SERVER];Initial Catalog=$[DB]"
        Else

            sRes = "Data Source=$[SERVER];User ID=$[Login];Password=$[Password];Initial Catalog=$[DB]"
        End If
        ' Only ADO and OleDb want the provider prefix. SqlConnection callers pass False because
        ' SqlClient does not accept a Provider keyword.
        If pWithProviderInfo Then
            Select Case SBOcomp.DbServerType
                Case BoDataServerTypes.dst_MSSQL2008
                    sRes = "Provider=SQLNCLI10;" & sRes
                Case BoDataServerTypes.dst_MSSQL2012
                    sRes = "Provider=SQLNCLI11;" & sRes
                Case BoDataServerTypes.dst_MSSQL, BoDataServerTypes.dst_MSSQL2005
                    sRes = "Provider=SQLNCLI;" & sRes
                ' HANA servers get a complete ODBC driver string in place of a prefix, which
                ' discards the template built above.
                Case BoDataServerTypes.dst_HANADB
                    sRes = "DRIVER={HDBODBC32};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER];DATABASE=$[DB]"
            End Select
        End If
        ' Example: server "SRV1", company "DB1", MSSQL2012, not trusted gives
        ' "Provider=SQLNCLI11;Data Source=SRV1;User ID=$[Login];Password=$[Password];Initial
        ' Catalog=DB1" before the credentials are filled in.
        sRes = sRes.Replace("$[SERVER]", SBOcomp.Server).Replace("$[DB]", SBOcomp.CompanyDB)
        If Not SBOcomp.UseTrusted Then
            ' The prompt appears when no login is stored or the caller forces it, and it is
            ' pre-filled with the company's database user name. On Cancel the stored credentials
            ' are left unchanged and used anyway.
            If SQLLogin = "" OrElse pForceAsk Then
                Dim doAsk As New AskSqlCon
                doAsk.Login = SBOcomp.DbUserName
                If doAsk.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    SQLLogin = doAsk.Login
                    ' Assigning the properties saves the typed values through the current
                    ' SQLSaveMode, so later calls do not prompt again.
                    SQLPassword = doAsk.Pass
                End If
            End If
            ' Each property read goes back to its store, so the values inserted here are the ones
            ' just saved.
            sRes = sRes.Replace("$[Login]", SQLLogin).Replace("$[Password]", SQLPassword)
        End If
        Return sRes
    End Function
    ''' <summary>
    ''' Retourne la connexion ADO pour la base d'analyse en cours
    ''' </summary>
    Public Shared Function GetADOcnx() As ADODB.Connection

        ' The connection is returned open, and the caller owns it and must close it.
        Dim sRes As New ADODB.Connection

        sRes.ConnectionString = GetConnectionString()
        Try
            sRes.Open()
        Catch ex As Exception
            ' After the first failure the caller's mode is kept aside, then the global-registry
            ' credentials are tried, then the table credentials, each with a freshly built
            ' connection string.
            Dim sSaveMode As enSQLSaveMode = SQLSaveMode
            SQLSaveMode = enSQLSaveMode.Global_Registre
            Try
                sRes.ConnectionString = GetConnectionString()
                sRes.Open()
            Catch ex2 As Exception
                SQLSaveMode = enSQLSaveMode.Database
                Try
                    sRes.ConnectionString = GetConnectionString()
                    sRes.Open()
                Catch ex3 As Exception
                    ' The last attempt restores the original mode and forces the credential
                    ' prompt. If this Open also fails, the exception reaches the caller with the
                    ' mode already restored.
                    SQLSaveMode = sSaveMode
                    sRes.ConnectionString = GetConnectionString(True)
                    sRes.Open()

                End Try
            End Try
            ' Reached after any retry succeeds, so SQLSaveMode is back to its starting value on
            ' every successful path.
            SQLSaveMode = sSaveMode

        End Try
        ' When IsB1HVersion is set, the session schema is switched to the company database so that
        ' table names without a schema resolve there.
        If IsB1HVersion Then sRes.Execute("SET SCHEMA " & SBOcomp.CompanyDB)

        Return sRes

    End Function
    ''' <summary>
    ''' Same retry order as GetADOcnx, but for SqlClient, without provider info and without the
    ''' schema switch.
    ''' </summary>
    Public Shared Function GetSQLDataConnexion() As SqlConnection
        Dim sRes As New SqlConnection
        sRes.ConnectionString = GetConnectionString(False, False)
        Try
            sRes.Open()
        Catch ex As Exception
            Dim sSaveMode As enSQLSaveMode = SQLSaveMode
            SQLSaveMode = enSQLSaveMode.Global_Registre
            Try
                sRes.ConnectionString = GetConnectionString(False, False)
                sRes.Open()
            Catch ex2 As Exception
                SQLSaveMode = enSQLSaveMode.Database
                Try
                    sRes.ConnectionString = GetConnectionString(False, False)

                    sRes.Open()
                Catch ex3 As Exception
                    SQLSaveMode = sSaveMode
                    sRes.ConnectionString = GetConnectionString(True, False)

                    sRes.Open()

                End Try
            End Try
            SQLSaveMode = sSaveMode

        End Try
        Return sRes
    End Function

    ''' <summary>
    ''' Retourne la connexion ADO Net pour la base d'analyse en cours
    ''' </summary>
    Public Shared Function GetADONETcnx() As System.Data.OleDb.OleDbConnection
        Dim sRes As New System.Data.OleDb.OleDbConnection
        ' OleDb needs the Provider entry, so provider info is requested; the retries follow the
        ' same order as the other getters.
        sRes.ConnectionString = GetConnectionString(False, True)
        Try
            sRes.Open()
        Catch ex As Exception
            Dim sSaveMode As enSQLSaveMode = SQLSaveMode
            SQLSaveMode = enSQLSaveMode.Global_Registre
            Try
                sRes.ConnectionString = GetConnectionString(False, True)
                sRes.Open()
            Catch ex2 As Exception
                SQLSaveMode = enSQLSaveMode.Database
                Try
                    sRes.ConnectionString = GetConnectionString(False, True)
                    sRes.Open()
                Catch ex3 As Exception
                    SQLSaveMode = sSaveMode
                    sRes.ConnectionString = GetConnectionString(True, True)
                    sRes.Open()

                End Try
            End Try
            SQLSaveMode = sSaveMode

        End Try
        Return sRes
    End Function

    ''' <summary>
    ''' Creates the reading-parameters user table and its five alphanumeric fields when the table
    ''' does not exist. It returns False at the first Add that reports a non-zero code, which can
    ''' leave the table with only some of its fields.
    ''' </summary>
    Public Shared Function initIXVINOR_SBO_READPARAMS() As Boolean
        Dim oTable As SAPbobsCOM.UserTablesMD
        Dim oField As SAPbobsCOM.UserFieldsMD

        Dim sTable As String = "IXVINOR_SBO_READPARAMS"

        Dim lRet As Integer
        ' An existing table is accepted as it is; its fields are not checked.
        If Not UDTExists(sTable) Then
            oTable = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oTable.TableName = sTable
            oTable.TableDescription = "Paramètres B1A"
            oTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            lRet = oTable.Add()
            Marshal.ReleaseComObject(oTable)
            If lRet <> 0 Then Return False

            oField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oField.TableName = sTable
            oField.Name = "Active"
            oField.Description = "Connexion de lecture active"
            oField.Type = BoFieldTypes.db_Alpha
            ' Active holds the one-character "Y" or "N" flag that DefineReadingCon writes.
            oField.EditSize = 1
            lRet = oField.Add()
            Marshal.ReleaseComObject(oField)
            If lRet <> 0 Then Return False

            oField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oField.TableName = sTable
            oField.Name = "Server"
            oField.Description = "Server SQL"
            oField.Type = BoFieldTypes.db_Alpha
            oField.EditSize = 250
            lRet = oField.Add()
            Marshal.ReleaseComObject(oField)
            If lRet <> 0 Then Return False

            oField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oField.TableName = sTable
            oField.Name = "Port"
            oField.Description = "Port"
            oField.Type = BoFieldTypes.db_Alpha
            oField.EditSize = 250
            lRet = oField.Add()
            Marshal.ReleaseComObject(oField)
            If lRet <> 0 Then Return False

            oField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oField.TableName = sTable
            oField.Name = "Login"
            oField.Description = "Login"
            oField.Type = BoFieldTypes.db_Alpha
            oField.EditSize = 250
            lRet = oField.Add()
            Marshal.ReleaseComObject(oField)
            If lRet <> 0 Then Return False
            oField = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oField.TableName = sTable
            oField.Name = "Password"
            oField.Description = "Password"
            oField.Type = BoFieldTypes.db_Alpha
            oField.EditSize = 250
            lRet = oField.Add()
            Marshal.ReleaseComObject(oField)
            If lRet <> 0 Then Return False

        End If
        oTable = Nothing
        oField = Nothing
        GC.Collect()
        Return True

    End Function

    ''' <summary>
    ''' Demande à l'opérateur de saisir la connexion de lecture.
    ''' Renvoi True si la saisie est enregistrée
    ''' </summary>
    Public Shared Function DefineReadingCon(ByVal pAppname As String) As Boolean
        Dim sDlg As New frmReadingParams
        Dim sCode As Object, sRst As Recordset
        sRst = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), Recordset)
        ' The password key is per application: MD5 of the application name plus a fixed suffix.
        ' The same name must be passed again to decrypt what was saved.
        sCode = Objets.MD5(pAppname & "K¨.", False)
        ' Rows are looked up by Name equal to the application name; on save, Code is set to that
        ' same value.
        sRst.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & Objets.StrClean(pAppname) & "'")
        If Not sRst.EoF() Then
            ' The checkbox is ticked only when U_Active is exactly "Y".
            sDlg.cReadingActive.Checked = sRst.Fields.Item("U_Active").Value = "Y"
            sDlg.tSQLServer2.Text = sRst.Fields.Item("U_Server").Value
            sDlg.tPort.Text = sRst.Fields.Item("U_Port").Value
            sDlg.tSQLLogin2.Text = sRst.Fields.Item("U_Login").Value
            sDlg.tSQLPassword2.Text = Objets.StrDecrypt(CStr(sRst.Fields.Item("U_Password").Value), CStr(sCode), False)

        Else
            ' With no saved row, host and instance are read from the shared SBO-COMMON database to
            ' pre-fill the dialog. The port is built as '3' + instance + '15', so instance "00"
            ' gives "30015".
            sRst.DoQuery("SELECT CAST(hana_host AS VARCHAR(200))Host,'3'+CAST(instance AS VARCHAR(2))+'15' Port FROM  " & vbCrLf &
"(SELECT ParamValue as 'hana_host' FROM [SBO-COMMON]..SLSP T0  " & vbCrLf &
"   INNER JOIN [SBO-COMMON]..SLSPP T1 ON T1.CompID=T0.CompID AND T0.CompType='IMCEsrv' WHERE ParamKey='host')v1  " & vbCrLf &
", " & vbCrLf &
"(SELECT ParamValue as 'instance' FROM [SBO-COMMON]..SLSP T0 " & vbCrLf &
"   INNER JOIN [SBO-COMMON]..SLSPP T1 ON T1.CompID=T0.CompID AND T0.CompType='IMCEsrv' WHERE ParamKey='inst')v2")
            If Not sRst.EoF Then
                sDlg.tSQLServer2.Text = sRst.Fields.Item("Host").Value
                sDlg.tPort.Text = sRst.Fields.Item("Port").Value
                ' The default login is filled in only when the lookup returned a row; otherwise
                ' the dialog opens empty.
                sDlg.tSQLLogin2.Text = "SYSTEM"
            End If
        End If
        sDlg.TopMost = True
        If sDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' Saving deletes any existing row for the application before inserting, so one row per
            ' application name remains.
            sRst.DoQuery("Delete from [@IXVINOR_SBO_READPARAMS] where Name='" & Objets.StrClean(pAppname) & "'")
            sRst.DoQuery("Insert into [@IXVINOR_SBO_READPARAMS] (Code, Name, U_Active, U_Server, U_Port ,  U_Login, U_Password) values ('" & _
                                   Objets.StrClean(pAppname) & "'," &
                       "'" & Objets.StrClean(pAppname) & "'," &
                       "'" & IIf(sDlg.cReadingActive.Checked, "Y", "N") & "'," &
                       "'" & Objets.StrClean(sDlg.tSQLServer2.Text) & "'," &
                       "'" & Objets.StrClean(sDlg.tPort.Text) & "'," &
                       "'" & Objets.StrClean(sDlg.tSQLLogin2.Text) & "'," &
                       "'" & Objets.StrClean(Objets.StrCrypt(sDlg.tSQLPassword2.Text, CStr(sCode))) & "')")
            ' Returns True only when the operator confirms; Cancel leaves the table untouched and
            ' returns False.
            Return True
        End If
        Return False

    End Function

End Class
