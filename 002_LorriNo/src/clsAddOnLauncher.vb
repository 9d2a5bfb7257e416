Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Threading
Imports ObsaTix.Objets
Imports LorriNo.SBOTools
Imports System.IO
Imports System.IO.Path
Imports System.IO.Directory
Imports System.IO.File
Imports System.Environment
Public Class clsAddOnLauncher
    ''' <summary>
    ''' Reads the SAP server name from a local setting and uses \\server\B1_SHR\AppName\ as the
    ''' shared distribution folder. The share and a temp working folder are seeded from the
    ''' launcher's own directory. The working copy is refreshed from the share, and its exe is
    ''' started unless this run had to discover the server. The splash screen shows progress, where
    ''' image index 1 marks a passed step and index 0 a failed one. Any exception ends the run with
    ''' a message box.
    ''' </summary>
    Public Shared Sub LanceAddon(ByVal AppName As String, ByVal Application As Object)
        Dim workingdir As String
        Try
            Dim P As New FrmSplashScreen
            Dim FirstInstall As Boolean = False
            ' The retry loop below may replace this path, and the later version read and
            ' Process.Start use the replaced value.
            workingdir = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & AppName & "\"
            P.Show()
            P.tLoading.Text = "Chargement de " & AppName
            Application.DoEvents()

            Dim ServName As String = LocalGetSetting("Addon Opti-One", "Config", "ServerSAP", "")
            ' If no server is stored or its share can't be reached, the name is taken from the UI
            ' connection. If SBOapp stays Nothing, the old value (empty or unreachable) is saved
            ' unchanged. The run is flagged FirstInstall, which later suppresses the launch.
            If ServName = "" OrElse Not Directory.Exists("\\" & ServName & "\B1_SHR\") Then
                If Environment.GetCommandLineArgs().Length > 1 Then
                    ConnectOnlyUI(Environment.GetCommandLineArgs().GetValue(1).ToString)
                Else
                    ConnectOnlyUI("0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056")
                End If
                If Not SBOapp Is Nothing Then
                    ServName = SBOapp.Company.ServerName
                End If
                LocalSaveSetting("Addon Opti-One", "Config", "ServerSAP", ServName)
                FirstInstall = True
            End If
            ' With no server name there is nowhere to update from, so the failure image is shown
            ' briefly and the method stops.
            If ServName = "" Then
                P.ImageCon.Image = P.ImageList1.Images(0)
                Application.DoEvents()
                Thread.Sleep(2000)
                Exit Sub
            Else
                P.ImageCon.Image = P.ImageList1.Images(1)
                Thread.Sleep(500)
            End If
            Dim ServerDir As String = "\\" & ServName & "\B1_SHR\" & AppName & "\"


            ' Only missing files are copied, so existing files on the share or in temp are never
            ' overwritten. The first deployment to the share comes from the launcher's install
            ' folder.
            If Not Directory.Exists(workingdir) Then
                CreateDirectory(workingdir)
            End If
            If Not File.Exists(workingdir & AppName & ".ver") Then
                Copy(Application.Info.DirectoryPath & "\" & AppName & ".ver", workingdir & AppName & ".ver")
            End If
            If Not Directory.Exists(ServerDir) Then
                CreateDirectory(ServerDir)
            End If
            If Not File.Exists(ServerDir & AppName & ".ver") Then
                Copy(Application.Info.DirectoryPath & "\" & AppName & ".ver", ServerDir & AppName & ".ver")
            End If
            If Not File.Exists(ServerDir & AppName & ".zip") Then
                Copy(Application.Info.DirectoryPath & "\" & AppName & ".zip", ServerDir & AppName & ".zip")
            End If

            ' The update is triggered by any difference between the two .ver texts, including an
            ' older version on the share, or by a missing exe. Versions are not compared
            ' numerically.
            If FileRead(workingdir & AppName & ".ver", False, True, Nothing, True) <> FileRead(ServerDir & AppName & ".ver", False, True, Nothing, True) OrElse Not File.Exists(workingdir & AppName & ".exe") Then
                P.ImageFound.Image = P.ImageList1.Images(1)
                P.tUpdate.Text = "Mise à jour en version " & FileRead(ServerDir & AppName & ".ver", False, True, Nothing, True)
                Application.DoEvents()
                Thread.Sleep(500)
                ' Deleting the exe throws when the file is in use. Each failure moves to
                ' Temp\AppName_1\, then _2\ and so on, and the delete is retried there. The loop
                ' has no upper bound. Example: the exe in Temp\App\ is locked, so the loop
                ' switches to Temp\App_1\, finds nothing to delete and exits with i = 2.
                Dim i As Integer = 1
                Do
                    Try
                        If File.Exists(workingdir & AppName & ".exe") Then File.Delete(workingdir & AppName & ".exe")
                        Exit Do
                    Catch ex As Exception
                        workingdir = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & AppName & "_" & i.ToString & "\"
                        If Not Directory.Exists(workingdir) Then
                            CreateDirectory(workingdir)
                        End If
                        If Not File.Exists(workingdir & AppName & ".ver") Then
                            Copy(Application.Info.DirectoryPath & "\" & AppName & ".ver", workingdir & AppName & ".ver")
                        End If
                        i += 1
                    End Try
                Loop
                ' Only top-level files are cleared. This matters because the File.Copy calls below
                ' don't overwrite and would throw if .ver or .zip remained.
                Dim lstFiles As String() = GetFiles(workingdir)
                Dim fichier As String
                For Each fichier In lstFiles
                    File.Delete(fichier)
                Next
                File.Copy(ServerDir & AppName & ".ver", workingdir & AppName & ".ver")
                File.Copy(ServerDir & AppName & ".zip", workingdir & AppName & ".zip")
                DoCopy(workingdir & AppName & ".zip", (workingdir))
                ' i above 1 means a fallback folder was used, so another instance still runs the
                ' old exe from the original folder.
                If i > 1 Then
                    MsgBox(AppName & " a été mis à jour mais il semble que SAP Business One soit ouvert plusieurs fois sur votre poste. Il est conseillé de redémarrer le(s) autre(s) SAP Business One ouverts pour que la mise à jour y soit également active. ", MsgBoxStyle.Exclamation, "Mise à jour de " & AppName)
                End If
                P.ImageUpdate.Image = P.ImageList1.Images(1)
                Application.DoEvents()
                Thread.Sleep(500)
            Else
                P.ImageFound.Image = P.ImageList1.Images(1)
                P.ImageUpdate.Image = P.ImageList1.Images(1)
                P.tUpdate.Text = "Aucune mise à jour trouvée"
                Application.DoEvents()
                Thread.Sleep(500)
            End If
            ' The version shown is read from the working copy, which may be a fallback folder.
            P.tUptoDate.Text &= " (version " & FileRead(workingdir & AppName & ".ver", False, True, Nothing, True) & ")"
            P.ImageUpToDate.Image = P.ImageList1.Images(1)
            Application.DoEvents()
            Thread.Sleep(200)
            ' The first command-line argument, when present, is passed on to the launched exe.
            If Not FirstInstall Then
                If Environment.GetCommandLineArgs().Length > 1 Then
                    Process.Start(workingdir & AppName & ".exe", Environment.GetCommandLineArgs().GetValue(1).ToString)
                Else
                    Process.Start(workingdir & AppName & ".exe")
                End If

                P.ImageLaunch.Image = P.ImageList1.Images(1)
            Else
                MsgBox(AppName & " initialisé. Vous devez relancer l'addon pour que les modifications soient prises en compte", MsgBoxStyle.Information, "Initialisation de " & AppName)
                P.ImageLaunch.Image = P.ImageList1.Images(0)
            End If
            Application.DoEvents()
            Thread.Sleep(2000)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Mise à jour de " & AppName)
        End Try

    End Sub
    ''' <summary>
    ''' Shell32 NameSpace on the zip path gives a folder view of the archive's entries, so CopyHere
    ''' extracts them into FileDest. Flag 20 combines 4 (no progress dialog) and 16 (answer yes to
    ''' all prompts).
    ''' </summary>
    Private Shared Sub DoCopy(ByVal repSrc As String, ByVal FileDest As String)
        Dim FSrc, FDest As Shell32.Folder
        Dim fSourceItems As Shell32.FolderItems
        Dim objShell As Shell32.ShellClass = New Shell32.ShellClass

        FSrc = objShell.NameSpace(repSrc.Replace("/", "\"))
        FDest = objShell.NameSpace(FileDest.Replace("/", "\"))
        fSourceItems = FSrc.Items
        ' the destination may already hold files (the version file and the zip itself)
        Dim nDestFileCount As Integer = FDest.Items.Count

        ' CopyHere returns before copying ends, hence the polling below.
        FDest.CopyHere(fSourceItems, 20)

        ' wait for files to be copied 
        Dim nSourceFileCount As Integer
        ' The target count is the preexisting items plus the source items. Example: the
        ' destination holds .ver and .zip (2) and the archive has 5 top-level entries, so the loop
        ' waits until 7 items exist, checking once per second.
        nSourceFileCount = FSrc.Items.Count + nDestFileCount
        While FDest.Items.Count < nSourceFileCount
            Thread.Sleep(1000)
        End While
    End Sub
End Class
