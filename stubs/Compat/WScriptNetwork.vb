' Stands in for the Windows Script Host's network object, CreateObject("WScript.Network")
' (Printers.SetDefaultPrinter_WScript): SetDefaultPrinter makes a print queue the user's default through
' CUPS (lpoptions -d), and fails as the real one does when the queue can't be made the default.
Imports System.Diagnostics
Imports System.Runtime.InteropServices

<ProgId("WScript.Network")>
Public Class WshNetwork

    Public Sub SetDefaultPrinter(ByVal Printer As String)
        Dim psi As New ProcessStartInfo("lpoptions", "-d """ & Printer.Replace("""", "\""") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            p.StandardOutput.ReadToEnd()
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New COMException("SetDefaultPrinter: " & err.Trim(), -2147352567)
        End Using
        ' Mono keeps the default printer it read until the queues are read again: read them, so that this
        ' process sees the new default at once, as on Windows.
        Dim queues = System.Drawing.Printing.PrinterSettings.InstalledPrinters
    End Sub

End Class
