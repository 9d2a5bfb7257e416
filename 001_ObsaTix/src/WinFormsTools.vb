Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Outils pour Windows.Forms
''' </summary>
''' <remarks></remarks>
Public Class WinFormsTools

#Region "PrivateConst"
    ''' <summary>
    ''' Message number of WM_SETREDRAW, sent to turn a control's painting off and back on.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = 11
#End Region

#Region "Private Methods"
    ' WM_SETREDRAW without user32.dll: what WinForms offers on every platform holds the layout.
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        If wParam = IntPtr.Zero Then Control.FromHandle(hWnd).SuspendLayout() Else Control.FromHandle(hWnd).ResumeLayout()
        Return IntPtr.Zero
    End Function
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Empêche l'affichage et les mises à jour pour le contrôle spécifié jusqu'à l'appel de la méthode ResumeDrawing(). 
    '''
    ''' Cette méthode évite que le contenu du contrôle ne soit reconstruit à chaque mise à jour durant l'exécution des 
    ''' différentes instructions qui pourraient avoir modifier ce contenu. 
    ''' Si un contrôle TreeView est mis à jour avec qu'un SuspendDrawing() a été appelé sur ce contrôle, il doit être remis à jour
    ''' explicitement par un ResumeDrawing() 
    ''' 
    ''' </summary>
    ''' <param name="pControl">Contrôle</param>
    Public Shared Sub SuspendDrawing(ByVal pControl As Control)
        ' wParam 0 holds the layout while the control still accepts changes. Each call needs a
        ' matching ResumeDrawing, or the layout stays held.
        SendMessage(pControl.Handle, WinFormsTools.WM_SETREDRAW, New IntPtr(0), IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Entame le réaffichage des mises à jour pour le contrôle étant indiqué suite aux appels de la méthode SuspendDrawing.
    ''' </summary>
    ''' <param name="pControl">Contrôle</param>
    Public Shared Sub ResumeDrawing(ByVal pControl As Control)
        ' A non-zero wParam lets the layout go on but repaints nothing by itself. The Refresh
        ' below redraws whatever changed while it was held.
        SendMessage(pControl.Handle, WinFormsTools.WM_SETREDRAW, New IntPtr(-1), IntPtr.Zero)
        pControl.Refresh()
    End Sub

#End Region

End Class
