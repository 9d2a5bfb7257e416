Imports LorriNo
Imports System.Windows.Forms
Imports MySqlConnector

''' <summary>A fresh company i14_docmon with two quotations (DocNum 101 and 102, series 1), the client's
''' session connected to it; the monitor is unhooked from the client afterwards.</summary>
Public Class DocMonitorCompany
    Implements IDisposable
    ''' <summary>
    ''' The company database, which every test in the class shares.
    ''' </summary>
    Public Const Db = "i14_docmon"

    Public Sub New()
        ' The fixture is built once for the class, so the company is dropped and created afresh
        ' only once, with the two quotations that Load's DocEntry 1 and 2 refer to.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", Db)
        Using cn = MariaDbBridge.Db.Open("", Db)
            MariaDbBridge.Db.Execute(cn, "DROP DATABASE " & Db)
        End Using
        ' On failure, Connect's error text is shown.
        Assert.True(SBOTools.Connect("i14"), SBOTools.LastErrorString)
        DocMonitorTests.Sql("INSERT INTO OQUT (DocEntry, DocNum, Series) VALUES (1, 101, 1), (2, 102, 1)")
        ' The monitor starts with no company, so Start's Init sets it.
        clsDocMonitor.SBOcomp = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose stops the timer and resets the monitor's shared state, so later test classes do
        ' not inherit this session's hooks.
        clsDocMonitor.SetTimerAutoActu(0)
        clsDocMonitor.SBOapp = Nothing
        clsDocMonitor.SBOcomp = Nothing
        clsDocMonitor.UseADOcnx = False
    End Sub
End Class

''' <summary>clsDocMonitor as its Init sets it going in the client's session, and its public calls as
''' another application makes them, through the data API and through an ADO connection.</summary>
Public Class DocMonitorTests
    Implements IClassFixture(Of DocMonitorCompany)

    ''' <summary>
    ''' This session's host and process id, as the rows store them. Rows shows them as "me".
    ''' </summary>
    Private Shared ReadOnly Me_ As String = Environment.MachineName & "/" & Process.GetCurrentProcess().Id

    Public Shared Sub Sql(s As String)
        Using cn = MariaDbBridge.Db.Open("", DocMonitorCompany.Db)
            MariaDbBridge.Db.Execute(cn, s)
        End Using
    End Sub

    ''' <summary>The rows of the table, "app series docnum host/process" each, by Code.</summary>
    Private Shared Function Rows() As String
        Dim l As New List(Of String)
        ' The Codes are numbered in insert order, so ordering by Code lists the rows in the order
        ' they were written.
        Using cn = MariaDbBridge.Db.Open("", DocMonitorCompany.Db), c As New MySqlCommand("SELECT CONCAT(U_AppName, ' ', U_Series, ' ', U_DocNum, ' ', U_HostName, '/', U_ProcessID) FROM [@IXVINOR_DocOuverts] ORDER BY Code", cn), r = c.ExecuteReader()
            While r.Read()
                l.Add(r.GetString(0).Replace(Me_, "me"))
            End While
        End Using
        Return String.Join("; ", l)
    End Function

    ''' <summary>A row of another session (host and process), last seen that many seconds ago.</summary>
    Private Shared Sub Other(app As String, docNum As Integer, Optional host As String = "poste2", Optional pid As Integer = 4242, Optional age As Integer = 0)
        ' The next Code is the largest Code plus one, padded to eight digits: an empty table gives
        ' 00000001 and 00000002 gives 00000003. The LEFT JOIN with GROUP BY t yields one row even
        ' on an empty table. FirstSeen and LastSeen are both NOW minus age seconds.
        Sql("INSERT INTO [@IXVINOR_DocOuverts] (Code, Name, U_AppName, U_HostName, U_ProcessID, U_LoginWin, U_LoginSBO, U_Series, U_DocNum, U_FirstSeen, U_LastSeen) " &
            "SELECT LPAD(COALESCE(MAX(CAST(Code AS INT)), 0) + 1, 8, '0'), '', '" & app & "', '" & host & "', '" & pid & "', '" & Environment.UserName & "', 'paul', '1', '" & docNum & "', " &
            "t, t FROM (SELECT DATE_FORMAT(NOW() - INTERVAL " & age & " SECOND, '%Y-%m-%d %H:%i:%s') t) n LEFT JOIN [@IXVINOR_DocOuverts] ON 1 = 1 GROUP BY t")
    End Sub

    ''' <summary>Init in the client's session (through ADO when asked), with no 149 form open and no row.</summary>
    Private Shared Sub Start(Optional dansSAP As clsDocMonitor.en_TypeAction = clsDocMonitor.en_TypeAction.Informe, Optional timer As Integer = 60, Optional ado As Boolean = False)
        Dim forms = SBOTools.SBOapp.Forms
        ' Closing a form removes it from the collection, so the loop walks the indexes downward.
        For i = forms.Count - 1 To 0 Step -1
            If forms.Item(i).TypeEx = "149" Then forms.Item(i).Close()
        Next
        clsDocMonitor.UseADOcnx = False
        Dim cn As ADODB.Connection = Nothing
        If ado Then
            cn = New ADODB.Connection
            cn.ConnectionString = "Provider=SQLNCLI11;Integrated Security=SSPI;Data Source=" & MariaDbBridge.Db.DefaultServer & ";Initial Catalog=" & DocMonitorCompany.Db
            cn.Open()
        End If
        ' The third argument sets the action for a quotation already open in another application,
        ' Bloque here. Timer is the refresh period, and cn is the ADO connection, or Nothing.
        clsDocMonitor.Init(Nothing, dansSAP, clsDocMonitor.en_TypeAction.Bloque, timer, False, cn)
        ' Rows are deleted after Init, so each test starts from an empty table whatever Init
        ' wrote.
        Sql("DELETE FROM [@IXVINOR_DocOuverts]")
    End Sub

    Private Shared Function Load(Optional docEntry As String = "1", Optional f As SAPbouiCOM.Form = Nothing) As SAPbouiCOM.Form
        ' A new quotation form (type 149) is opened unless one is given, so Load("2", Load("1"))
        ' moves the same form on.
        If f Is Nothing Then f = SBOTools.SBOapp.UserOpenForm("149")
        SBOTools.SBOapp.UserLoadDocument(f.UniqueID, docEntry)
        Return f
    End Function

    <Fact>
    Public Sub Init_CreatesTableFieldsAndIndexOnce_AndSetsActionsAndTimer()
        Start(clsDocMonitor.en_TypeAction.Ignore, 7)
        Using cn = MariaDbBridge.Db.Open("", DocMonitorCompany.Db), c As New MySqlCommand(
            "SELECT (SELECT COUNT(*) FROM OUTB WHERE TableName = 'IXVINOR_DocOuverts'), (SELECT GROUP_CONCAT(AliasID ORDER BY FieldID) FROM CUFD WHERE TableID = '@IXVINOR_DocOuverts'), " &
            "(SELECT COUNT(*) FROM OUKD WHERE TableName = '@IXVINOR_DocOuverts' AND KeyName = 'ixDocNum')", cn), r = c.ExecuteReader()
            r.Read()
            ' One user table, its nine fields in FieldID order and the ixDocNum key, each created
            ' once.
            Assert.Equal("1 AppName,HostName,ProcessID,LoginWin,LoginSBO,Series,DocNum,FirstSeen,LastSeen 1", r.GetInt32(0) & " " & r.GetString(1) & " " & r.GetInt32(2))
        End Using
        Assert.False(clsDocMonitor.CheckInstall())
        Assert.Equal(clsDocMonitor.en_TypeAction.Bloque, clsDocMonitor.ActionOuvertureSAP_DevisDejaOuvertDansAutre)
        ' The 7-second period becomes an Interval of 7000 ms.
        Assert.True(clsDocMonitor.TimerAutoActu.Enabled AndAlso clsDocMonitor.TimerAutoActu.Interval = 7000)
    End Sub

    <Fact>
    Public Sub LoadingAQuotation_WritesItOpenForThisSession()
        Start()
        Load()
        ' DocEntry 1 is DocNum 101 in series 1, written for this session.
        Assert.Equal("SAP 1 101 me", Rows())
    End Sub

    <Fact>
    Public Sub QuotationOpenElsewhere_WarnsAndBlocksWithBloque()
        Start(clsDocMonitor.en_TypeAction.Informe)
        Other("SAP", 101)
        Other("Devis", 102)
        Dim out As New IO.StringWriter, was = Console.Out
        ' Message boxes of the client land on the console, so they are captured here.
        Console.SetOut(out)
        Try
            Assert.True(Load("1").Items.Item("1").Enabled)
            ' Both documents warn, but only 102 is blocked: the Devis row meets the Bloque action
            ' given by Start, and the SAP row on 101 only meets Informe.
            Assert.False(Load("2").Items.Item("1").Enabled)
        Finally
            Console.SetOut(was)
        End Try
        Assert.Equal("[message box] Ce document est déjà ouvert par '" & Environment.UserName & "' dans SAP avec le login 'paul' sur le poste 'poste2'" & vbLf &
                     "[message box] Ce document est déjà ouvert par '" & Environment.UserName & "' dans Devis avec le login 'paul' sur le poste 'poste2'", out.ToString().Trim().Replace(vbCr, ""))
        ' A row for this session is written for 101 only; the blocked 102 is not written.
        Assert.Equal("SAP 1 101 poste2/4242; Devis 1 102 poste2/4242; SAP 1 101 me", Rows())
    End Sub

    <Fact>
    Public Sub BlockedForm_MovingOn_LeavesTheOtherSessionsRow()
        Start(clsDocMonitor.en_TypeAction.Bloque)
        Other("SAP", 101)
        ' Document 101 is open in SAP elsewhere and is blocked. Moving the same form on to 102
        ' writes 102 for this session and leaves the other session's row alone.
        Load("2", Load("1"))
        Assert.Equal("SAP 1 101 poste2/4242; SAP 1 102 me", Rows())
    End Sub

    <Fact>
    Public Sub ClosingTheForm_OrFindOrAdd_WritesItClosed()
        Start()
        SBOTools.SBOapp.UserCloseForm(Load().UniqueID)
        Assert.Equal("", Rows())
        ' Per the test name, these menus are Find and Add. Each one leaves the document, and its
        ' row goes.
        For Each menu In {"1281", "1282"}
            Load()
            SBOTools.SBOapp.UserChooseMenu(menu)
            Assert.Equal("", Rows())
        Next
    End Sub

    <Fact>
    Public Sub Timer_WritesTheOpenFormsAgain()
        Start(timer:=1)
        Load()
        Sql("DELETE FROM [@IXVINOR_DocOuverts]")
        ' A row for 102 under this very host and process, which this session has no form open for.
        Other("SAP", 102, Environment.MachineName, Process.GetCurrentProcess().Id)
        Dim sw = Stopwatch.StartNew()
        ' DoEvents lets the forms timer tick. The loop waits up to 5 s for the rewrite, which
        ' keeps only the open 101 and drops the 102 row.
        Do While Rows() <> "SAP 1 101 me" AndAlso sw.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Assert.Equal("SAP 1 101 me", Rows())
    End Sub

    ' The public calls, as another application makes them: through the data API, then through the ADO
    ' connection that Init accepts.

    <Fact>
    Public Sub WriteOpen_NumbersItsRowsAndStampsThisSession()
        ' Each case runs first through the data API, then through the ADO connection given to
        ' Init.
        For Each ado In {False, True}
            Start(ado:=ado)
            Other("Devis", 102)
            clsDocMonitor.WriteOpen("Devis", 1, 101)
            clsDocMonitor.WriteOpen("Devis", 2, 101)
            Using cn = MariaDbBridge.Db.Open("", DocMonitorCompany.Db), c As New MySqlCommand(
                "SELECT GROUP_CONCAT(CONCAT(Code, Name, U_LoginWin, U_LoginSBO, U_FirstSeen = U_LastSeen) ORDER BY Code) FROM [@IXVINOR_DocOuverts] WHERE U_DocNum = '101'", cn)
                ' The other session took 00000001, so this session's rows take 00000002 and
                ' 00000003. Name repeats Code, LoginSBO is manager, and FirstSeen = LastSeen gives
                ' 1.
                Assert.Equal("0000000200000002" & Environment.UserName & "manager1,0000000300000003" & Environment.UserName & "manager1", c.ExecuteScalar())
            End Using
            Assert.Equal("Devis 1 102 poste2/4242; Devis 1 101 me; Devis 2 101 me", Rows())
        Next
    End Sub

    <Fact>
    Public Sub WriteOpen_AtTheSameMomentAsAnotherSession_TakesTheNextCode()
        Start()
        Other("SAP", 102)
        Using cn = MariaDbBridge.Db.Open("", DocMonitorCompany.Db)
            ' The other session has taken Code 2 and not yet committed.
            MariaDbBridge.Db.Execute(cn, "START TRANSACTION")
            ' Code 00000002 is held by an uncommitted insert.
            MariaDbBridge.Db.Execute(cn, "INSERT INTO [@IXVINOR_DocOuverts] (Code, Name, U_AppName, U_HostName, U_ProcessID, U_Series, U_DocNum) VALUES ('00000002', '00000002', 'SAP', 'poste2', '4242', '1', '101')")
            Dim mine = Threading.Tasks.Task.Run(Sub() clsDocMonitor.WriteOpen("Devis", 1, 101))
            ' The pause makes this session's WriteOpen meet the uncommitted row.
            Threading.Thread.Sleep(1000)
            MariaDbBridge.Db.Execute(cn, "COMMIT")
            mine.Wait()
        End Using
        ' After the commit, this session's row takes 00000003 instead of colliding on 00000002.
        Assert.Equal("SAP 1 102 poste2/4242; SAP 1 101 poste2/4242; Devis 1 101 me", Rows())
    End Sub

    <Fact>
    Public Sub WriteUpdate_RefreshesTheRowsOfThatDocument()
        For Each ado In {False, True}
            Start(ado:=ado)
            ' All three rows are 600 s old, beyond the 60 s limit used below.
            Other("Devis", 101, age:=600)
            Other("SAP", 101, age:=600)
            Other("Devis", 102, age:=600)
            clsDocMonitor.WriteUpdate("Devis", 1, 101)
            ' Only the Devis row of 101 was refreshed, so with a 60 s limit the SAP row is not
            ' seen and the Devis row is.
            Assert.Equal("", clsDocMonitor.GetOpenState(1, 101, 60, False, "SAP"))
            Assert.NotEqual("", clsDocMonitor.GetOpenState(1, 101, 60, False, "Devis"))
            ' With an empty app name and series -2, the Devis row of 102 in series 1 is still
            ' refreshed.
            clsDocMonitor.WriteUpdate("", -2, 102)
            Assert.NotEqual("", clsDocMonitor.GetOpenState(1, 102, 60))
        Next
    End Sub

    <Fact>
    Public Sub WriteClose_DeletesTheRowsOfThatDocument()
        For Each ado In {False, True}
            Start(ado:=ado)
            Other("Devis", 101)
            Other("SAP", 101)
            Other("Devis", 102)
            ' Only the Devis row of 101 goes. With series -1 and no app, the SAP row of 101 goes
            ' too, and 102 stays.
            clsDocMonitor.WriteClose(1, 101, "Devis")
            Assert.Equal("SAP 1 101 poste2/4242; Devis 1 102 poste2/4242", Rows())
            clsDocMonitor.WriteClose(-1, 101)
            Assert.Equal("Devis 1 102 poste2/4242", Rows())
        Next
    End Sub

    <Fact>
    Public Sub ClearForProcess_AndForMyProcess_DeleteThatProcesssRows()
        For Each ado In {False, True}
            Start(ado:=ado)
            Other("Devis", 101)
            Other("SAP", 102)
            clsDocMonitor.WriteOpen("Devis", 1, 101)
            clsDocMonitor.WriteOpen("SAP", 1, 102)
            ' Only the Devis row of process 4242 is removed; its SAP row stays.
            clsDocMonitor.ClearForProcess(4242, "Devis")
            Assert.Equal("SAP 1 102 poste2/4242; Devis 1 101 me; SAP 1 102 me", Rows())
            ' Without an app name, every row left to this process goes.
            clsDocMonitor.ClearForMyProcess("SAP")
            Assert.Equal("SAP 1 102 poste2/4242; Devis 1 101 me", Rows())
            clsDocMonitor.ClearForMyProcess()
            Assert.Equal("SAP 1 102 poste2/4242", Rows())
        Next
    End Sub

    <Fact>
    Public Sub ClearInexistantProcess_DropsTheRowsOfProcessesGoneOnThisHost()
        ' A process that has started and exited gives the id of a process that no longer runs.
        Dim gone = Process.Start("true")
        gone.WaitForExit()
        For Each ado In {False, True}
            Start(ado:=ado)
            Other("SAP", 101, Environment.MachineName, gone.Id)
            ' Process 1 on this host is still running, and poste2 is another host; both rows must
            ' stay.
            Other("SAP", 102, Environment.MachineName, 1)
            Other("SAP", 101)
            clsDocMonitor.WriteOpen("Devis", 1, 102)
            ' The session's Init runs it; another application calls it.
            If ado Then clsDocMonitor.ClearInexistantProcess() Else clsDocMonitor.Init()
            ' Only the row of the exited process on this host is dropped.
            Assert.Equal("SAP 1 102 " & Environment.MachineName & "/1; SAP 1 101 poste2/4242; Devis 1 102 me", Rows())
        Next
    End Sub

    <Fact>
    Public Sub ClearOlderThan_DropsTheRowsNotSeenSinceThen()
        For Each ado In {False, True}
            Start(ado:=ado)
            Other("Devis", 101, age:=400)
            Other("Devis", 102, age:=200)
            ' With a 300 s limit, the row seen 400 s ago is dropped and the one seen 200 s ago is
            ' kept.
            clsDocMonitor.ClearOlderThan(300)
            Assert.Equal("Devis 1 102 poste2/4242", Rows())
        Next
    End Sub

    <Fact>
    Public Sub GetOpenState_DescribesARowOfThatDocumentSeenInTime()
        For Each ado In {False, True}
            Start(ado:=ado)
            Other("Devis", 101, age:=120)
            Other("SAP", 101, age:=30)
            ' With the 60 s refresh period, the Devis row (120 s old) is too old and the SAP row
            ' (30 s) is described.
            Assert.Equal("Ce document est déjà ouvert par '" & Environment.UserName & "' dans SAP avec le login 'paul' sur le poste 'poste2'", clsDocMonitor.GetOpenState(1, "101"))
            ' With -1 for no age limit and SAP excluded, the Devis row is the one found.
            Assert.Contains("dans Devis", clsDocMonitor.GetOpenState(1, "101", -1, False, "", "SAP"))
            ' A 20 s limit excludes both rows.
            Assert.Equal("", clsDocMonitor.GetOpenState(1, "101", 20))
            Assert.Equal("", clsDocMonitor.GetOpenState(2, "101", -1, False))
        Next
        ' Init without a refresh period leaves a new timer stopped: its Interval sets no age limit.
        clsDocMonitor.TimerAutoActu.Dispose()
        clsDocMonitor.TimerAutoActu = Nothing
        Start(timer:=-1)
        Other("SAP", 101, age:=30)
        ' With the timer stopped, a 30-second-old row is still found.
        Assert.NotEqual("", clsDocMonitor.GetOpenState(1, "101"))
    End Sub

End Class
