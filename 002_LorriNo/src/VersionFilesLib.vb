Imports ObsaTix
Public Class VersionFilesLib


    ''' <summary>Gets the shared directory version.</summary>
    ''' <param name="SharedDirectory">The shared directory.</param>
    ''' <param name="AppName">Name of the application.</param>
    ''' <returns>String version number</returns>
    ''' <remarks>Default version is 0 if ".ver" file is not exists. AppName default value is the application's product name</remarks>
    Private Shared Function GetSharedDirectoryVer(ByVal SharedDirectory As String, Optional ByVal AppName As String = Nothing) As String
        Dim VersionNumber As String = "0"
        Try
            VersionNumber = Objets.FileRead(GetFileVerName(SharedDirectory, AppName), False, True, Nothing, True)
        Catch ex As Exception
            VersionNumber = "0"
        End Try
        Return VersionNumber
    End Function

    ''' <summary>Gets the name of the file version.</summary>
    ''' <param name="SharedDirectory">The shared directory.</param>
    ''' <param name="AppName">Name of the application.</param>
    ''' <returns>Ver File Path</returns>
    ''' <remarks>AppName default value is the application's product name</remarks>
    Private Shared Function GetFileVerName(ByVal SharedDirectory As String, Optional ByVal AppName As String = Nothing) As String
        Try
            If AppName IsNot Nothing Then
                Return SharedDirectory & "\" & AppName & ".ver"
            End If
            Return SharedDirectory & "\" & Application.ProductName & ".ver"
        Catch ex As Exception
        End Try
        Return SharedDirectory & "\" & Application.ProductName & ".ver"
    End Function

    ''' <summary>Updates the shared directory.</summary>
    ''' <param name="SharedDirectory">The shared directory.</param>
    ''' <param name="FilesList">The files list.</param>
    ''' <param name="VersionNumber">The version number.</param>
    ''' <param name="AppName">Name of the application.</param>
    Public Shared Sub UpdateSharedDirectory(ByVal SharedDirectory As String, _
                                            ByVal FilesList As Collection, _
                                            ByVal VersionNumber As String, _
                                            Optional ByVal AppName As String = Nothing)
        Try
            'On récupère le fichier de version:
            Dim sVerFileDestination As String = GetFileVerName(SharedDirectory, AppName)

            'On vérifie si l'utilisateur courant est Manager
            If SBOTools.SBOcomp.UserName.ToUpper = "MANAGER" Then
                'On vérifie si le fichier sharedDirectory\[ProductName].ver existe et si la version de ce fichier correspond à la version de
                'ce fichier
                If VersionNumber <> GetSharedDirectoryVer(SharedDirectory, AppName) Then

                    '   Si ce n'est pas le cas:
                    '       On recupère le chemin pour toutes les répertoires du sharedDirectory
                    Dim dirList() As String = IO.Directory.GetDirectories(SharedDirectory)
                    '       On recupère le chemin de tous les fichiers du sharedDirectory
                    Dim filesOfSharedDirectory() As String = IO.Directory.GetFiles(SharedDirectory)
                    '       On crée le repertoire sharedDirectory\SaveVersion\ (SaveVersion : la version actuelle, avant la mise à jour)
                    Dim SaveDir As String = "Save_" & GetSharedDirectoryVer(SharedDirectory, AppName).Replace(".", "_")
                    IO.Directory.CreateDirectory(SharedDirectory & "\" & SaveDir & "\")
                    '       on deplace tous les repertoires du [sharedDirectory] dans [sharedDirectory]\SaveVersion (sauf celui-ci, déjà là si une mise à jour a échoué)
                    Dim SharedName As String
                    Dim iDir As Integer

                    For iDir = 0 To dirList.Length - 1
                        SharedName = dirList(iDir).Replace("/", "\")
                        If SharedName.Substring(SharedName.LastIndexOf("\") + 1) <> SaveDir Then IO.Directory.Move(dirList(iDir), SharedDirectory & "\" & SaveDir & "\" & SharedName.Substring(SharedName.LastIndexOf("\") + 1))
                    Next

                    '       On deplace le fichier sharedDirectory\[ProductName] dans SaveVersion et on renomme le fichier avec le numero de version actuel
                    '       On copie tous les fichiers du sharedDirectory dans SaveVersion (sans écraser ceux qu'une mise à jour échouée y a déjà sauvés)
                    Dim i As Integer
                    For i = 0 To filesOfSharedDirectory.Length - 1
                        SharedName = filesOfSharedDirectory(i).Replace("/", "\")
                        If filesOfSharedDirectory(i) = sVerFileDestination Then
                            IO.File.Move(filesOfSharedDirectory(i), SharedDirectory & "\" & SaveDir & "\" & SharedName.Substring(SharedName.LastIndexOf("\") + 1))
                        ElseIf Not IO.File.Exists(SharedDirectory & "\" & SaveDir & "\" & SharedName.Substring(SharedName.LastIndexOf("\") + 1)) Then
                            IO.File.Copy(filesOfSharedDirectory(i), SharedDirectory & "\" & SaveDir & "\" & SharedName.Substring(SharedName.LastIndexOf("\") + 1))
                        End If
                    Next

                    For Each Fichier As String In FilesList
                        Dim fileToCheck As String = Fichier.Replace("/", "\")
                        fileToCheck = fileToCheck.Substring(fileToCheck.LastIndexOf("\") + 1)
                        If IO.File.Exists(SharedDirectory & "\" & fileToCheck) Then
                            If SBOTools.SBOapp Is Nothing Then
                                If MsgBox("Le fichier """ & fileToCheck & """ n'est pas à jour. Souhaiter vous le mettre à jour ? ", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    IO.File.Copy(Fichier, SharedDirectory & "\" & fileToCheck, True)
                                End If
                            Else
                                If SBOTools.SBOapp.MessageBox("Le fichier """ & fileToCheck & """ n'est pas à jour. Souhaiter vous le mettre à jour ? ", 1, "Oui", "Non") = 1 Then
                                    IO.File.Copy(Fichier, SharedDirectory & "\" & fileToCheck, True)
                                End If
                            End If
                        Else
                            IO.File.Copy(Fichier, SharedDirectory & "\" & fileToCheck, True)
                        End If
                    Next
                    '           - creation du fichier xxx.ver dans SharedDirectory
                    Objets.FileWrite(sVerFileDestination, VersionNumber, False, False, Nothing)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>Updates the local directory.</summary>
    ''' <param name="SharedDirectory">The shared directory.</param>
    ''' <param name="LocalDirectory">The local directory.</param>
    ''' <remarks>LocalDirectory default value is the MyAssemblyPath</remarks>
    Public Shared Sub UpdateLocalDirectory(ByVal SharedDirectory As String, _
                                           Optional ByVal LocalDirectory As String = Nothing)

        'Verification du repertoire de stockage local
        If LocalDirectory Is Nothing Then
            LocalDirectory = My.Application.Info.DirectoryPath
        End If

        'On recupère tous les fichiers du répertoire sharedDirectory
        Dim filesOfSharedDirectory() As String = IO.Directory.GetFiles(SharedDirectory)

        'on compare chaque fichier du répertoire sharedDirectory par rapport a chaque fichier du répertoire local.
        Dim SharedName, LocalName As String
        For Each fichier As String In filesOfSharedDirectory
            SharedName = fichier.Replace("/", "\")
            LocalName = SharedName.Substring(SharedName.LastIndexOf("\") + 1)

            'on vérifie que le nom du fichier dans le lecteur réseau ne finisse pas par "ver"
            If Not LocalName.EndsWith("ver") Then
                'On regarde la date de modification du fichier du lecteur réseau
                '   Et on compare avec la date de modif du fichier local
                If Not IO.File.Exists(LocalDirectory & "\" & LocalName) OrElse IO.File.GetLastWriteTimeUtc(fichier) <> IO.File.GetLastWriteTimeUtc(LocalDirectory & "\" & LocalName) Then
                    '   Si la date de modif est décalée: on copie le fichier du lecteur réseau sur le lecteur local
                    IO.File.Copy(fichier, LocalDirectory & "\" & SharedName.Substring(SharedName.LastIndexOf("\") + 1), True)
                End If
            End If
        Next
    End Sub

End Class
