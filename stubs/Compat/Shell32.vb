' Stands in for the Windows shell's COM library Shell32 as clsAddOnLauncher.DoCopy uses it to unzip:
' ShellClass.NameSpace, Folder.Items / CopyHere, FolderItems.Count. A folder is a directory or a .zip file;
' a zip lists its top-level entries, and CopyHere of a zip's items extracts them (System.IO.Compression).
Imports System.IO
Imports System.IO.Compression

Namespace Shell32

    Public Class ShellClass
        Public Function [NameSpace](ByVal vDir As Object) As Folder
            Dim p As String = CStr(vDir)
            If Path.DirectorySeparatorChar = "/"c Then p = p.Replace("\"c, "/"c)
            If File.Exists(p) OrElse Directory.Exists(p) Then Return New Folder(p)
            Return Nothing
        End Function
    End Class

    Public Class Folder
        Friend ReadOnly Location As String

        Friend Sub New(ByVal p As String)
            Location = p
        End Sub

        Friend ReadOnly Property IsZip As Boolean
            Get
                Return File.Exists(Location)
            End Get
        End Property

        Public Function Items() As FolderItems
            Dim names As New List(Of String)
            If IsZip Then
                Using z = ZipFile.OpenRead(Location)
                    For Each e In z.Entries
                        Dim top = e.FullName.Replace("\"c, "/"c).Split("/"c)(0)
                        If top <> "" AndAlso Not names.Contains(top) Then names.Add(top)
                    Next
                End Using
            Else
                names.AddRange(Directory.GetFileSystemEntries(Location).Select(Function(f) Path.GetFileName(f)))
            End If
            Return New FolderItems(Me, names)
        End Function

        ' vOptions (no progress, yes to all, ...) change nothing here: existing files are overwritten.
        ' As the shell does, it returns at once and extracts in the background (here after 1.5 s).
        Public Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
            Dim its As FolderItems = CType(vItem, FolderItems)
            If Not its.Parent.IsZip Then Throw New NotSupportedException("CopyHere: only the items of a zip file")
            Dim t As New Threading.Thread(Sub() Extract(its)) With {.IsBackground = True}
            t.Start()
        End Sub

        Private Sub Extract(ByVal its As FolderItems)
            Threading.Thread.Sleep(1500)
            Using z = ZipFile.OpenRead(its.Parent.Location)
                For Each e In z.Entries
                    Dim name = e.FullName.Replace("\"c, "/"c)
                    If Not its.Names.Contains(name.Split("/"c)(0)) Then Continue For
                    Dim target = Path.Combine(Location, name.Replace("/"c, Path.DirectorySeparatorChar))
                    If name.EndsWith("/") Then
                        Directory.CreateDirectory(target)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        e.ExtractToFile(target, True)
                    End If
                Next
            End Using
        End Sub
    End Class

    Public Class FolderItems
        Friend ReadOnly Parent As Folder
        Friend ReadOnly Names As List(Of String)

        Friend Sub New(ByVal p As Folder, ByVal n As List(Of String))
            Parent = p
            Names = n
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Names.Count
            End Get
        End Property
    End Class

End Namespace
