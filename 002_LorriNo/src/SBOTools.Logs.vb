' Logging helpers for the add-on. AddLog filters each message by LogLevel, writes a formatted line
' to LogFile when LogInFile is set, and builds an insert into the @IXVINOR_SBOTLog user table when
' LogInDB is set. Those inserts are queued in the shared logs list and run only while the company
' has no open transaction. StartTransaction and EndTransaction wrap such a transaction: they
' snapshot and restore two collections, and they finish with FlushLog so queued entries are
' written after the commit or rollback. InitLogTable creates the log tables and the archiving
' procedure when they are missing, and AddLog calls it when an insert fails.
Imports System.Runtime.InteropServices
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports ObsaTix.Objets
Imports System.Windows.Forms

Partial Public Class SBOTools
#Region "Log"

    ''' <summary>
    ''' Creates the log table, the archive table and the parameter table, each only if UDTExists
    ''' reports it missing, then creates the IXVINOR_ArchiveLog procedure if absent. Returns False
    ''' at the first metadata Add that fails, and True otherwise.
    ''' </summary>
    Public Shared Function InitLogTable() As Boolean
        Dim ErrCode As Integer
        Dim oUserTablesMD As UserTablesMD
        Dim oUserFieldsMD As UserFieldsMD
        ' Both tables get the same fields in the same order, which the archive procedure's "select
        ' *" insert relies on.
        Dim TabList(1) As String : TabList(0) = "IXVINOR_SBOTLog" : TabList(1) = "IXVINOR_SBOTLogArc"
        For Each NomTab As String In TabList
            ' Fields are only added along with a newly created table. An existing table is never
            ' checked for missing fields, so a run that failed after the table was added will skip
            ' those fields on the next call.
            If Not UDTExists(NomTab) Then
                oUserTablesMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables), UserTablesMD)
                oUserTablesMD.TableName = NomTab
                oUserTablesMD.TableDescription = "Logs IXVINOR_SBOTools"
                oUserTablesMD.TableType = BoUTBTableType.bott_NoObject
                ErrCode = oUserTablesMD.Add()
                ' Released before the error check, so the object is freed on the failure path as
                ' well.
                Marshal.ReleaseComObject(oUserTablesMD)
                If ErrCode <> 0 Then
                    Return False
                End If

                oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                oUserFieldsMD.TableName = NomTab
                oUserFieldsMD.Name = "DateTime"
                oUserFieldsMD.Description = "Date et heure"
                ' The date is kept as text, not as a date type. AddLog fills it as "yyyy-MM-dd
                ' HH:mm:ss", so older entries also sort lower as text.
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 50
                ErrCode = oUserFieldsMD.Add()
                Marshal.ReleaseComObject(oUserFieldsMD)
                If ErrCode <> 0 Then
                    Return False
                End If

                oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                oUserFieldsMD.TableName = NomTab
                oUserFieldsMD.Name = "Login"
                oUserFieldsMD.Description = "Login SBO"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 30
                ErrCode = oUserFieldsMD.Add()
                Marshal.ReleaseComObject(oUserFieldsMD)
                If ErrCode <> 0 Then
                    Return False
                End If

                oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                oUserFieldsMD.TableName = NomTab
                oUserFieldsMD.Name = "UserName"
                oUserFieldsMD.Description = "Utilisateur Win"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 100
                ErrCode = oUserFieldsMD.Add()
                Marshal.ReleaseComObject(oUserFieldsMD)
                If ErrCode <> 0 Then
                    Return False
                End If

                oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                oUserFieldsMD.TableName = NomTab
                oUserFieldsMD.Name = "HostName"
                oUserFieldsMD.Description = "Poste"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 100
                ErrCode = oUserFieldsMD.Add()
                Marshal.ReleaseComObject(oUserFieldsMD)
                If ErrCode <> 0 Then
                    Return False
                End If

                oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                oUserFieldsMD.TableName = NomTab
                oUserFieldsMD.Name = "Details"
                oUserFieldsMD.Description = "Details"
                ' Memo type, so the full message text is not limited to an alpha field size.
                oUserFieldsMD.Type = BoFieldTypes.db_Memo
                ErrCode = oUserFieldsMD.Add()
                Marshal.ReleaseComObject(oUserFieldsMD)
                If ErrCode <> 0 Then
                    Return False
                End If

                oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                oUserFieldsMD.TableName = NomTab
                oUserFieldsMD.Name = "Level"
                oUserFieldsMD.Description = "Level"
                oUserFieldsMD.Type = BoFieldTypes.db_Numeric
                ErrCode = oUserFieldsMD.Add()
                Marshal.ReleaseComObject(oUserFieldsMD)
                If ErrCode <> 0 Then
                    Return False
                End If

                oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                oUserFieldsMD.TableName = NomTab
                oUserFieldsMD.Name = "TypeSBO"
                oUserFieldsMD.Description = "Type SBO"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 30
                ErrCode = oUserFieldsMD.Add()
                Marshal.ReleaseComObject(oUserFieldsMD)
                If ErrCode <> 0 Then
                    Return False
                End If
            End If
        Next

        ' Parameter table defaults: "*" for Username and Hostname, "-" for the two flags, -1 for
        ' the numeric settings, and an empty LogFile.
        If Not UDTExists("IXVINOR_SBOTLogP") Then
            oUserTablesMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables), UserTablesMD)
            oUserTablesMD.TableName = "IXVINOR_SBOTLogP"
            oUserTablesMD.TableDescription = "Paramètres Logs IXVINOR_SBOTools"
            oUserTablesMD.TableType = BoUTBTableType.bott_NoObject
            ErrCode = oUserTablesMD.Add()
            Marshal.ReleaseComObject(oUserTablesMD)
            If ErrCode <> 0 Then
                Return False
            End If

            oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "Username"
            oUserFieldsMD.Description = "Username"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            oUserFieldsMD.DefaultValue = "*"
            ErrCode = oUserFieldsMD.Add()
            Marshal.ReleaseComObject(oUserFieldsMD)
            If ErrCode <> 0 Then
                Return False
            End If

            oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "Hostname"
            oUserFieldsMD.Description = "Hostname"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            oUserFieldsMD.DefaultValue = "*"
            ErrCode = oUserFieldsMD.Add()
            Marshal.ReleaseComObject(oUserFieldsMD)
            If ErrCode <> 0 Then
                Return False
            End If

            oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogInFile"
            oUserFieldsMD.Description = "LogInFile"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Each Value/Description pair is committed to the field by ValidValues.Add.
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Yes"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "No"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "-"
            oUserFieldsMD.ValidValues.Description = "UserReg Pref."
            oUserFieldsMD.DefaultValue = "-"
            ErrCode = oUserFieldsMD.Add()
            Marshal.ReleaseComObject(oUserFieldsMD)
            If ErrCode <> 0 Then
                Return False
            End If

            oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogInDB"
            oUserFieldsMD.Description = "LogInDB"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Yes"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "No"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "-"
            oUserFieldsMD.ValidValues.Description = "UserReg Pref."
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "-"
            ErrCode = oUserFieldsMD.Add()
            Marshal.ReleaseComObject(oUserFieldsMD)
            If ErrCode <> 0 Then
                Return False
            End If

            oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogLevel"
            oUserFieldsMD.Description = "LogLevel"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.DefaultValue = -1
            ErrCode = oUserFieldsMD.Add()
            Marshal.ReleaseComObject(oUserFieldsMD)
            If ErrCode <> 0 Then
                Return False
            End If

            oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogAutoType"
            oUserFieldsMD.Description = "LogAutoType"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.DefaultValue = -1
            ErrCode = oUserFieldsMD.Add()
            Marshal.ReleaseComObject(oUserFieldsMD)
            If ErrCode <> 0 Then
                Return False
            End If

            oUserFieldsMD = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogFile"
            oUserFieldsMD.Description = "LogFile"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 250
            oUserFieldsMD.DefaultValue = ""
            ErrCode = oUserFieldsMD.Add
            Marshal.ReleaseComObject(oUserFieldsMD)
            If ErrCode <> 0 Then
                Return False
            End If
        End If

        ' Drops the last metadata references and forces a collection before the recordset is
        ' requested.
        oUserTablesMD = Nothing
        oUserFieldsMD = Nothing
        GC.Collect()

        Dim oRs As Recordset
        Dim RequeteSQL, RequeteHana As String
        oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' IsB1HVersion chooses between the SQL Server catalog and syntax and the HANA ones.
        If Not IsB1HVersion Then
            oRs.DoQuery("SELECT 1 FROM sysobjects WHERE name='IXVINOR_ArchiveLog' and xtype='P'")
            If oRs.EoF Then
                ' Inside one transaction, the procedure copies rows with U_DateTime at or before
                ' now minus seven days into the archive and then deletes them from the live table.
                ' For example, a run at 10:00 moves everything logged up to 10:00 seven days
                ' earlier.
                RequeteSQL = "create proc IXVINOR_ArchiveLog as" & vbTab & vbTab & _
                    "begin tran" & vbTab & vbTab & _
                    "declare @DatePivot as datetime" & vbTab & vbTab & _
                    "select @DatePivot =DateAdd(d,-7,GetDate())" & vbTab & vbTab & _
                    "insert into [@IXVINOR_SBOTLogArc] select * from [@IXVINOR_SBOTLog] where U_DateTime<=@DatePivot" & vbTab & vbTab & _
                    "delete from [@IXVINOR_SBOTLog] where U_DateTime<=@DatePivot" & vbTab & vbTab & _
                    "commit tran"
                oRs.DoQuery(RequeteSQL)
            End If
        Else
            ' On HANA the lookup is limited to the company database's schema, so a procedure with
            ' the same name in another schema does not count.
            oRs.DoQuery("SELECT 1 FROM ""SYS"".""OBJECTS"" where ""OBJECT_NAME""='IXVINOR_ArchiveLog' and ""OBJECT_TYPE""='PROCEDURE' and ""SCHEMA_NAME""='" & StrClean(SBOcomp.CompanyDB) & "'")
            If oRs.EoF Then
                ' The HANA variant pivots on Current_Date minus seven days (midnight) and uses the
                ' upper-case table names.
                RequeteHana = "create procedure ""IXVINOR_ArchiveLog"" " & vbCrLf & _
                    "LANGUAGE SQLSCRIPT " & vbCrLf & _
                    "AS " & vbCrLf & _
                    "DatePivot timestamp; " & vbCrLf & _
                    "begin " & vbCrLf & _
                    "DatePivot:= ADD_DAYS(Current_Date,-7) ; " & vbCrLf & _
                    "insert into ""@IXVINOR_SBOTLOGARC"" select * from ""@IXVINOR_SBOTLOG"" where ""U_DateTime""<=:DatePivot; " & vbCrLf & _
                    "delete from ""@IXVINOR_SBOTLOG"" where ""U_DateTime""<=:DatePivot; " & vbCrLf & _
                    "end"
                oRs.DoQuery(RequeteHana)
            End If
        End If
        Marshal.ReleaseComObject(oRs)
        Return True
    End Function

    ''' <summary>
    ''' Core logger. The other overloads, LogSystemInfos and StatusBarSetText all end here.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal pLevel As Integer, ByVal Type As BoStatusBarMessageType)
        ' A lower level means a more important message. With LogLevel 2, levels 0 to 2 are logged
        ' and level 3 returns at once.
        If pLevel > LogLevel Then Exit Sub

        Dim FullMessage, FullRequete, Requete As String
        Dim oRs As Recordset
        'Préparation du texte du Msg à enregistrer
        FullMessage = Format(Date.Now(), "yyyy/MM/dd HH:mm:ss") & " - " & pLevel.ToString & " - " & Type.ToString & " - "
        If Not SBOcomp Is Nothing Then
            ' Outside a company connection the SBO login is written as "N/A".
            FullMessage &= SBOcomp.UserName
        Else
            FullMessage &= "N/A"
        End If
        FullMessage &= " - " & Environment.UserName & " - " & Environment.MachineName & " - " & pMessage

        'Enregistrement dans le fichier journal
        If LogInFile Then FileWrite(LogFile, FullMessage & vbCrLf, True, False, Nothing)

        'Enregistrement dans les logs de l'application
        ' With no company connection there is no database to write to: only the file gets the entry.
        If LogInDB AndAlso SBOcomp IsNot Nothing Then
            ' Every text value is passed through StrClean before being placed between quotes. The
            ' order matches the column lists of both inserts below.
            Dim Valeurs As String = "'" & StrClean(Format(Date.Now(), "yyyy-MM-dd HH:mm:ss")) & "', " & _
                "'" & StrClean(SBOcomp.UserName) & "','" & StrClean(Environment.UserName) & "','" & StrClean(Environment.MachineName) & "','" & StrClean(pMessage) & "'," & pLevel.ToString & ",'" & _
                StrClean(Type.ToString) & "'"
            If Not IsB1HVersion Then
                ' The UPDLOCK inside the transaction keeps concurrent loggers from reading the
                ' same maximum Code. For example, with a maximum of 41, @NextCode becomes "42",
                ' and stuff writes it at position 9-2=7 of "00000000", giving "00000042". An empty
                ' table starts at "00000001".
                FullRequete = "begin tran" & vbCrLf & _
                    "declare @NextCode as varchar(8) ;" & vbCrLf & _
                    "select @NextCode=cast(coalesce(Max(cast(Code as int)),0)+1 as varchar(8)) FROM [@IXVINOR_SBOTLog] WITH (UPDLOCK) ; " & vbCrLf & _
                    "select @NextCode=stuff('00000000',9-len(@NextCode),len(@NextCode),@NextCode) ; " & vbCrLf & _
                    "insert into [@IXVINOR_SBOTLog] (Code,Name, U_DateTime, U_Login,U_UserName,U_HostName,U_Details, U_Level, U_TypeSBO) VALUES (@NextCode, @NextCode, " & Valeurs & ") ;" & vbCrLf & _
                    "commit"
            Else
                ' HANA takes no T-SQL batch: one insert computes the Code with lpad, and the names
                ' are quoted as in InitLogTable's HANA procedure, the table's in upper case.
                FullRequete = "insert into ""@IXVINOR_SBOTLOG"" (""Code"",""Name"",""U_DateTime"",""U_Login"",""U_UserName"",""U_HostName"",""U_Details"",""U_Level"",""U_TypeSBO"") " & _
                    "select ""NextCode"", ""NextCode"", " & Valeurs & " from (select lpad(cast(coalesce(max(cast(""Code"" as int)),0)+1 as varchar(8)),8,'0') ""NextCode"" from ""@IXVINOR_SBOTLOG"") ""T"""
            End If
            ' Queued rather than run, so that an entry written while a company transaction is open
            ' waits for FlushLog.
            logs.Add(FullRequete)
            ' Only outside a company transaction does this call drain the whole queue, including
            ' entries left from earlier calls.
            If Not SBOcomp.InTransaction Then
                oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                For Each Requete In logs
                    Try
                        oRs.DoQuery(Requete)
                    Catch ex As Exception
                        ' On any failure the tables are re-created if missing and the same query
                        ' is tried once more.
                        Try
                            'Si la table n'existe pas on la crée
                            'Mais si elle ne peut être créée, on ne peut pas insérer le log...
                            InitLogTable()
                            oRs.DoQuery(Requete)
                        Catch ex1 As Exception
                            ' The first exception's message is recorded, and only in the file.
                            ' Without LogInFile the entry is dropped silently and the loop goes on
                            ' with the next query.
                            If LogInFile Then FileWrite(LogFile, "Attention : impossible d'enregistrer le log dans la base de données : " & ex.Message & vbCrLf, True, False, Nothing)
                        End Try
                    End Try
                Next
                Marshal.ReleaseComObject(oRs)
                ' Cleared whether or not each query succeeded.
                logs.Clear()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Level-only form. It passes -1 as the status-bar type, so the type text recorded is whatever
    ''' that enum value converts to.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, Optional ByVal pLevel As Integer = 0)
        AddLog(pMessage, pLevel, -1)
    End Sub

    ''' <summary>
    ''' Type-only form. Level 0 passes the filter whenever LogLevel is 0 or more.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal Type As BoStatusBarMessageType)
        AddLog(pMessage, 0, Type)
    End Sub

    ''' <summary>
    ''' Logs the text from GetSystemInfos, by default at level 3.
    ''' </summary>
    Public Shared Sub LogSystemInfos(Optional ByVal pLevel As Integer = 3)
        AddLog(GetSystemInfos, pLevel)
    End Sub

    ''' <summary>
    ''' Runs every queued insert with one recordset. Unlike AddLog, it has no retry. An exception
    ''' leaves the method before Clear, so every queued entry stays in the list.
    ''' </summary>
    Public Shared Sub FlushLog()
        Dim oRs As Recordset
        Dim Requete As String
        oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        For Each Requete In logs
            oRs.DoQuery(Requete)
        Next
        logs.Clear()
        Marshal.ReleaseComObject(oRs)
    End Sub

    Public Shared Sub StartTransaction()
        If Not InTransaction Then
            ' Logged before the company transaction starts, so this entry is written at once
            ' instead of being queued.
            AddLog("Début de transaction", BoLogsSeverity.logMidinf)
            ' Snapshots both collections so EndTransaction can put them back on rollback.
            CopyCol(colBackupLinkCustomerEquipmentCard, SAVcolBackupLinkCustomerEquipmentCard)
            CopyCol(colBackupLinkServiceContract, SAVcolBackupLinkServiceContract)
            InTransaction = True
            SBOcomp.StartTransaction()
        Else
            AddLog("Tentative de début de transaction échouée : transaction déjà ouverte", 1)
            ' Only one transaction at a time. A second call is logged at level 1 and then raises.
            Throw New Exception("Transaction déja ouverte. Impossible d'en ouvrir une autre")
        End If
    End Sub

    ''' <summary>
    ''' Closes the transaction opened by StartTransaction with pType. On rollback it restores the
    ''' collection snapshots and can log the rollback and show a message box. It always flushes the
    ''' queued log entries at the end.
    ''' </summary>
    Public Shared Sub EndTransaction(ByVal pType As BoWfTransOpt, Optional ByVal pLogIfRollback As Boolean = True, Optional ByVal pLogLevel As Integer = 3, Optional ByVal pMessageBoxIfRollback As Boolean = False, Optional ByVal pMessageBox_Text As String = "Opération annulée")
        If InTransaction Then
            ' The company may already have left its transaction. In that case only the local state
            ' is reset.
            If SBOcomp.InTransaction Then SBOcomp.EndTransaction(pType)
            If pType = BoWfTransOpt.wf_RollBack Then
                ' Copies the snapshots back, undoing in memory any collection changes made during
                ' the transaction.
                CopyCol(SAVcolBackupLinkCustomerEquipmentCard, colBackupLinkCustomerEquipmentCard)
                CopyCol(SAVcolBackupLinkServiceContract, colBackupLinkServiceContract)
                ' The company transaction is already closed here, so this AddLog also writes
                ' everything queued so far.
                If pLogIfRollback Then AddLog("Rollback effectué", pLogLevel)
                If pMessageBoxIfRollback Then SBOapp.MessageBox(pMessageBox_Text)
            End If
            InTransaction = False
            ' The flag is cleared before FlushLog, which writes whatever is still queued (nothing
            ' if the rollback entry above already drained the list).
            FlushLog()
        Else
            Throw New Exception("Aucune transaction ouverte. Impossible de fermer la transaction")
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Shows a status-bar message and, depending on LogAutoType, also logs it. Error maps to level
    ''' 0, warning to 1, and every other type to 3, and AddLog then applies LogLevel. For example,
    ''' with LogAll and LogLevel 1, a success message (level 3) is shown but not logged.
    ''' </summary>
    Public Shared Sub StatusBarSetText(ByVal pMessage As String, Optional ByVal Seconds As BoMessageTime = 20, Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Success)
        If LogAutoType <> EnumLogType.LogNone Then
            ' LogAll logs every type, LogError only errors, and LogWarningAndError errors and
            ' warnings.
            If LogAutoType = EnumLogType.LogAll OrElse _
                (LogAutoType = EnumLogType.LogError And Type = BoStatusBarMessageType.smt_Error) OrElse _
                (LogAutoType = EnumLogType.LogWarningAndError And (Type = BoStatusBarMessageType.smt_Error Or Type = BoStatusBarMessageType.smt_Warning)) Then
                Dim Niveau As Integer
                Select Case Type
                    Case BoStatusBarMessageType.smt_Error
                        Niveau = 0
                    Case BoStatusBarMessageType.smt_Warning
                        Niveau = 1
                    Case Else
                        Niveau = 3
                End Select
                AddLog(pMessage, Niveau, Type)
            End If
        End If
        ' Without a UI application the message is only logged, never shown.
        If Not SBOapp Is Nothing Then
            SBOapp.StatusBar.SetText(pMessage, Seconds, Type)
        End If
    End Sub

    ''' <summary>
    ''' Errors are the default. Passing False shows a success message instead.
    ''' </summary>
    Public Shared Sub SetStatusBarMessage(ByVal pMessage As String, Optional ByVal Seconds As BoMessageTime = 20, Optional ByVal IsError As Boolean = True)
        If IsError Then
            StatusBarSetText(pMessage, Seconds, BoStatusBarMessageType.smt_Error)
        Else
            StatusBarSetText(pMessage, Seconds, BoStatusBarMessageType.smt_Success)
        End If
    End Sub

    ''' <summary>
    ''' Puts the message on the status bar as a warning, when an application is connected, and then
    ''' constructs a MessageBox object with the message and title.
    ''' </summary>
    Public Shared Sub SetMessageBox(ByVal pMessage As String, ByVal pTitre As String)
        If Not SBOapp Is Nothing Then
            SBOapp.StatusBar.SetText(pMessage, 5, BoStatusBarMessageType.smt_Warning)
        End If
        Dim oMessageBox As New MessageBox(pMessage, pTitre)
    End Sub

End Class
