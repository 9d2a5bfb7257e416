Imports System.IO
Imports System.Windows.Forms
Imports LorriNo
Imports SAPbobsCOM
Imports SAPbouiCOM.BoStatusBarMessageType

''' <summary>A fresh company database for SBOToolsAdminTests.</summary>
Public Class SBOToolsAdminFixture
    ''' <summary>
    ''' xUnit builds this fixture once, before the first test of the class, so the class starts
    ''' without this company database.
    ''' </summary>
    Public Const Db As String = "i10_admin"

    Public Sub New()
        ' The database argument is empty because the database to drop may not exist.
        Using cn = MariaDbBridge.Db.Open("", "")
            MariaDbBridge.Db.Execute(cn, "DROP DATABASE IF EXISTS i10_admin")
        End Using
    End Sub
End Class

''' <summary>SBOTools' administration: connection, logs, metadata, installer and credentials, in the
''' client's session; its dialogs are driven as a user would.</summary>
Public Class SBOToolsAdminTests
    Implements IClassFixture(Of SBOToolsAdminFixture), IDisposable

    Private Const Db As String = SBOToolsAdminFixture.Db
    ''' <summary>
    ''' The constructor deletes this file before each test, so each test reads only its own log
    ''' lines.
    ''' </summary>
    Private ReadOnly Log As String = Path.Combine(Path.GetTempPath(), "i10_admin.log")

    ''' <summary>The log settings as other tests find them.</summary>
    Private ReadOnly Kept As Object() = {SBOTools.LogInFile, SBOTools.LogInDB, SBOTools.LogLevel, SBOTools.LogAutoType, SBOTools.LogFile}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test and Dispose runs
    ''' after it.
    ''' </summary>
    Public Sub New(pFixture As SBOToolsAdminFixture)
        ' %temp% and %TEMP%, as the code reads them on the client's machine; under Linux they are two variables.
        Environment.SetEnvironmentVariable("temp", Path.GetTempPath().TrimEnd("/"c))
        ' The trailing slash is trimmed, so "%temp%/i10_user.log" in LoadSettings_… expands to the
        ' same path as Path.Combine(GetTempPath(), "i10_user.log").
        Environment.SetEnvironmentVariable("TEMP", Path.GetTempPath().TrimEnd("/"c))
        ' This names the company the connection must open; the connection tests check it through
        ' CompanyDB.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", Db)
        ' The test reconnects only when there is no connection to this database. A failed
        ' connection reports LastErrorString as the assertion message.
        If SBOTools.SBOcomp Is Nothing OrElse Not SBOTools.SBOcomp.Connected OrElse SBOTools.SBOcomp.CompanyDB <> Db Then
            Assert.True(SBOTools.Connect("i10"), SBOTools.LastErrorString)
        End If
        ' Credential tests change this mode, so each test starts from Auto.
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Auto
        SBOTools.LogFile = Log
        ' File.Delete does not throw when the file is missing, so the first test runs too.
        File.Delete(Log)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kept was filled by its field initializer, which runs before the constructor body, so
        ' LogFile goes back to its value from before the constructor set it to the temp log.
        SBOTools.LogInFile = Kept(0) : SBOTools.LogInDB = Kept(1) : SBOTools.LogLevel = Kept(2)
        SBOTools.LogAutoType = Kept(3) : SBOTools.LogFile = Kept(4)
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Auto
        ' Links added by the transaction tests are removed, so later tests do not see them.
        SBOTools.colBackupLinkServiceContract.Clear()
    End Sub

#Region "Helpers"
    ''' <summary>Runs each step on the next shown form whose type has that name (posted from a timer of
    ''' the modal loops that pShow starts, so a dialog the step opens gets the timer too), then returns
    ''' what pShow returned. Forms still open after 30 s are closed, so a dialog nobody expected fails
    ''' the test instead of waiting.</summary>
    Private Shared Function Drive(Of R)(pShow As Func(Of R), ParamArray pSteps() As Tuple(Of String, Action(Of Form))) As R
        Dim n = 0, watch = Diagnostics.Stopwatch.StartNew()
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                If watch.Elapsed.TotalSeconds > 30 Then
                                    ' After 30 s every open form is closed. The modal loops end,
                                    ' pShow returns, and the check on n then fails.
                                    For Each f In Application.OpenForms.Cast(Of Form).ToArray() : f.Close() : Next
                                    Return
                                End If
                                ' Once every step has been posted, further ticks only keep the
                                ' time limit running.
                                If n >= pSteps.Length Then Return
                                ' Forms are matched by type name, which also covers the
                                ' framework's internal message box. LastOrDefault takes the most
                                ' recently opened form of that name.
                                Dim shown = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible AndAlso x.GetType().Name = pSteps(n).Item1)
                                If shown Is Nothing Then Return
                                Dim act = pSteps(n).Item2
                                ' n goes up before the step is posted, so a tick arriving before
                                ' the step runs cannot post it again on the same form.
                                n += 1
                                ' The step is posted rather than run inside the tick. If it opens
                                ' a modal dialog, the tick handler has already returned, and the
                                ' timer keeps ticking inside that dialog's loop.
                                shown.BeginInvoke(Sub() act(shown))
                            End Sub
        tm.Start()
        Try
            Dim res = pShow()
            ' Every step must have been used, so a dialog that never appeared fails the test.
            Assert.Equal(pSteps.Length, n)
            Return res
        Finally
            tm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The brackets are needed because On is a Visual Basic keyword.
    ''' </summary>
    Private Shared Function [On](pFormType As String, pAction As Action(Of Form)) As Tuple(Of String, Action(Of Form))
        Return Tuple.Create(pFormType, pAction)
    End Function

    Private Shared Function Ctl(Of C As Control)(pForm As Form, pName As String) As C
        ' Find searches nested containers. A missing name throws at index 0 and a wrong type
        ' throws at the cast.
        Return CType(pForm.Controls.Find(pName, True)(0), C)
    End Function

    ''' <summary>A message box of the framework (MsgBox) is closed.</summary>
    Private Shared ReadOnly CloseMsgBox As Tuple(Of String, Action(Of Form)) = [On]("MessageBoxForm", Sub(f) f.Close())

    Private Shared Sub Ok(pRet As Integer)
        ' The metadata calls here return 0 on success; on failure the company's last error
        ' description becomes the assertion message.
        Assert.True(pRet = 0, SBOTools.SBOcomp.GetLastErrorDescription())
    End Sub

    Private Shared Function Rows(pSql As String) As List(Of String)
        Dim res As New List(Of String)
        ' The database is read directly rather than through SBOTools, so a test sees what the code
        ' actually wrote. Each row comes back as "a|b", and Convert.ToString turns a database null
        ' into "".
        Using cn = MariaDbBridge.Db.Open("", Db), c As New MySqlConnector.MySqlCommand(pSql, cn), r = c.ExecuteReader()
            While r.Read()
                res.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i)))))
            End While
        End Using
        Return res
    End Function

    Private Shared Sub Exec(pSql As String)
        Using cn = MariaDbBridge.Db.Open("", Db)
            ' Setup statements run on a connection of their own, outside anything SBOTools has
            ' opened.
            MariaDbBridge.Db.Execute(cn, pSql)
        End Using
    End Sub

    ''' <summary>What the client shows in its status bar and message boxes while pAction runs.</summary>
    Private Shared Function Shown(pAction As Action) As String
        ' The tests expect status-bar and message text on standard output as "[status bar type]
        ' text". Console.Out is redirected while pAction runs and is restored even when pAction
        ' throws.
        Dim was = Console.Out, w As New StringWriter
        Console.SetOut(w)
        Try
            pAction()
        Finally
            Console.SetOut(was)
        End Try
        Return w.ToString()
    End Function

    ''' <summary>The name the code keeps its settings under (its My.Application.Info.ProductName).</summary>
    Private Shared ReadOnly App As String = New ApplicationServices.AssemblyInfo(If(Reflection.Assembly.GetEntryAssembly(), GetType(SBOTools).Assembly)).ProductName

    ''' <summary>No SQL login or password kept in either registry nor in the company.</summary>
    Private Shared Sub ForgetCredentials()
        For Each k In {"User", "Password"}
            ' Both registries are blanked, so a read finds nothing stored in either.
            ObsaTix.Objets.LocalSaveSetting(App, "AuthSQL", k, "")
            ObsaTix.Objets.GlobalSaveSetting(App, "AuthSQL", k, "")
        Next
        ' The table must exist before its rows are deleted.
        Assert.True(SBOTools.InitIXVINOR_SBOTSQL())
        SBOTools.SQLExec("DELETE FROM ""@IXVINOR_SBOTSQL""")
    End Sub

    ''' <summary>
    ''' The database login comes from a setting, with a default when it is unset.
    ''' </summary>
    Private Shared ReadOnly SqlUser As String = MariaDbBridge.Db.Setting("SBO_DB_USER", "sbo")
    Private Shared ReadOnly SqlPass As String = MariaDbBridge.Db.Setting("SBO_DB_PASSWORD", "sbo")
#End Region

#Region "Connection"
    <Fact>
    Public Sub Connect_SetsTheClientItsFormsAndItsCompany()
        Assert.True(SBOTools.Connect("i10"))
        ' SBOforms must be the very Forms object of the connected application, not a copy.
        Assert.Same(SBOTools.SBOapp.Forms, SBOTools.SBOforms)
        Dim comp = SBOTools.SBOcomp
        Assert.True(comp.Connected)
        Assert.Equal(Db, comp.CompanyDB)
        ' Only the client: the company stays as it was.
        Assert.True(SBOTools.ConnectOnlyUI())
        ' ConnectOnlyUI keeps the company object from the earlier Connect.
        Assert.Same(comp, SBOTools.SBOcomp)
        ' Compatibility mode: a company of its own, logged on as the client's session.
        Assert.True(SBOTools.Connect(pForceSBO2005CompatibilityMode:=True), SBOTools.LastErrorString)
        ' Compatibility mode gives a new company object, which still opens the same database.
        Assert.NotSame(comp, SBOTools.SBOcomp)
        Assert.True(SBOTools.SBOcomp.Connected)
        Assert.Equal(Db, SBOTools.SBOcomp.CompanyDB)
    End Sub

    <Fact>
    Public Sub Connect_FailureLeavesTheError()
        ' An empty argument fails, and both connect calls below leave a message that mentions the
        ' connection string.
        Assert.False(SBOTools.Connect(""))
        Assert.NotEqual(0, SBOTools.LastErrorNum)
        Assert.Contains("connection string", SBOTools.LastErrorString)
        Assert.False(SBOTools.ConnectOnlyUI(""))
        Assert.Contains("connection string", SBOTools.LastErrorString)
        ' With this unknown user, the test expects error number -5 and the user's name in the
        ' message. The Finally block clears the variable so later connections use the default
        ' user.
        Environment.SetEnvironmentVariable("SBO_USER", "i10_nobody")
        Try
            Assert.False(SBOTools.Connect(pForceSBO2005CompatibilityMode:=True))
            Assert.Equal(-5, SBOTools.LastErrorNum)
            Assert.Contains("i10_nobody", SBOTools.LastErrorString)
        Finally
            Environment.SetEnvironmentVariable("SBO_USER", Nothing)
        End Try
    End Sub
#End Region

#Region "Logs"
    <Fact>
    Public Sub InitLogTable_CreatesTheTablesAndAnArchiveProcedureThatMovesWeekOldEntries()
        Assert.True(SBOTools.InitLogTable())
        For Each t In {"IXVINOR_SBOTLog", "IXVINOR_SBOTLogArc", "IXVINOR_SBOTLogP"}
            Assert.True(SBOTools.UDTExists(t), t)
        Next
        ' The archive table is emptied first, so the only archived row must be the one inserted
        ' below.
        Exec("DELETE FROM ""@IXVINOR_SBOTLogArc""")
        ' This entry is dated eight days back, so the procedure treats it as older than a week and
        ' moves it: it appears in the archive and no longer in the log.
        Exec("INSERT INTO ""@IXVINOR_SBOTLog"" (Code, Name, U_DateTime, U_Details) VALUES ('i10old', 'i10old', '" & Now.AddDays(-8).ToString("yyyy-MM-dd HH:mm:ss") & "', 'i10 vieux')")
        Exec("CALL IXVINOR_ArchiveLog()")
        Assert.Equal({"i10 vieux"}, Rows("SELECT U_Details FROM ""@IXVINOR_SBOTLogArc"""))
        Assert.Empty(Rows("SELECT 1 FROM ""@IXVINOR_SBOTLog"" WHERE Code = 'i10old'"))
        ' A second start finds everything in place.
        Assert.True(SBOTools.InitLogTable())
    End Sub

    <Fact>
    Public Sub LoadSettings_ReadsTheRegistryThenTheMostSpecificRowOfTheCompany()
        Assert.True(SBOTools.InitLogTable())
        ' These values go to the registry under "i10_logs". The opposite values set next in memory
        ' show which source LoadSettings takes.
        SBOTools.LogInFile = False : SBOTools.LogInDB = True : SBOTools.LogLevel = 1
        SBOTools.LogAutoType = SBOTools.EnumLogType.LogAll
        SBOTools.LogFile = Path.Combine(Path.GetTempPath(), "i10_reg.log")
        SBOTools.SaveSettings("i10_logs")
        SBOTools.LogInFile = True : SBOTools.LogInDB = False : SBOTools.LogLevel = 9
        SBOTools.LogAutoType = SBOTools.EnumLogType.LogNone
        Exec("DELETE FROM ""@IXVINOR_SBOTLogP""")
        ' There is one row for all users and one for this user. The user row is the more specific:
        ' its level 2 wins, its '-' and -1 keep the registry's False, True and LogAll, and its
        ' %temp% path expands.
        Exec("INSERT INTO ""@IXVINOR_SBOTLogP"" (Code, Name, U_Username, U_Hostname, U_LogInFile, U_LogInDB, U_LogLevel, U_LogAutoType, U_LogFile) VALUES " &
             "('1', '1', '*', '*', 'Y', 'N', 4, 2, 'i10_all.log'), " &
             "('2', '2', '" & Environment.UserName & "', '*', '-', '-', 2, -1, '%temp%/i10_user.log')")
        SBOTools.LoadSettings("i10_logs")
        Assert.False(SBOTools.LogInFile)
        Assert.True(SBOTools.LogInDB)
        Assert.Equal(2, SBOTools.LogLevel)
        Assert.Equal(SBOTools.EnumLogType.LogAll, SBOTools.LogAutoType)
        Assert.Equal(Path.Combine(Path.GetTempPath(), "i10_user.log"), SBOTools.LogFile)
    End Sub

    <Fact>
    Public Sub AddLog_WritesTheFileAndTheCompanyUpToTheLevel()
        Assert.True(SBOTools.InitLogTable())
        Exec("DELETE FROM ""@IXVINOR_SBOTLog""")
        SBOTools.LogInFile = True : SBOTools.LogInDB = True : SBOTools.LogLevel = 2
        ' Level 2 is within LogLevel, so it is written; level 3 is above it and is dropped.
        SBOTools.AddLog("i10 deux", 2)
        SBOTools.AddLog("i10 trois", 3)
        ' A message-type entry is written at level 0 with its type name, where a plain entry shows
        ' -1 as its type.
        SBOTools.AddLog("i10 l'avertissement", smt_Warning)
        Dim text = File.ReadAllText(Log)
        Assert.Contains(" - 2 - -1 - manager - " & Environment.UserName & " - " & Environment.MachineName & " - i10 deux", text)
        Assert.Contains(" - 0 - smt_Warning - manager - ", text)
        Assert.DoesNotContain("i10 trois", text)
        ' Codes are numbered from 1 after the table was emptied and padded to eight digits. The
        ' apostrophe must reach the table intact.
        Assert.Equal({"00000001|i10 deux|2|-1", "00000002|i10 l'avertissement|0|smt_Warning"},
                     Rows("SELECT Code, U_Details, U_Level, U_TypeSBO FROM ""@IXVINOR_SBOTLog"" ORDER BY Code"))
    End Sub

    <Fact>
    Public Sub AddLog_OnAHanaCompany_SendsOneHanaInsertThatNumbersTheEntries()
        Assert.True(SBOTools.InitLogTable())
        Exec("DELETE FROM ""@IXVINOR_SBOTLog""")
        SBOTools.LogInFile = False : SBOTools.LogInDB = True : SBOTools.LogLevel = 3
        ' The HANA flag changes how the log insert is written. The Finally block sets it back, so
        ' other tests use the default.
        SBOTools.IsB1HVersion = True
        Dim sent As String
        Try
            ' This entry is written at once; the next one, inside the transaction, is queued.
            SBOTools.AddLog("i10 hana", 1)
            SBOTools.StartTransaction()
            SBOTools.AddLog("i10 l'entrée", 2)
            ' logs holds the queued statements, and its first item is the insert for the entry
            ' written inside the transaction.
            sent = SBOTools.logs(1)
            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit)
        Finally
            SBOTools.IsB1HVersion = False
        End Try
        ' No T-SQL batch: no transaction, variable nor bracketed name.
        Assert.DoesNotMatch("(?i)\[|@NextCode|begin tran", sent)
        ' Both entries get numbered codes, and the apostrophe survives the HANA insert.
        Assert.Equal({"00000001|i10 hana", "00000002|i10 l'entrée"}, Rows("SELECT Code, U_Details FROM ""@IXVINOR_SBOTLog"" ORDER BY Code"))
    End Sub

    <Fact>
    Public Sub ShowMenus_WritesTheClientsMenuTreeToTheLog()
        SBOTools.LogInFile = True : SBOTools.LogInDB = False
        SBOTools.ShowMenus()
        Dim text = File.ReadAllText(Log)
        ' Each menu goes on its own line as "ID : label", indented by its depth; 1281 sits two
        ' spaces deeper than 1280.
        Assert.Contains(" -   1280 : Données" & vbCrLf, text)
        Assert.Contains(" -     1281 : Rechercher" & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub LogSystemInfos_WritesTheMachineAtLevelThree()
        SBOTools.LogInFile = True : SBOTools.LogInDB = False : SBOTools.LogLevel = 3
        ' The machine details are logged at level 3, so LogLevel must be at least 3 for them to
        ' appear.
        SBOTools.LogSystemInfos()
        Assert.Contains("Machine : " & Environment.MachineName, File.ReadAllText(Log))
    End Sub

    <Fact>
    Public Sub StatusBar_ShowsEveryMessageAndLogsTheTypesLogAutoTypeNames()
        SBOTools.LogInFile = True : SBOTools.LogInDB = False : SBOTools.LogLevel = 3
        ' All four messages are shown, but only the warning and the error are logged. Plain
        ' success messages are not.
        SBOTools.LogAutoType = SBOTools.EnumLogType.LogWarningAndError
        Dim bar = Shown(Sub()
                            SBOTools.StatusBarSetText("i10 fait")
                            SBOTools.StatusBarSetText("i10 attention", Type:=smt_Warning)
                            ' SetStatusBarMessage shows an error by default; with IsError False it
                            ' shows the success type, as the last call expects.
                            SBOTools.SetStatusBarMessage("i10 erreur")
                            SBOTools.SetStatusBarMessage("i10 info", IsError:=False)
                        End Sub)
        Assert.Contains("[status bar smt_Success] i10 fait", bar)
        Assert.Contains("[status bar smt_Warning] i10 attention", bar)
        Assert.Contains("[status bar smt_Error] i10 erreur", bar)
        Assert.Contains("[status bar smt_Success] i10 info", bar)
        Dim text = File.ReadAllText(Log)
        Assert.Contains(" - 1 - smt_Warning - ", text)
        Assert.Contains(" - 0 - smt_Error - ", text)
        Assert.DoesNotContain("i10 fait", text)
        Assert.DoesNotContain("i10 info", text)
    End Sub

    <Fact>
    Public Sub SetMessageBox_ShowsTheTextInTheDialogAndTheStatusBar()
        Dim seen As String = Nothing
        ' Drive runs inside Shown, so the status-bar text the dialog also sends is captured. The
        ' Func returns 0 only because Drive needs a result.
        Dim bar = Shown(Sub() Drive(Function()
                                        SBOTools.SetMessageBox("i10 texte", "i10 titre")
                                        Return 0
                                    End Function,
                                    [On]("MessageBox", Sub(f)
                                                           seen = f.Text & "|" & Ctl(Of TextBox)(f, "TextBox1").Text
                                                           Ctl(Of Button)(f, "bOk").PerformClick()
                                                       End Sub)))
        Assert.Equal("i10 titre|i10 texte", seen)
        Assert.Contains("[status bar smt_Warning] i10 texte", bar)
    End Sub

    <Fact>
    Public Sub Transaction_RollBackUndoesTheWorkRestoresTheLinksAndWritesTheQueuedLogs()
        Assert.True(SBOTools.InitLogTable())
        Exec("DELETE FROM ""@IXVINOR_SBOTLog""")
        SBOTools.LogInFile = False : SBOTools.LogInDB = True : SBOTools.LogLevel = 3
        SBOTools.colBackupLinkServiceContract.Clear()
        ' This link exists before the transaction, so the rollback must keep it while dropping the
        ' one added during the transaction.
        SBOTools.colBackupLinkServiceContract.Add("avant", "k1")
        SBOTools.StartTransaction()
        SBOTools.colBackupLinkServiceContract.Add("pendant", "k2")
        ' SQLExec runs inside the transaction just started, so the rollback undoes this insert,
        ' unlike Exec.
        SBOTools.SQLExec("INSERT INTO ""@IXVINOR_SBOTLogP"" (Code, Name) VALUES ('i10tx', 'i10tx')")
        SBOTools.AddLog("i10 pendant", 1)
        ' Inside a transaction the log entry is only queued, so the table stays empty.
        Assert.Equal(1, SBOTools.logs.Count)
        Assert.Empty(Rows("SELECT 1 FROM ""@IXVINOR_SBOTLog"""))
        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
        Assert.Empty(Rows("SELECT 1 FROM ""@IXVINOR_SBOTLogP"" WHERE Code = 'i10tx'"))
        Assert.Equal(1, SBOTools.colBackupLinkServiceContract.Count)
        Assert.Equal("avant", SBOTools.colBackupLinkServiceContract("k1"))
        Assert.Equal(0, SBOTools.logs.Count)
        ' After the rollback the queue is empty, and the queued entry was written, followed by the
        ' rollback's own entry.
        Assert.Equal({"i10 pendant", "Rollback effectué"}, Rows("SELECT U_Details FROM ""@IXVINOR_SBOTLog"" ORDER BY Code"))
    End Sub

    <Fact>
    Public Sub Transaction_CommitKeepsTheWorkAndTheLinksAndFlushesTheLog_ASecondStartOrAStrayEndThrows()
        Assert.True(SBOTools.InitLogTable())
        Exec("DELETE FROM ""@IXVINOR_SBOTLog""")
        SBOTools.LogInFile = False : SBOTools.LogInDB = True : SBOTools.LogLevel = 3
        SBOTools.colBackupLinkServiceContract.Clear()
        SBOTools.StartTransaction()
        ' A second start throws and logs its failure; after the commit, that failure is the only
        ' entry in the table.
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.StartTransaction())
        SBOTools.colBackupLinkServiceContract.Add("pendant", "k2")
        ' Any leftover row from an earlier failed run is deleted first, so the insert cannot clash
        ' with it.
        SBOTools.SQLExec("DELETE FROM ""@IXVINOR_SBOTLogP"" WHERE Code = 'i10cm'")
        SBOTools.SQLExec("INSERT INTO ""@IXVINOR_SBOTLogP"" (Code, Name) VALUES ('i10cm', 'i10cm')")
        SBOTools.EndTransaction(BoWfTransOpt.wf_Commit)
        Assert.Single(Rows("SELECT 1 FROM ""@IXVINOR_SBOTLogP"" WHERE Code = 'i10cm'"))
        Exec("DELETE FROM ""@IXVINOR_SBOTLogP"" WHERE Code = 'i10cm'")
        Assert.Equal("pendant", SBOTools.colBackupLinkServiceContract("k2"))
        Assert.Equal({"Tentative de début de transaction échouée : transaction déjà ouverte"}, Rows("SELECT U_Details FROM ""@IXVINOR_SBOTLog"""))
        ' With no transaction open, a stray end throws.
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.EndTransaction(BoWfTransOpt.wf_Commit))
    End Sub
#End Region

#Region "Metadata"
    <Fact>
    Public Sub Metadata_TablesFieldsAndValidValuesOfTheToolsAreFoundAndDescribed()
        Assert.True(SBOTools.InitIXVINOR_SBOTSQL())
        Assert.True(SBOTools.initIXVINOR_SBO_READPARAMS())
        Assert.True(SBOTools.InitLogTable())
        Dim modif As Boolean
        ' modif is passed by reference; its value is not checked.
        SBOTools.CheckInstallSBOTParams(modif)
        ' Table lookups ignore case, as the lower-case name shows.
        Assert.True(SBOTools.UDTExists("ixvinor_sbotsql"))
        Assert.True(SBOTools.UDTExists("IXVINOR_SBO_READPARAMS"))
        Assert.False(SBOTools.UDTExists("IXVINOR_I10NONE"))
        ' Field names are accepted with the U_ prefix here and without it at 805.
        Assert.True(SBOTools.UDFExists("IXVINOR_SBOTPARAMS", "U_CORRDOC_EXCL"))
        Assert.False(SBOTools.UDFExists("IXVINOR_SBOTPARAMS", "I10NONE"))
        Dim t = SBOTools.SBOcomp.UserTables.Item("IXVINOR_SBOTSQL")
        Assert.True(SBOTools.UDFExists(t, "SQLPass"))
        Assert.False(SBOTools.UDFExists(t, "I10NONE"))
        ' The valid value is found in lower case.
        Assert.True(SBOTools.ValidValueExists("IXVINOR_SBOTLogP", "U_LogInDB", "y"))
        Assert.False(SBOTools.ValidValueExists("IXVINOR_SBOTLogP", "LogInDB", "Z"))
        Assert.Equal("params SQL de IXVINOR_SBOTools", SBOTools.GetUDTDescription("IXVINOR_SBOTSQL"))
        ' A missing table gives no description; a missing field gives size -1 and field ID -1.
        Assert.Null(SBOTools.GetUDTDescription("IXVINOR_I10NONE"))
        Assert.Equal("Password SQL", SBOTools.GetUDFDescription("IXVINOR_SBOTSQL", "SQLPass"))
        Assert.Equal(250, SBOTools.GetUDFSize("IXVINOR_SBOTSQL", "SQLPass"))
        Assert.Equal(-1, SBOTools.GetUDFSize("IXVINOR_SBOTSQL", "I10NONE"))
        Assert.Equal(1, SBOTools.GetFieldID("IXVINOR_SBOTSQL", "U_SQLPass"))
        Assert.Equal(-1, SBOTools.GetFieldID("IXVINOR_SBOTSQL", "I10NONE"))
        Dim num = CInt(Rows("SELECT TblNum FROM OUTB WHERE TableName = 'IXVINOR_SBOTSQL'")(0))
        ' The expected form ID is 11000 plus the table's TblNum, and a name written with "@" is
        ' accepted. A table that does not exist throws.
        Assert.Equal((11000 + num).ToString(), SBOTools.GetUserTableFormID("@IXVINOR_SBOTSQL"))
        Assert.ThrowsAny(Of Exception)(Function() SBOTools.GetUserTableFormID("IXVINOR_I10NONE"))
        ' Called again, each finds its table in place.
        Assert.True(SBOTools.InitIXVINOR_SBOTSQL())
        Assert.True(SBOTools.initIXVINOR_SBO_READPARAMS())
        SBOTools.CheckInstallSBOTParams(modif)
    End Sub

    <Fact>
    Public Sub Metadata_IndexesAreCreatedAndTablesAndFieldsRenamedResizedRemoved()
        Dim tmd As UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        ' A table left by a failed run is removed first. A fresh metadata object is then taken for
        ' the Add.
        If tmd.GetByKey("IXVINOR_I10M") Then Ok(tmd.Remove())
        tmd = SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        tmd.TableName = "IXVINOR_I10M" : tmd.TableDescription = "i10"
        Ok(tmd.Add())
        For Each f In {"Ref", "Qte", "Note"}
            Dim fmd As UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            fmd.TableName = "IXVINOR_I10M" : fmd.Name = f : fmd.Description = f : fmd.Type = BoFieldTypes.db_Alpha : fmd.EditSize = 20
            Ok(fmd.Add())
        Next
        Assert.False(SBOTools.IndexExists("IXVINOR_I10M", "I10K"))
        ' I10K is a unique index on two columns; I10K1 is a plain one on Qte.
        Ok(SBOTools.CreateIndex("IXVINOR_I10M", "I10K", "Ref, Qte", True))
        Ok(SBOTools.CreateIndex("IXVINOR_I10M", "I10K1", "Qte"))
        Assert.True(SBOTools.IndexExists("IXVINOR_I10M", "I10K"))
        ' IndexExists accepts the table name with "@" and the index name in any case.
        Assert.True(SBOTools.IndexExists("@IXVINOR_I10M", "i10k1"))
        ' The first index gets KeyID 1, and its columns get sub-keys 0 and 1 in the order they
        ' were listed.
        Assert.Equal({"0|Ref", "1|Qte"}, Rows("SELECT SubKeyID, ColAlias FROM UKD1 WHERE TableName = '@IXVINOR_I10M' AND KeyID = 1 ORDER BY SubKeyID"))
        Ok(SBOTools.RenameUDT("IXVINOR_I10M", "i10 renommée"))
        Assert.Equal("i10 renommée", SBOTools.GetUDTDescription("IXVINOR_I10M"))
        ' RenameUDF takes the field name with U_, while GetUDFDescription takes it without.
        Ok(SBOTools.RenameUDF("IXVINOR_I10M", "U_Ref", "i10 référence"))
        Assert.Equal("i10 référence", SBOTools.GetUDFDescription("IXVINOR_I10M", "Ref"))
        Ok(SBOTools.ResizeUDF("IXVINOR_I10M", "Ref", 40))
        Assert.Equal(40, SBOTools.GetUDFSize("IXVINOR_I10M", "Ref"))
        Ok(SBOTools.RemoveUDF("IXVINOR_I10M", "Note"))
        Assert.False(SBOTools.UDFExists("IXVINOR_I10M", "Note"))
        ' Removing the table leaves UDTExists False, so the next run starts clean.
        Ok(SBOTools.RemoveUDT("IXVINOR_I10M"))
        Assert.False(SBOTools.UDTExists("IXVINOR_I10M"))
    End Sub

    <Fact>
    Public Sub SQL_ObjectExist_FindsAViewAFunctionAndAProcedureByType()
        Exec("CREATE OR REPLACE VIEW i10_vue AS SELECT 1 AS a")
        Exec("CREATE OR REPLACE FUNCTION i10_fonction() RETURNS INT RETURN 1")
        Exec("CREATE OR REPLACE PROCEDURE i10_proc() SELECT 1")
        ' SQL_ObjectExist needs SQL credentials, so stored ones are cleared and these are set.
        ForgetCredentials()
        SBOTools.SQLLogin = SqlUser : SBOTools.SQLPassword = SqlPass
        Assert.True(SBOTools.SQL_ObjectExist("i10_vue", SBOTools.Sql_Object_Type.Vue))
        Assert.True(SBOTools.SQL_ObjectExist("i10_fonction", SBOTools.Sql_Object_Type.Fonction))
        Assert.True(SBOTools.SQL_ObjectExist("i10_proc", SBOTools.Sql_Object_Type.Procedure))
        ' The type must match: a view is not found as a procedure, nor a procedure as a function.
        Assert.False(SBOTools.SQL_ObjectExist("i10_vue", SBOTools.Sql_Object_Type.Procedure))
        Assert.False(SBOTools.SQL_ObjectExist("i10_proc", SBOTools.Sql_Object_Type.Fonction))
        Assert.False(SBOTools.SQL_ObjectExist("i10_aucun", SBOTools.Sql_Object_Type.Vue))
    End Sub
#End Region

#Region "Installer"
    <Fact>
    Public Sub CheckInstall_ShowsWhatIsMissing_CreatesItOnOkOnly_ThenFindsNothingMissing()
        Assert.True(SBOTools.InitIXVINOR_SBOTSQL())
        Dim tmd As UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        ' Leftovers from an earlier run are removed, so both items are missing when CheckInstall
        ' runs.
        If tmd.GetByKey("IXVINOR_I10INST") Then Assert.Equal(0, tmd.Remove())
        If SBOTools.UDFExists("IXVINOR_SBOTSQL", "I10Note") Then Assert.Equal(0, SBOTools.RemoveUDF("IXVINOR_SBOTSQL", "I10Note"))
        Dim defs = Path.Combine(Path.GetTempPath(), "i10_defs.txt")
        ' Each "TABLE;" line names the columns of the rows after it, and each row starts with its
        ' target table. The quoted description holds a semicolon yet must read as one field.
        File.WriteAllLines(defs, {
            "TABLE;TableName;Descr;TblNum;ObjectType;Archivable",
            "OUTB;IXVINOR_I10INST;i10 installée;0;0;N",
            "TABLE;TableID;FieldID;AliasID;Descr;TypeID;EditType;SizeID;EditSize;Dflt;NotNull;RTable",
            "CUFD;@IXVINOR_I10INST;0;Etat;i10 état;A;;1;1;O;N;",
            "CUFD;@IXVINOR_SBOTSQL;2;I10Note;""i10; note"";A;;30;30;;N;",
            "TABLE;TableID;FieldID;IndexID;FldValue;Descr",
            "UFD1;@IXVINOR_I10INST;0;0;O;Ouvert",
            "UFD1;@IXVINOR_I10INST;0;1;F;Fermé",
            "TABLE;TableName;KeyID;KeyName;UniqueKey",
            "OUKD;@IXVINOR_I10INST;1;I10ETAT;N",
            "TABLE;TableName;KeyID;SubKeyID;ColAlias",
            "UKD1;@IXVINOR_I10INST;1;0;Etat"}, Text.Encoding.UTF8)
        Dim listed As New List(Of String)
        ' The confirmation step records what the dialog lists, then presses the given button.
        Dim confirm = Function(pButton As String) [On]("frmConfirmeMetaData",
            Sub(f)
                listed.Clear()
                For Each it As ListViewItem In Ctl(Of ListView)(f, "lvElts").Items
                    listed.Add(it.Text & " " & it.SubItems(1).Text)
                Next
                Ctl(Of Button)(f, pButton).PerformClick()
            End Sub)
        ' After Cancel, CheckInstall returns False and a message box follows, which CloseMsgBox
        ' closes.
        Assert.False(Drive(Function() SBOTools.CheckInstall(defs), confirm("bAnnuler"), CloseMsgBox))
        ' The add-on's Application.Exit leaves a quit message: this test's process takes it and goes on.
        Application.DoEvents()
        ' Both missing items are listed, and nothing was created.
        Assert.Equal({"Table IXVINOR_I10INST", "Champs @IXVINOR_SBOTSQL.I10Note"}, listed)
        Assert.False(SBOTools.UDTExists("IXVINOR_I10INST"))
        Assert.False(SBOTools.UDFExists("IXVINOR_SBOTSQL", "I10Note"))
        ' After OK, the table, its field, its valid values and its index all exist, and the
        ' semicolon stays in the description.
        Assert.True(Drive(Function() SBOTools.CheckInstall(defs), confirm("bOK")))
        Assert.Equal("i10 installée", SBOTools.GetUDTDescription("IXVINOR_I10INST"))
        Assert.True(SBOTools.ValidValueExists("IXVINOR_I10INST", "Etat", "F"))
        Assert.True(SBOTools.IndexExists("IXVINOR_I10INST", "I10ETAT"))
        Assert.Equal("i10; note", SBOTools.GetUDFDescription("IXVINOR_SBOTSQL", "I10Note"))
        ' Nothing is missing now, so no dialog is expected and CheckInstall returns False.
        Assert.False(Drive(Function() SBOTools.CheckInstall(defs)))
    End Sub

    <Fact>
    Public Sub DoWhatToDo_ARefusedAddGivesBackTheClientsAutoRefresh()
        Assert.True(SBOTools.InitIXVINOR_SBOTSQL())
        Dim defs = Path.Combine(Path.GetTempPath(), "i10_defs_refused.txt")
        File.WriteAllLines(defs, {"TABLE;TableName;Descr;TblNum;ObjectType;Archivable", "OUTB;IXVINOR_SBOTSQL;i10 en double;0;0;N"}, Text.Encoding.UTF8)
        Dim m As New SBOTools.DI.UserMetaDataDefinitionsManager
        m.LoadDefs(defs)
        ' The table to create already exists, so the add is refused and DoWhatToDo throws.
        m.ColTablesToCreate.Add("IXVINOR_SBOTSQL")
        Assert.True(SBOTools.SBOapp.MetadataAutoRefresh)
        Assert.ThrowsAny(Of Exception)(Sub() m.DoWhatToDo())
        ' Even after the refusal the client's metadata auto-refresh is on again.
        Assert.True(SBOTools.SBOapp.MetadataAutoRefresh)
    End Sub
#End Region

#Region "Credentials"
    <Fact>
    Public Sub SQLPassword_IsStoredEncryptedAndReadBackFromEachPlace()
        Try
            ' Each mode stores both values, and each is read back in the same mode.
            For Each m In {SBOTools.enSQLSaveMode.Local_Registre, SBOTools.enSQLSaveMode.Global_Registre, SBOTools.enSQLSaveMode.Database}
                SBOTools.SQLSaveMode = m
                SBOTools.SQLLogin = "i10 login " & m.ToString()
                SBOTools.SQLPassword = "i10 p'ss " & m.ToString()
                Assert.Equal("i10 login " & m.ToString(), SBOTools.SQLLogin)
                Assert.Equal("i10 p'ss " & m.ToString(), SBOTools.SQLPassword)
            Next
            Assert.Equal("i10 login Local_Registre", ObsaTix.Objets.LocalGetSetting(App, "AuthSQL", "User"))
            Assert.Equal("i10 login Global_Registre", ObsaTix.Objets.GlobalGetSetting(App, "AuthSQL", "User"))
            Dim stored = {ObsaTix.Objets.LocalGetSetting(App, "AuthSQL", "Password"), ObsaTix.Objets.GlobalGetSetting(App, "AuthSQL", "Password"),
                          SBOTools.GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL""")}
            ' Every stored password differs from the plain one and is not empty.
            Assert.All(stored, Sub(s) Assert.DoesNotContain("i10", s))
            Assert.All(stored, Sub(s) Assert.NotEqual("", s))
            ' Auto reads the local registry first.
            SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Auto
            Assert.Equal("i10 p'ss Local_Registre", SBOTools.SQLPassword)
        Finally
            ' The Finally block clears every store, so later tests start with no credentials.
            ForgetCredentials()
        End Try
    End Sub

    <Fact>
    Public Sub GetADOcnx_AsksBothFieldsWhenNothingIsStoredThenOpensTheCompanyDatabase()
        ForgetCredentials()
        ' With nothing stored, the first dialog is filled with the login only. Its Save brings a
        ' message box, and a second dialog asks for the password.
        Dim cnx = Drive(Function() SBOTools.GetADOcnx(),
            [On]("AskSqlCon", Sub(f)
                                  Ctl(Of TextBox)(f, "tSQLLogin").Text = SqlUser
                                  Ctl(Of Button)(f, "bSave").PerformClick()
                              End Sub),
            CloseMsgBox,
            [On]("AskSqlCon", Sub(f)
                                  Ctl(Of TextBox)(f, "tSqlPass").Text = SqlPass
                                  Ctl(Of Button)(f, "bSave").PerformClick()
                              End Sub))
        ' The connection opens the company database.
        Assert.Equal(Db, cnx.Execute("SELECT DATABASE()").Fields.Item(0).Value)
        ' Kept in the company now: asked no more.
        Assert.Equal(SqlUser, SBOTools.GetSelect("SELECT ""U_SQLLogin"" FROM ""@IXVINOR_SBOTSQL"""))
        ' No dialog is expected now, since the credentials are stored. With the default arguments
        ' the string has a provider prefix.
        Assert.Equal("Provider=SQLNCLI11;Data Source=" & SBOTools.SBOcomp.Server & ";User ID=" & SqlUser & ";Password=" & SqlPass & ";Initial Catalog=" & Db,
                     Drive(Function() SBOTools.GetConnectionString()))
        ' With both arguments False the provider part is left out.
        Assert.Equal("Data Source=" & SBOTools.SBOcomp.Server & ";User ID=" & SqlUser & ";Password=" & SqlPass & ";Initial Catalog=" & Db,
                     SBOTools.GetConnectionString(False, False))
    End Sub

    <Fact>
    Public Sub DefineReadingCon_SavesTheParametersAndShowsThemAgain()
        Assert.True(SBOTools.initIXVINOR_SBO_READPARAMS())
        Exec("DELETE FROM ""@IXVINOR_SBO_READPARAMS"" WHERE Code = 'i10app'")
        ' bEnd saves the parameters, and DefineReadingCon returns True.
        Assert.True(Drive(Function() SBOTools.DefineReadingCon("i10app"),
            [On]("frmReadingParams", Sub(f)
                                         Ctl(Of CheckBox)(f, "cReadingActive").Checked = True
                                         Ctl(Of TextBox)(f, "tSQLServer2").Text = "i10-hana"
                                         Ctl(Of TextBox)(f, "tPort").Text = "30015"
                                         Ctl(Of TextBox)(f, "tSQLLogin2").Text = "READER"
                                         Ctl(Of TextBox)(f, "tSQLPassword2").Text = "i10 secret"
                                         Ctl(Of Button)(f, "bEnd").PerformClick()
                                     End Sub)))
        Dim seen As String = Nothing
        ' Reopening shows the saved values, and Annuler makes DefineReadingCon return False.
        Assert.False(Drive(Function() SBOTools.DefineReadingCon("i10app"),
            [On]("frmReadingParams", Sub(f)
                                         seen = String.Join("|", Ctl(Of CheckBox)(f, "cReadingActive").Checked, Ctl(Of TextBox)(f, "tSQLServer2").Text,
                                                            Ctl(Of TextBox)(f, "tPort").Text, Ctl(Of TextBox)(f, "tSQLLogin2").Text, Ctl(Of TextBox)(f, "tSQLPassword2").Text)
                                         Ctl(Of Button)(f, "bAnnuler").PerformClick()
                                     End Sub)))
        Assert.Equal("True|i10-hana|30015|READER|i10 secret", seen)
        ' The password is not kept as plain text in the table.
        Assert.DoesNotContain("i10 secret", Rows("SELECT U_Password FROM ""@IXVINOR_SBO_READPARAMS"" WHERE Code = 'i10app'")(0))
    End Sub
#End Region

End Class
