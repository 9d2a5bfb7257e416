' Shows the license state held by LicenseLib and lets the user change it in three ways: fetch a
' license by number over HTTP, import one from a chosen file, or send a request by email. Each
' path that changes the license writes it to registry storage and calls VerifieImport before
' FrmLicServ_Refresh, so the fields always show the state after verification. The request buttons
' share the install-number box, which works as a two-click toggle: the first click unlocks it for
' typing and the second locks it and sends. Every handler turns exceptions into a message box
' instead of letting them escape.
Option Strict Off
Option Explicit On

Imports ObsaTix

Public Class FrmLicServ

    ''' <summary>
    ''' Fills every field from LicenseLib's current values, so callers must finish changing the
    ''' license before calling it.
    ''' </summary>
    Sub FrmLicServ_Refresh()

        tInstallNr.Text = LicenseLib.InstallNr
        tNbUsers.Text = LicenseLib.NbUsers.ToString
        tDateExp.Text = Format(LicenseLib.ExpirationDate, "dd/MM/yyyy")
        ' Red is the default for every status; only the Valid case below turns it green.
        tStatut.ForeColor = Color.Red
        ' Repaints the form with the new values before the status text is chosen.
        Refresh()

        Select Case LicenseLib.Statut

            Case LicenseLib.enLicenseStatut.Valid
                tStatut.ForeColor = Color.Green
                tStatut.Text = "Valide"
            Case LicenseLib.enLicenseStatut.Empty
                tStatut.Text = "Licence absente"
            Case LicenseLib.enLicenseStatut.Corrupted
                tStatut.Text = "Licence corrompue"
            Case LicenseLib.enLicenseStatut.Expired
                tStatut.Text = "Licence expirée"
            Case LicenseLib.enLicenseStatut.InvalidInstallNr
                tStatut.Text = "Numéro d'installation incorrect"
            Case LicenseLib.enLicenseStatut.InvalidUser
                tStatut.Text = "L'utilisateur n'a pas de licence"
            Case LicenseLib.enLicenseStatut.TooManyUsers
                tStatut.Text = "Licence affectée à trop d'utilisateurs"

            ' A status not listed above shows "-" in red.
            Case Else
                tStatut.Text = "-"

        End Select

        Me.Text = "Licence " & LicenseLib.AppName

    End Sub

    Private Sub bActiver_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles bActiver.Click
        Try

            Dim lic_nr As String = tLicNumber.Text

            ' Numbers shorter than 32 characters are rejected before any network call, so a
            ' 31-character entry never reaches HttpGetLicense.
            If lic_nr.Length < 32 Then

                MsgBox("Numéro de licence invalide", MsgBoxStyle.Exclamation)
                Return

            End If

            ' Fetches into registry storage. VerifieImport then checks that same storage, and the
            ' refresh shows the outcome.
            LicenseLib.HttpGetLicense(lic_nr, LicenseLib.en_StorageType.Registre)
            LicenseLib.VerifieImport(LicenseLib.en_StorageType.Registre)
            FrmLicServ_Refresh()

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try
    End Sub

    Private Sub bParcourir_Click(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) Handles bParcourir.Click
        Try

            Dim OpenFd As New OpenFileDialog
            OpenFd.Title = "Sélection le fichier de licence"
            OpenFd.Filter = "Tous les fichiers (*.*)|*.*"
            OpenFd.AutoUpgradeEnabled = False

            ' Only the path is stored here. The file is read later, when bImporter is clicked,
            ' from whatever tLicFile then holds.
            If OpenFd.ShowDialog = DialogResult.OK Then

                tLicFile.Text = OpenFd.FileName

            Else

                ' Cancelling leaves tLicFile unchanged.
                Exit Sub

            End If

            OpenFd.Dispose()

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try
    End Sub

    Private Sub bImporter_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles bImporter.Click
        Try

            ' Reads the file named in tLicFile and imports its contents into registry storage. The
            ' steps follow the same order as bActiver: import, verify, refresh.
            LicenseLib.ImporteLicence(Objets.FileRead(tLicFile.Text, False, True, Nothing, True), LicenseLib.en_StorageType.Registre)
            LicenseLib.VerifieImport(LicenseLib.en_StorageType.Registre)
            FrmLicServ_Refresh()

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try
    End Sub

    Private Sub bDemande_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles bDemande.Click
        Try

            ' The first click only unlocks the field and returns. The request is sent on the next
            ' click, once the field is read-only again.
            If tInstallNr.ReadOnly Then

                tInstallNr.ReadOnly = False
                MsgBox("Veuillez saisir le numéro d'installation du serveur de licence.", MsgBoxStyle.Information)
                tInstallNr.Focus()
                Exit Sub

            Else

                tInstallNr.ReadOnly = True
                Dim pInstallNr As String = tInstallNr.Text
                Dim pEmailTo As String = tEmailDmd.Text

                If pEmailTo.Contains("@") And pEmailTo.Contains(".") Then

                    ' A False result is reported as an error message, while exceptions fall
                    ' through to the Catch with their text.
                    If LicenseLib.SndServiceDemande(pEmailTo, pInstallNr, False) Then

                        MsgBox("Demande envoyée.", MsgBoxStyle.Information)

                    Else

                        MsgBox("Une erreur s'est produite lors de la demande.", MsgBoxStyle.Exclamation)

                    End If

                Else

                    MsgBox("Adresse email incorrecte.", MsgBoxStyle.Exclamation)

                End If

            End If

        Catch ex As Exception

            MsgBox("Un exception s'est produite lors de la demande : " & ex.Message, MsgBoxStyle.Critical)

        End Try
    End Sub

    Private Sub bDemo_Click(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles bDemo.Click
        Try

            ' Uses the same two-click toggle as bDemande. There is no Exit Sub here, because the
            ' Else branch already keeps the first click from sending.
            If tInstallNr.ReadOnly Then

                tInstallNr.ReadOnly = False
                MsgBox("Veuillez saisir le numéro d'installation du serveur de licence.", MsgBoxStyle.Information)
                tInstallNr.Focus()

            Else

                tInstallNr.ReadOnly = True
                Dim pInstallNr As String = tInstallNr.Text
                Dim pEmailTo As String = tEMailDemo.Text

                If pEmailTo.Contains("@") And pEmailTo.Contains(".") Then

                    ' Differs from the bDemande call only in the email box it reads and the True
                    ' flag passed as the last argument.
                    If LicenseLib.SndServiceDemande(pEmailTo, pInstallNr, True) Then

                        MsgBox("Demande envoyée.", MsgBoxStyle.Information)

                    Else

                        MsgBox("Une erreur s'est produite lors de la demande.", MsgBoxStyle.Exclamation)

                    End If

                Else

                    MsgBox("Adresse email incorrecte.", MsgBoxStyle.Exclamation)

                End If

            End If

        Catch ex As Exception

            MsgBox("Un exception s'est produite lors de la demande : " & ex.Message, MsgBoxStyle.Critical)

        End Try
    End Sub


End Class
