Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System
Imports System.IO

''' <summary>
''' Envoyer un FICHIER ou une CHAINE vers une IMPRIMANTE. 
''' C'est la technique d'envoi de donnée ne passant pas par le spoule du Windows. Ainsi toutes les conversions et traductions de données opérant dans Windows ne s'appliquent pas.
'''  Si vous avez une imprimante d'étiquette Zebra, et que vous avez installé un driver. Cliquez "Affichage en 2 clique" pour paramètrer l'imprimante. Ensuite, 
'''  envoyer des commande imprimante directement à la Zebra. Ce Type d'imprimante utilise le langage ZPL
''' Le PORT de l'imprimante doit être en RAW9100 ou LPR7
''' </summary>
Public Class RawPrinterHelper

#Region "Structure & API Declarations"

    ''' <summary>
    ''' Unicode layout matches the W entry points declared below.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)> _
Structure DOCINFOW
        <MarshalAs(UnmanagedType.LPWStr)> Public pDocName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pDataType As String
    End Structure

    Public Declare Unicode Function OpenPrinter Lib "winspool.Drv" Alias "OpenPrinterW" (ByVal src As String, ByRef hPrinter As IntPtr, ByVal pd As Long) As Boolean
    Public Declare Unicode Function ClosePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Public Declare Unicode Function StartDocPrinter Lib "winspool.Drv" Alias "StartDocPrinterW" (ByVal hPrinter As IntPtr, ByVal level As Integer, ByRef pDI As DOCINFOW) As Boolean
    Public Declare Unicode Function EndDocPrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Public Declare Unicode Function StartPagePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Public Declare Unicode Function EndPagePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Public Declare Unicode Function WritePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr, ByVal pBytes As IntPtr, ByVal dwCount As Integer, ByRef dwWritten As Integer) As Boolean

#End Region

#Region "Private Code Region"

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Shared Function SendBytesToPrinter(ByVal szPrinterName As String, ByVal pBytes As IntPtr, ByVal dwCount As Int32) As Boolean

        Dim hPrinter As IntPtr ' The printer handle.
        Dim di As New DOCINFOW ' Describes your document (name, port, data type).
        Dim dwWritten As Integer = 0
        Dim bSuccess As Boolean = False ' Your success code.

        ' Set up the DOCINFO structure.
        With di
            ' Document name shown in the print queue.
            .pDocName = "Impression depuis " & My.Application.Info.ProductName
            ' RAW makes the spooler pass the bytes unchanged, so printer commands such as ZPL
            ' reach the device as written.
            .pDataType = "RAW"
        End With

        ' Assume failure unless you specifically succeed.
        bSuccess = False
        ' Open the printer.
        If OpenPrinter(szPrinterName, hPrinter, 0) Then
            ' Start a document.
            If StartDocPrinter(hPrinter, 1, di) Then
                ' Start a page.
                If StartPagePrinter(hPrinter) Then
                    ' Write your printer-specific bytes to the printer.
                    bSuccess = WritePrinter(hPrinter, pBytes, dwCount, dwWritten)
                    ' Each End or Close call runs only when its matching Start or Open succeeded,
                    ' keeping page, document and printer properly nested.
                    EndPagePrinter(hPrinter)
                End If
                EndDocPrinter(hPrinter)
            End If
            ClosePrinter(hPrinter)
        End If

        ' If you did not succeed, GetLastError may give more information
        ' about why not.
        If bSuccess = False Then
            Dim dwError As Integer = Marshal.GetLastWin32Error()
        End If

        Return bSuccess

    End Function

#End Region

#Region "Public Code Region"

    Public Shared Function SendFileToPrinter(ByVal szPrinterName As String, ByVal szFileName As String) As Boolean

        ' Opening fails if the file is missing. The whole file is read into memory before sending.
        Dim fs As New FileStream(szFileName, FileMode.Open, FileAccess.Read) ' Open the file in binary mode.
        Dim br As New BinaryReader(fs) ' Create a BinaryReader on the file.
        Dim bytes(fs.Length) As Byte ' Dim an array of bytes large enough to hold the file's contents.
        Dim bSuccess As Boolean
        Dim pUnmanagedBytes As IntPtr

        bytes = br.ReadBytes(fs.Length) ' Read the contents of the file into the array.

        ' WritePrinter takes a pointer, so the bytes are copied to unmanaged memory and freed
        ' right after the send.
        pUnmanagedBytes = Marshal.AllocCoTaskMem(fs.Length) ' Allocate some unmanaged memory for those bytes.
        Marshal.Copy(bytes, 0, pUnmanagedBytes, fs.Length) ' Copy the managed byte array to the unmanaged array.
        bSuccess = SendBytesToPrinter(szPrinterName, pUnmanagedBytes, fs.Length) ' Send the unmanaged bytes to the printer.
        Marshal.FreeCoTaskMem(pUnmanagedBytes) ' Free the unmanaged memory that you allocated earlier.
        fs.Close()
        Return bSuccess

    End Function

    ''' <summary>
    ''' No return type is declared, so the Boolean result comes back as Object.
    ''' </summary>
    Public Shared Function SendStringToPrinter(ByVal szPrinterName As String, ByVal szString As String)

        Dim pBytes As IntPtr
        Dim dwCount As Int32

        ' The count is in characters. With the single-byte ANSI conversion below, "^XA^XZ" sends 6
        ' bytes, and the terminating null is not sent.
        dwCount = szString.Length() ' How many characters are in the string?
        pBytes = Marshal.StringToCoTaskMemAnsi(szString) ' Assume that the printer is expecting ANSI text, and then convert the string to ANSI text.
        SendStringToPrinter = SendBytesToPrinter(szPrinterName, pBytes, dwCount) ' Send the converted ANSI string to the printer.
        Marshal.FreeCoTaskMem(pBytes) ' Free the unmanaged memory that you allocated earlier.

    End Function

#End Region

    Public Shared Function IsPrinter(ByVal pPrinterName As String) As Boolean
        Dim PrinterHandle As IntPtr

        ' Returns whether the name can be opened as a printer. The handle is closed immediately.
        IsPrinter = OpenPrinter(pPrinterName, PrinterHandle, 0)
        ClosePrinter(PrinterHandle)

    End Function

End Class
