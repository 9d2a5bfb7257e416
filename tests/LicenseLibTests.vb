Imports System.IO
Imports System.Windows.Forms
Imports LorriNo

''' <summary>LicenseLib behind its licence check: no licence of the product is made here, so what is
''' stored never verifies (Empty or Corrupted), and the licence server stand-in refuses every call.
''' The statuses that CheckLicense gives only after a valid signature (InvalidInstallNr, Expired,
''' TooManyUsers, InvalidUser, Valid) are not reached.</summary>
Public Class LicenseLibTests
    Implements IDisposable

    ''' <summary>
    ''' Swapped into LicenseLib.AppName for the duration of each test; Dispose puts the previous
    ''' name back.
    ''' </summary>
    Private Const App As String = "Lorri-Lic"
    ''' <summary>
    ''' Written to U_Expire by StoreLicence and asserted back after every load.
    ''' </summary>
    Private Shared ReadOnly Expiry As Date = #5/17/2031#
    ''' <summary>
    ''' The path the answered file dialogs choose and the import buttons read.
    ''' </summary>
    Private Shared ReadOnly LicFile As String = Path.Combine(Path.GetTempPath(), "i13_licence.txt")
    Private ReadOnly _appName As String

    ''' <summary>The company i13_lic with the licence table and no licence stored, in the database or in
    ''' the registry; the licence server stand-in runs.</summary>
    Public Sub New()
        ' Captured before the assignment below overwrites it.
        _appName = LicenseLib.AppName
        ' Mono's file dialog reopens the folder it showed last, from its own settings file; that folder may be gone.
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".mono", "mwf_config"))
        WebStandIns.Server.Start()
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "i13_lic")
        Assert.True(SBOTools.Connect("i13"), SBOTools.LastErrorString)
        LicenseLib.AppName = App
        ' Runs before the DELETE so the licence table exists to be emptied.
        LicenseLib.CheckInstall(False)
        Query("DELETE FROM ""@IXVINOR_LIC""")
        ' The registry signature is blanked too, so neither store holds a licence and CheckLicense
        ' starts from Empty.
        ObsaTix.Objets.GlobalSaveSetting(App, "Licence", "Signature", "", Nothing)
        ' A licence text whose signature (random bytes) does not verify.
        Dim sign(127) As Byte
        Call New Random().NextBytes(sign)
        ' Lines are joined with CRLF; the last holds "sign=" and the signature.
        File.WriteAllText(LicFile, String.Join(vbCrLf, {"Stand-in Company", "0000000000", App, "5", "17/05/2031 00:00:00", "", "sign=" & Convert.ToBase64String(sign)}))
    End Sub

    ''' <summary>The other tests find LicenseLib under the add-on's own name.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        LicenseLib.AppName = _appName
    End Sub

    Private Shared Function Query(pSql As String) As SAPbobsCOM.Recordset
        Dim rec As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rec.DoQuery(pSql)
        Return rec
    End Function

    ''' <summary>A licence row in the company, signed with text that does not verify.</summary>
    Private Shared Sub StoreLicence()
        ' The user table is opened by name without its "@"; queries use "@IXVINOR_LIC".
        Dim t = SBOTools.SBOcomp.UserTables.Item("IXVINOR_LIC")
        t.Code = "1" : t.Name = App
        t.UserFields.Fields.Item("U_InstallNr").Value = "0000000000"
        t.UserFields.Fields.Item("U_NbUsers").Value = 5
        t.UserFields.Fields.Item("U_Expire").Value = Expiry
        t.UserFields.Fields.Item("U_Options").Value = "opt1"
        t.UserFields.Fields.Item("U_Signature").Value = "bm90IGEgc2lnbmF0dXJl"
        ' Add returns 0 on success, otherwise an error code, which makes this assertion fail.
        Assert.Equal(0, t.Add())
    End Sub

    ''' <summary>What the client's message boxes said (the stand-in writes them to standard output).</summary>
    Private Shared Function ClientSaid(pAction As Action) As String
        Dim out = Console.Out, w As New StringWriter()
        Console.SetOut(w)
        Try
            pAction()
        Finally
            Console.SetOut(out)
        End Try
        ' Removing the prefix leaves each message followed by a newline, which the assertions
        ' expect.
        Return w.ToString().Replace("[message box] ", "")
    End Function

    ''' <summary>Runs pShow; from a timer of its modal loops, answers each Windows message box (its text goes
    ''' to Said) and file dialog (choosing LicFile, with the bubbles open at that moment going to Said); from
    ''' another (Mono fires no timer inside its own Tick), runs the steps, if any, one by one on the first open
    ''' form of type T, which it closes after the last.</summary>
    Private Shared Function Drive(Of T As Form)(pShow As Action, ParamArray pSteps() As Action(Of T)) As List(Of String)
        ' Steps are dequeued one per tick of the user timer, in the order given.
        Dim said As New List(Of String), steps As New Queue(Of Action(Of T))(pSteps)
        Dim dialogs As New System.Windows.Forms.Timer With {.Interval = 50}, user As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler dialogs.Tick,
            Sub()
                ' Only visible modal forms are handled; the ToArray snapshot keeps enumeration
                ' valid while forms close.
                For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso x.Modal).ToArray()
                    Dim open = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Open")
                    ' A message box is told by its type name; its first button is clicked after
                    ' its text is recorded.
                    If f.GetType().Name = "MessageBoxForm" Then
                        ' Mono's message box keeps its text in this field.
                        said.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                        f.Controls.OfType(Of Button).First().PerformClick()
                    ElseIf open IsNot Nothing Then
                        said.AddRange(Application.OpenForms.OfType(Of frmMessageBulle).Select(Function(b) b.Controls("Infos").Text))
                        f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = LicFile
                        open.PerformClick()
                    End If
                Next
            End Sub
        AddHandler user.Tick,
            Sub()
                Dim form = Application.OpenForms.OfType(Of T).FirstOrDefault()
                ' A form that is not yet shown is retried on the next tick instead of consuming a
                ' step.
                If form Is Nothing OrElse Not form.Visible Then Return
                ' After the last step the next tick closes the form, ending pShow's modal loop.
                If steps.Count = 0 Then form.Close() Else steps.Dequeue()(form)
            End Sub
        dialogs.Start()
        ' With no steps the user timer never starts, so nothing closes a form of type T.
        If pSteps.Length > 0 Then user.Start()
        Try
            pShow()
        Finally
            dialogs.Dispose() : user.Dispose()
        End Try
        Return said
    End Function

    Private Shared Function Ctl(Of C As Control)(pForm As Form, pName As String) As C
        Return CType(pForm.Controls.Find(pName, True)(0), C)
    End Function

    <Fact>
    Public Sub CheckInstall_CreatesTheLicenceTableItsFieldsAndTheUsersFlagOnce()
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "i13_install")
        ' The company database is dropped first so CheckInstall must create everything anew.
        Using cn = MariaDbBridge.Db.Open("", "i13_install")
            MariaDbBridge.Db.Execute(cn, "DROP DATABASE i13_install")
        End Using
        Assert.True(SBOTools.Connect("i13"), SBOTools.LastErrorString)
        Dim modif = False
        LicenseLib.CheckInstall(modif)
        ' The first call reports changes; the second reports none, showing the install is applied
        ' once.
        Assert.True(modif)
        modif = False
        LicenseLib.CheckInstall(modif)
        Assert.False(modif)
        ' Selecting every field proves the columns exist; EoF shows the new table is empty.
        Assert.True(Query("SELECT ""U_InstallNr"", ""U_NbUsers"", ""U_Expire"", ""U_Options"", ""U_Signature"" FROM ""@IXVINOR_LIC""").EoF)
        ' The users table carries the flag column and has at least one row.
        Assert.False(Query("SELECT ""U_IXVINOR_LicLorri_L"" FROM OUSR").EoF)
    End Sub

    <Fact>
    Public Sub Licence_KeepsItsFieldsInTheDatabaseAndTheRegistry()
        StoreLicence()
        Dim check = Sub()
                        ' Loading from either store leaves the status at ForValidate; the same
                        ' check follows each round trip.
                        Assert.Equal(LicenseLib.enLicenseStatut.ForValidate, LicenseLib.Statut)
                        Assert.Equal({"0000000000", "5", "opt1"}, {LicenseLib.InstallNr, LicenseLib.NbUsers.ToString, LicenseLib.Options})
                        Assert.Equal(Expiry, LicenseLib.ExpirationDate)
                    End Sub
        LicenseLib.LoadFromDB()
        check()
        LicenseLib.SaveInReg()
        ' With the database row gone, the registry copy alone must restore every field.
        Query("DELETE FROM ""@IXVINOR_LIC""")
        LicenseLib.LoadFromReg()
        check()
        LicenseLib.SaveInDb()
        LicenseLib.LoadFromDB()
        check()
        ' The signature text survives both trips unchanged.
        Assert.Equal("bm90IGEgc2lnbmF0dXJl", Query("SELECT ""U_Signature"" FROM ""@IXVINOR_LIC""").Fields.Item(0).Value)
    End Sub

    <Fact>
    Public Sub ImporteLicence_RefusesATextWithoutOrWithAFailingSignature()
        Dim text = File.ReadAllText(LicFile)
        Assert.Equal("Invalid license data", Assert.Throws(Of Exception)(Sub() LicenseLib.ImporteLicence(text)).Message)
        ' Without a sign= line the message is the same as with a failing signature.
        Assert.Equal("Invalid license data", Assert.Throws(Of Exception)(Sub() LicenseLib.ImporteLicence(text.Replace("sign=", ""))).Message)
        ' Neither refused import stored a row.
        Assert.True(Query("SELECT 1 FROM ""@IXVINOR_LIC""").EoF)
    End Sub

    ''' <summary>CheckLicense stops at its first check, the signature, unless the company's name holds "TEST".</summary>
    <Fact>
    Public Sub CheckLicense_IsEmptyWithNothingStoredAndCorruptedWhenTheSignatureFails()
        Assert.Equal(LicenseLib.enLicenseStatut.Empty, LicenseLib.CheckLicense())
        ' The registry store, empty from the constructor, also gives Empty.
        Assert.Equal(LicenseLib.enLicenseStatut.Empty, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre))
        StoreLicence()
        Assert.Equal(LicenseLib.enLicenseStatut.Corrupted, LicenseLib.CheckLicense())
        LicenseLib.SaveInReg()
        Assert.Equal(LicenseLib.enLicenseStatut.Corrupted, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre))
    End Sub

    <Fact>
    Public Sub VerifieImport_TellsTheUserInTheClientOrAWindow()
        Assert.Equal("La licence n'est pas valide." & vbLf, ClientSaid(Sub() LicenseLib.VerifieImport()))
        ' The registry variant shows its message in a Windows message box, which Drive answers and
        ' records.
        Assert.Equal({"La licence n'est pas valide."}, Drive(Of Form)(Sub() LicenseLib.VerifieImport(LicenseLib.en_StorageType.Registre)))
    End Sub

    <Fact>
    Public Sub LicenceServer_RefusesLicencesAndRequests()
        ' A well-formed number is still refused by the licence server started in the constructor.
        Assert.Equal("Numéro de licence invalide", Assert.Throws(Of Exception)(Sub() LicenseLib.HttpGetLicense("0123-4567-89ab-cdef-0123-4567-89ab-cdef")).Message)
        Assert.False(LicenseLib.SndDemande("user@example.com", True))
        Assert.False(LicenseLib.SndServiceDemande("user@example.com", "0000000000"))
    End Sub

    <Fact>
    Public Sub ShowFrmLicense_ShowsTheCompanyAndItsLicence()
        StoreLicence()
        ' Checking first sets the status that the form shows as "Licence corrompue".
        LicenseLib.CheckLicense()
        LicenseLib.ShowFrmLicense()
        Dim f = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_Licence", f.TypeEx)
        Assert.Equal("Licence " & App, f.Title)
        Assert.Equal({"Stand-in Company", "0000000000", "5", "17/05/2031", "Licence corrompue"},
                     {"lSociete", "lInstallNr", "lNbUsers", "lDateExpir", "lStatus"}.Select(Function(i) CType(f.Items.Item(i).Specific, SAPbouiCOM.StaticText).Caption))
        f.Close()
    End Sub

    <Fact>
    Public Sub LicenceForm_ButtonsAskTheServerOrImportAndTellTheUser()
        LicenseLib.ShowFrmLicense()
        Dim f = SBOTools.SBOapp.Forms.ActiveForm.UniqueID
        Dim app = SBOTools.SBOapp
        Dim said = ClientSaid(Sub()
                                  app.UserSetValue(f, "tLicNumber", "0123")
                                  app.UserPress(f, "bActiver")
                                  app.UserSetValue(f, "tLicNumber", "0123-4567-89ab-cdef-0123-4567-89ab-cdef")
                                  app.UserPress(f, "bActiver")
                                  app.UserSetValue(f, "tLicFile", LicFile)
                                  app.UserPress(f, "bImporter")
                                  app.UserSetValue(f, "tEmailDmd", "user@example.com")
                                  app.UserPress(f, "bDemande")
                                  app.UserSetValue(f, "tEMailDemo", "user")
                                  app.UserPress(f, "bDemo")
                              End Sub)
        ' One message per button press, each ending in a newline, hence the trailing "|": two
        ' refused numbers, a failing import, a refused request, a malformed address.
        Assert.Equal("Numéro de licence invalide|Numéro de licence invalide|Invalid license data|Une erreur s'est produite lors de la demande.|Adresse email incorrecte.|",
                     said.Replace(vbLf, "|"))
        ' Nothing the form did stored a licence.
        Assert.True(Query("SELECT 1 FROM ""@IXVINOR_LIC""").EoF)
        app.UserCloseForm(f)
    End Sub

    <Fact>
    Public Sub LicenceForm_BrowseShowsTheBubbleAndPutsTheChosenFileInTheForm()
        LicenseLib.ShowFrmLicense()
        Dim f = SBOTools.SBOapp.Forms.ActiveForm
        ' The bubble is open while the file dialog shows; Drive records it when it chooses
        ' LicFile.
        Assert.Equal({"Veuillez sélectionner le fichier de licence"}, Drive(Of Form)(Sub() SBOTools.SBOapp.UserPress(f.UniqueID, "bParcourir")))
        Assert.Equal(LicFile, CType(f.Items.Item("tLicFile").Specific, SAPbouiCOM.EditText).Value)
        ' Waits up to 10 s for the bubble to close by itself, pumping messages so it can.
        Dim gone = Now.AddSeconds(10)
        Do While Application.OpenForms.OfType(Of frmMessageBulle).Any() AndAlso Now < gone
            Application.DoEvents()
        Loop
        Assert.Empty(Application.OpenForms.OfType(Of frmMessageBulle))
        f.Close()
    End Sub

    <Fact>
    Public Sub LicenceForm_CloseButtonEndsTheAddOnsMessageLoop()
        LicenseLib.ShowFrmLicense()
        Dim f = SBOTools.SBOapp.Forms.ActiveForm.UniqueID
        Dim ended = True
        ' press fires once and stops itself; guard ends the loop after 10 s when the Close button
        ' did not.
        Dim press As New System.Windows.Forms.Timer With {.Interval = 50}, guard As New System.Windows.Forms.Timer With {.Interval = 10000}
        AddHandler press.Tick, Sub()
                                   press.Stop()
                                   SBOTools.SBOapp.UserPress(f, "2")
                               End Sub
        AddHandler guard.Tick, Sub()
                                   ended = False
                                   ' Sets ended False first, so the assertion fails when only the
                                   ' guard ended Application.Run.
                                   Application.ExitThread()
                               End Sub
        press.Start() : guard.Start()
        ' Run returns as soon as the Close button ends the loop, or when the guard does.
        Application.Run()
        press.Dispose() : guard.Dispose()
        Assert.True(ended)
    End Sub

    <Fact>
    Public Sub LicenceWindow_ShowsTheStoredLicenceAndItsButtonsTellTheUser()
        StoreLicence()
        LicenseLib.LoadFromDB()
        LicenseLib.SaveInReg()
        ' The window reads the registry copy, so the registry is the store checked here.
        LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre)
        Dim shown As String() = Nothing, unlocked = False
        Dim said = Drive(Of FrmLicServ)(AddressOf LicenseLib.ShowWindowsFrmLicense,
            Sub(w) shown = {w.Text, Ctl(Of TextBox)(w, "tInstallNr").Text, Ctl(Of TextBox)(w, "tNbUsers").Text, Ctl(Of TextBox)(w, "tDateExp").Text, Ctl(Of Label)(w, "tStatut").Text},
            Sub(w)
                Ctl(Of TextBox)(w, "tLicNumber").Text = "0123-4567"
                Ctl(Of Button)(w, "bActiver").PerformClick()
                Ctl(Of TextBox)(w, "tLicNumber").Text = "0123-4567-89ab-cdef-0123-4567-89ab-cdef"
                Ctl(Of Button)(w, "bActiver").PerformClick()
            End Sub,
            Sub(w) Ctl(Of Button)(w, "bParcourir").PerformClick(),
            Sub(w) Ctl(Of Button)(w, "bImporter").PerformClick(),
            Sub(w)
                Ctl(Of TextBox)(w, "tEmailDmd").Text = "user@example.com"
                Ctl(Of TextBox)(w, "tEMailDemo").Text = "user@example.com"
                Ctl(Of Button)(w, "bDemande").PerformClick()
                ' The install number field becomes editable after the first request, which asks
                ' for it.
                unlocked = Not Ctl(Of TextBox)(w, "tInstallNr").ReadOnly
                Ctl(Of TextBox)(w, "tInstallNr").Text = "1111111111"
                Ctl(Of Button)(w, "bDemande").PerformClick()
            End Sub,
            Sub(w)
                Ctl(Of Button)(w, "bDemo").PerformClick()
                Ctl(Of Button)(w, "bDemo").PerformClick()
            End Sub)
        Assert.Equal({"Licence " & App, "0000000000", "5", "17/05/2031", "Licence corrompue"}, shown)
        Assert.True(unlocked)
        Dim ask = "Veuillez saisir le numéro d'installation du serveur de licence.", refused = "Une erreur s'est produite lors de la demande."
        ' Messages arrive in click order: two refused numbers, the failing import, then for each
        ' request the ask on the first click and the refusal on the second.
        Assert.Equal({"Numéro de licence invalide", "Numéro de licence invalide", "Invalid license data", ask, refused, ask, refused}, said)
    End Sub

End Class
