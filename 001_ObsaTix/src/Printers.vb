Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports System.Management
Imports System.Runtime.InteropServices

''' <summary>
''' Gestion des imprimantes et fonctions standard d'impression
''' </summary>
Public Class Printers

    Public Enum enSetDefaultPrinterMethod
        Registry
        WScript
        Shell
    End Enum

#Region "Public Methods"
    ''' <summary>
    ''' Retourne la liste des imprimantes
    ''' </summary>
    ''' <returns>Liste des imprimantes</returns>
    Public Shared Function GetPrintersList() As PrinterSettings.StringCollection
        ' The collection is read from the system on each access.
        Return PrinterSettings.InstalledPrinters
    End Function

    ''' <summary>
    ''' Contrôle l'existence d'une imprimante dans la liste des imprimantes
    ''' </summary>
    ''' <param name="PrinterName">Nom de l'imprimante à rechercher</param>
    ''' <returns>True - L'imprimante existe</returns>
    Public Shared Function Exists(ByVal PrinterName As String) As Boolean
        ' An exact, case-sensitive match on the full name is needed.
        For PrinterCount As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
            If PrinterSettings.InstalledPrinters(PrinterCount) = PrinterName Then Return True
        Next PrinterCount
        Return False
    End Function

    ''' <summary>
    ''' Retourne l'imprimante par défaut
    ''' </summary>
    ''' <returns>Nom de l'imprimante par défaut</returns>
    Public Shared Function GetDefaultPrinter() As String
        ' A new PrinterSettings refers to the current default printer. An empty string means it
        ' could not be read.
        Dim PD As PrinterSettings = New PrinterSettings()
        Try
            Return PD.PrinterName
        Catch ex As Exception
            Return ""
        Finally
            PD = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permet de sélectionner une imprimante comme périphérique d'impression par défaut
    ''' </summary>
    ''' <param name="PrinterName">Nom de l'imprimante</param>
    ''' <returns>True - Imprimante sélectionnée</returns>
    Public Shared Function SetDefaultPrinter(ByVal PrinterName As String, Optional ByVal pMethod As enSetDefaultPrinterMethod = enSetDefaultPrinterMethod.WScript) As Boolean
        ' Only the WScript path checks its result. Registry and Shell return True once their call
        ' returns. A value outside the enum matches no case and returns False.
        Select Case pMethod
            Case enSetDefaultPrinterMethod.WScript
                Return SetDefaultPrinter_WScript(PrinterName)
            Case enSetDefaultPrinterMethod.Registry
                SetDefaultPrinter_Registry(PrinterName)
                Return True
            Case enSetDefaultPrinterMethod.Shell
                SetDefaultPrinter_Shell(PrinterName)
                Return True
        End Select
    End Function

#End Region

#Region "Private Methods"
    '----------------------------------------------------------------------------------------------------------------------------
    Private Shared Function SetDefaultPrinter_WScript(ByVal strPrinterName As String) As Boolean
        '----------------------------------------------------------------------------------------------------------------------------

        Dim PD As PrintDocument = New PrintDocument()
        ' The previous default is kept so it can be restored if the change fails.
        Dim defPrinter As String = PD.PrinterSettings.PrinterName
        ' Late-bound COM object, so the member calls below are resolved at run time.
        Dim WSHnet = CreateObject("WScript.Network")

        Try

            'This should change the user default printer.
            WSHnet.SetDefaultPrinter(strPrinterName)

            'Set printer name as default as per .Net's perspective.
            PD.PrinterSettings.PrinterName = strPrinterName

            ' IsValid is False when the name is not an installed printer. The old default is then
            ' put back.
            If PD.PrinterSettings.IsValid Then
                Return True
            Else
                WSHnet.SetDefaultPrinter(defPrinter)
                Return False
            End If


        Catch e As Exception
            ' An exception also restores the previous default.
            WSHnet.SetDefaultPrinter(defPrinter)
            Return False
        Finally
            WSHnet = Nothing
            PD = Nothing
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------
    Private Shared Sub SetDefaultPrinter_Registry(ByVal prtName As String)
        '----------------------------------------------------------------------------------------------------------------------------

        'This function uses the Registry.  
        'The change takes effect immediately.
        Dim reg As RegistryKey
        ' Opens HKCU\Software\Microsoft\Windows NT\CurrentVersion\Windows. Only the last key is
        ' opened writable, and only the current user is affected.
        Dim regCU As RegistryKey = Registry.CurrentUser
        reg = regCU.OpenSubKey("Software")
        reg = reg.OpenSubKey("Microsoft")
        reg = reg.OpenSubKey("Windows NT")
        reg = reg.OpenSubKey("CurrentVersion")
        reg = reg.OpenSubKey("Windows", True)
        ' The value has the form name,driver,port. Here the port is always written as FILE:.
        reg.SetValue("Device", prtName & ",winspool,FILE:")
        reg.Flush()
        reg.Close()
        regCU.Close()

    End Sub

    '----------------------------------------------------------------------------------------------------------------------------
    Private Shared Sub SetDefaultPrinter_Shell(ByVal PrinterName As String)
        '----------------------------------------------------------------------------------------------------------------------------

        'A quote in the name would end the quoted argument of the command line
        If InStr(PrinterName, """") <> 0 Then Exit Sub

        'This function uses its own process, rundll32.exe, to set the default printer
        Dim LoadString As String = String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", PrinterName)

        ' Wait is False, so this returns before rundll32 has finished. /y sets the default printer
        ' and /n names it.
        Shell(LoadString, AppWinStyle.MinimizedFocus, False)

    End Sub

    '----------------------------------------------------------------------------------------------------------------------------
#End Region

End Class
