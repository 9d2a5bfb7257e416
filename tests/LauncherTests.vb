Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports LorriNo

''' <summary>The add-on launcher and the shared-folder updates.</summary>
Public Class LauncherTests
    Implements IDisposable

    Private Const App As String = "i15_App"
    ''' <summary>
    ''' Scratch root for every test here: the constructor wipes and recreates it before each test,
    ''' and Dispose deletes it afterwards.
    ''' </summary>
    Private Shared ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "i15_launcher")

    ''' <summary>What a launcher program hands over as its My.Application.</summary>
    Public Class LauncherApp
        ''' <summary>
        ''' DirectoryPath is Work, so the launcher takes Work as its own folder; the first launch
        ''' then seeds the share with the 1.0 .ver and .zip that Publish put there.
        ''' </summary>
        Public ReadOnly Info As New AppInfo
        ''' <summary>
        ''' Pumps the same WinForms message loop the Answering timer ticks on, so boxes raised
        ''' during a launch can be answered.
        ''' </summary>
        Public Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class
    Public Class AppInfo
        Public DirectoryPath As String = Work
    End Class

    Public Sub New()
        ' The delete is recursive, so leftovers from an aborted earlier run cannot leak into this
        ' test.
        If Directory.Exists(Work) Then Directory.Delete(Work, True)
        Directory.CreateDirectory(Work)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only Work is removed here; the share, the temp copy and the saved setting are cleaned by
        ' the test that made them.
        Directory.Delete(Work, True)
    End Sub

    Private Shared Function Ctl(pForm As Form, pName As String) As String
        ' Find searches child controls too; indexing with (0) throws when no control has that
        ' name, which fails the test.
        Return pForm.Controls.Find(pName, True)(0).Text
    End Function

    ''' <summary>A managed <App>.exe that writes its arguments to pRecord.</summary>
    Private Shared Sub MakeRecorderExe(pExe As String, pRecord As String)
        Dim an As New AssemblyName(App)
        ' The assembly is saved as a real exe in pExe's folder, so the launcher can zip, extract
        ' and start it like a shipped add-on.
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(an, AssemblyBuilderAccess.Save, Path.GetDirectoryName(pExe))
        Dim tb = ab.DefineDynamicModule(App, Path.GetFileName(pExe)).DefineType("Recorder", TypeAttributes.Public)
        Dim m = tb.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, Nothing, {GetType(String())})
        Dim il = m.GetILGenerator()
        ' The emitted Main is File.WriteAllText(pRecord, String.Join("|", args)): pRecord is
        ' pushed first so it becomes WriteAllText's first argument, and "|" plus args feed Join.
        ' Started with arguments x and y, the record holds "x|y".
        il.Emit(OpCodes.Ldstr, pRecord)
        il.Emit(OpCodes.Ldstr, "|")
        il.Emit(OpCodes.Ldarg_0)
        il.Emit(OpCodes.Call, GetType(String).GetMethod("Join", {GetType(String), GetType(String())}))
        il.Emit(OpCodes.Call, GetType(File).GetMethod("WriteAllText", {GetType(String), GetType(String)}))
        il.Emit(OpCodes.Ret)
        ' The type must be created before the entry point is set and the assembly saved.
        tb.CreateType()
        ab.SetEntryPoint(m, PEFileKinds.ConsoleApplication)
        ab.Save(Path.GetFileName(pExe))
    End Sub

    ''' <summary>What the started add-on wrote (waits for it up to 10 s).</summary>
    Private Shared Function Recorded(pRecord As String) As String
        ' Up to 100 polls of 100 ms, about 10 s; the read after the loop is unconditional, so a
        ' record that never appears throws FileNotFoundException.
        For i = 1 To 100
            If File.Exists(pRecord) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllText(pRecord)
    End Function

    ''' <summary>Writes <App>.ver and <App>.zip (the exe and a readme telling the version) to pDir.</summary>
    Private Shared Sub Publish(pDir As String, pExe As String, pVersion As String)
        File.WriteAllText(Path.Combine(pDir, App & ".ver"), pVersion)
        ' ZipArchiveMode.Create needs a new file, so an earlier zip in the same folder is removed
        ' first; File.Delete does nothing when the file is absent.
        File.Delete(Path.Combine(pDir, App & ".zip"))
        Using z = ZipFile.Open(Path.Combine(pDir, App & ".zip"), ZipArchiveMode.Create)
            z.CreateEntryFromFile(pExe, App & ".exe")
            ' The readme carries the version so a test can tell which zip was extracted by reading
            ' it back.
            Using w As New StreamWriter(z.CreateEntry("readme.txt").Open())
                w.Write(pVersion)
            End Using
        End Using
    End Sub

    ''' <summary>Runs pAction; message boxes are answered (their captions go to pBoxes).</summary>
    Private Shared Sub Answering(pBoxes As List(Of String), pAction As Action)
        ' A WinForms timer ticks only while this thread pumps messages, that is inside a modal
        ' loop or a DoEvents call made by pAction; each tick records and closes every visible form
        ' except the splash screen, which Launch still needs to read.
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                ' ToArray takes a snapshot, because closing a form changes
                                ' OpenForms while it is being enumerated.
                                For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso TypeOf x IsNot FrmSplashScreen).ToArray()
                                    pBoxes.Add(f.Text)
                                    f.Close()
                                Next
                            End Sub
        tm.Start()
        Try
            pAction()
        Finally
            ' Disposing in Finally stops the timer even when pAction throws, so it cannot close
            ' forms in later tests.
            tm.Dispose()
        End Try
    End Sub

    ''' <summary>Runs the launcher (see Answering). Gives the texts of its splash screen: update line,
    ''' up-to-date line.</summary>
    Private Shared Function Launch(pBoxes As List(Of String)) As String()
        Answering(pBoxes, Sub() clsAddOnLauncher.LanceAddon(App, New LauncherApp))
        ' Single throws unless exactly one splash screen is open; disposing it here leaves exactly
        ' one for the next Launch.
        Using splash = System.Windows.Forms.Application.OpenForms.OfType(Of FrmSplashScreen).Single()
            Return {Ctl(splash, "tUpdate"), Ctl(splash, "tUptoDate")}
        End Using
    End Function

    <Fact>
    Public Sub LanceAddon_FirstRunThenUpdateThenNothingToUpdate()
        Dim server = MariaDbBridge.Db.DefaultServer
        ' \\<server>\B1_SHR\<App>\ is /<server>/B1_SHR/<App>/ here (Mono reads "\" as a separator).
        Dim shareApp = "/" & server & "/B1_SHR/" & App & "/"
        Dim temp = My.Computer.FileSystem.SpecialDirectories.Temp & "/" & App & "/"
        Dim exe = Path.Combine(Work, "build", App & ".exe"), record = Path.Combine(Work, "args.txt")
        ' Recorded before anything is created, so the Finally removes the root folder only when
        ' this test made it.
        Dim createdRoot = Not Directory.Exists("/" & server)
        Directory.CreateDirectory(Path.GetDirectoryName(exe))
        MakeRecorderExe(exe, record)
        Publish(Work, exe, "1.0")
        ' An empty stored server makes this a first run; the first assertion then expects the
        ' client's server name to be saved.
        ObsaTix.Objets.LocalSaveSetting("Addon Opti-One", "Config", "ServerSAP", "")
        If Directory.Exists(temp) Then Directory.Delete(temp, True)
        If Directory.Exists(shareApp) Then Directory.Delete(shareApp, True)
        Try
            ' First run: connects to the client, keeps its server, seeds the share, asks for a relaunch.
            Dim boxes As New List(Of String)
            Dim s = Launch(boxes)
            Assert.Equal(SBOTools.SBOapp.Company.ServerName, ObsaTix.Objets.LocalGetSetting("Addon Opti-One", "Config", "ServerSAP"))
            ' Only the initialisation box appears, and the missing record shows the add-on was not
            ' started on the first run.
            Assert.Equal({"Initialisation de " & App}, boxes)
            Assert.Equal({"Mise à jour en version 1.0", "L'add-on est à jour (version 1.0)"}, s)
            Assert.Equal("1.0", File.ReadAllText(shareApp & App & ".ver"))
            Assert.True(File.Exists(shareApp & App & ".zip"))
            Assert.True(File.Exists(temp & App & ".exe"))
            Assert.False(File.Exists(record))

            ' A new version in the share: the temp copy is updated (its zip wholly extracted, though the temp
            ' folder already holds the version file and the zip) and the add-on started.
            Publish(shareApp, exe, "2.0")
            ' The share now says 2.0, so the launcher updates its temp copy from the share's zip
            ' and starts the add-on.
            s = Launch(boxes)
            Assert.Equal({"Mise à jour en version 2.0", "L'add-on est à jour (version 2.0)"}, s)
            Assert.Equal("2.0", File.ReadAllText(temp & "readme.txt"))
            ' It is given the launcher's own first argument (the client's connection string; here the test host's).
            Assert.Equal(Environment.GetCommandLineArgs()(1), Recorded(record))

            ' Nothing new: said so, and started again.
            File.Delete(record)
            ' The record was deleted beforehand, so Recorded waits for a fresh write from this
            ' start rather than reading the old one.
            s = Launch(boxes)
            Assert.Equal({"Aucune mise à jour trouvée", "L'add-on est à jour (version 2.0)"}, s)
            Assert.Equal(Environment.GetCommandLineArgs()(1), Recorded(record))
            ' boxes accumulates over all three launches, so a single entry means neither the
            ' update nor the plain restart raised a box.
            Assert.Single(boxes)
        Finally
            ObsaTix.Objets.LocalSaveSetting("Addon Opti-One", "Config", "ServerSAP", "")
            If Directory.Exists(temp) Then Directory.Delete(temp, True)
            If Directory.Exists(shareApp) Then Directory.Delete(shareApp, True)
            If createdRoot AndAlso Directory.Exists("/" & server) Then Directory.Delete("/" & server, True)
        End Try
    End Sub

    ''' <summary>Connects as the manager; the share pShr, in version 1.0, holds the folder Docs and a.dll
    ''' "old", the build pBuild a.dll "new".</summary>
    Private Shared Sub ShareInVersion1(pShr As String, pBuild As String)
        ' Picks the company database before Connect, which the manager connection uses.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "i15_launcher")
        Assert.True(SBOTools.Connect("i15"), SBOTools.LastErrorString)
        Directory.CreateDirectory(Path.Combine(pShr, "Docs"))
        Directory.CreateDirectory(pBuild)
        File.WriteAllText(Path.Combine(pShr, App & ".ver"), "1.0")
        ' The share's a.dll differs from the build's, which is what makes the update ask about it.
        File.WriteAllText(Path.Combine(pShr, "a.dll"), "old")
        File.WriteAllText(Path.Combine(pBuild, "a.dll"), "new")
    End Sub

    <Fact>
    Public Sub UpdateSharedDirectory_ManagerBacksUpThenCopiesAfterConfirmation()
        Dim shr = Path.Combine(Work, "shr"), build = Path.Combine(Work, "build")
        ShareInVersion1(shr, build)
        File.WriteAllText(Path.Combine(build, "b.dll"), "new")
        ' The asserted output shows message boxes written to standard output prefixed "[message
        ' box] ", so redirecting it captures what the user would have been asked.
        Dim out = Console.Out, said As New StringWriter
        Console.SetOut(said)
        Try
            ' b.dll is absent from the share; only a.dll, which exists with other content, raises
            ' a question, while b.dll is copied without one.
            VersionFilesLib.UpdateSharedDirectory(shr, New Collection From {Path.Combine(build, "a.dll"), Path.Combine(build, "b.dll")}, "2.0", App)
        Finally
            Console.SetOut(out)
        End Try
        ' The backup folder is named from the old version with its dot turned into an underscore:
        ' 1.0 gives Save_1_0, holding the old .ver, a.dll and the Docs folder.
        Dim save = Path.Combine(shr, "Save_1_0")
        Assert.Equal("1.0", File.ReadAllText(Path.Combine(save, App & ".ver")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(save, "a.dll")))
        Assert.True(Directory.Exists(Path.Combine(save, "Docs")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(shr, "a.dll")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(shr, "b.dll")))
        Assert.Equal("2.0", File.ReadAllText(Path.Combine(shr, App & ".ver")))
        ' Splitting on both vbLf and vbCrLf, dropping empties, yields one entry per line whatever
        ' line ending the writer used.
        Assert.Equal({"[message box] Le fichier ""a.dll"" n'est pas à jour. Souhaiter vous le mettre à jour ? "}, said.ToString.Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub UpdateSharedDirectory_RetriedAfterAFailure_KeepsTheBackupAndUpdates()
        Dim shr = Path.Combine(Work, "shr"), build = Path.Combine(Work, "build")
        ShareInVersion1(shr, build)
        Dim out = Console.Out, boxes As New List(Of String)
        Console.SetOut(New StringWriter)
        Try
            ' The first try stops at a file missing from the build (and says so); the second completes it.
            Answering(boxes, Sub() VersionFilesLib.UpdateSharedDirectory(shr, New Collection From {Path.Combine(build, "a.dll"), Path.Combine(build, "c.dll")}, "2.0", App))
            ' The second call lists only files the build holds; the first listed c.dll, which is
            ' missing.
            Answering(boxes, Sub() VersionFilesLib.UpdateSharedDirectory(shr, New Collection From {Path.Combine(build, "a.dll")}, "2.0", App))
        Finally
            Console.SetOut(out)
        End Try
        ' Exactly one form appeared across both calls, the report of the missing file; the retry
        ' raised none.
        Assert.Single(boxes)
        ' After the retry the backup still holds the 1.0 a.dll and Docs, not files already
        ' replaced by the first attempt.
        Assert.Equal("old", File.ReadAllText(Path.Combine(shr, "Save_1_0", "a.dll")))
        Assert.True(Directory.Exists(Path.Combine(shr, "Save_1_0", "Docs")))
        Assert.Equal("2.0", File.ReadAllText(Path.Combine(shr, App & ".ver")))
    End Sub

    <Fact>
    Public Sub UpdateLocalDirectory_CopiesFilesOfAnotherDateButNotTheVersionFile()
        Dim shr = Path.Combine(Work, "shr"), local = Path.Combine(Work, "local")
        Directory.CreateDirectory(shr)
        Directory.CreateDirectory(local)
        File.WriteAllText(Path.Combine(shr, App & ".ver"), "2.0")
        File.WriteAllText(Path.Combine(shr, "a.dll"), "new")
        File.WriteAllText(Path.Combine(shr, "b.dll"), "new")
        File.WriteAllText(Path.Combine(local, "a.dll"), "old")
        File.WriteAllText(Path.Combine(local, "b.dll"), "same date")
        ' The local a.dll is a day older than the freshly written share copy, so it differs by
        ' date and is replaced.
        File.SetLastWriteTimeUtc(Path.Combine(local, "a.dll"), Date.UtcNow.AddDays(-1))
        File.SetLastWriteTimeUtc(Path.Combine(shr, "b.dll"), #1/1/2020#)
        ' Both b.dll files get the same write time while their contents differ; keeping "same
        ' date" shows only dates are compared.
        File.SetLastWriteTimeUtc(Path.Combine(local, "b.dll"), #1/1/2020#)
        VersionFilesLib.UpdateLocalDirectory(shr, local)
        Assert.Equal("new", File.ReadAllText(Path.Combine(local, "a.dll")))
        Assert.Equal("same date", File.ReadAllText(Path.Combine(local, "b.dll")))
        ' The share's .ver is not copied into the local folder.
        Assert.False(File.Exists(Path.Combine(local, App & ".ver")))
    End Sub

End Class
