' Writes raw text lines straight to a path such as a printer port, which it opens through Win32
' CreateFile. Calls must come in the order StartWrite, then any number of Write, then EndWrite.
' StartWrite keeps the native handle in _hPort and wraps it in a FileStream and a StreamWriter.
' EndWrite tears these down.
Imports System.Runtime.InteropServices
Imports System.IO

Public Class DirectPrint
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure SECURITY_ATTRIBUTES
        Private nLength As Integer
        Private lpSecurityDescriptor As Integer
        Private bInheritHandle As Integer
    End Structure

    Const GENERIC_WRITE As Integer = &H40000000
    Const OPEN_EXISTING As Integer = 3
    Const FILE_SHARE_WRITE As Integer = 2

    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer

    Private _fileWriter As StreamWriter
    Private _outFile As FileStream
    Private _hPort As Integer

    Public Sub StartWrite(ByVal printerPath As String)
        Dim myAttr As SECURITY_ATTRIBUTES
        Dim hspFile As IntPtr

        ' OPEN_EXISTING means the path must already exist and is never created. FILE_SHARE_WRITE
        ' lets other writers keep the target open at the same time.
        _hPort = CreateFile(printerPath, GENERIC_WRITE, FILE_SHARE_WRITE, myAttr, OPEN_EXISTING, 0, 0)
        ' -1 is INVALID_HANDLE_VALUE: the path is missing or busy.
        If _hPort = -1 Then Throw New IOException("Impossible d'ouvrir " & printerPath, Marshal.GetHRForLastWin32Error())
        hspFile = New IntPtr(_hPort)
        ' The stream does not own the handle: EndWrite closes it once, with CloseHandle.
        _outFile = New FileStream(New Microsoft.Win32.SafeHandles.SafeFileHandle(hspFile, False), FileAccess.Write)
        _fileWriter = New StreamWriter(_outFile)
    End Sub

    Public Sub Write(ByVal rawLine As String)
        ' Each call adds the writer's newline after the text. Output may stay buffered until
        ' EndWrite flushes it.
        _fileWriter.WriteLine(rawLine)
    End Sub

    Public Sub EndWrite()
        ' Flushes first so buffered text reaches the handle. Closing the writer also closes its
        ' stream, so the following Close has no further effect, and the native handle is released
        ' last.
        _fileWriter.Flush()
        _fileWriter.Close()
        _outFile.Close()
        CloseHandle(_hPort)
    End Sub
End Class
