Imports SAPbouiCOM
Imports LorriNo.SBOTools
''' <summary>
''' Form de confirmation des modifications de métadonnées SAP via le driver DIAPI
''' </summary>
''' <remarks></remarks>
Public Class frmConfirmeMetaData
    ''' <summary>
    ''' Stays Cancel unless OK is clicked, so closing with Escape or the window button reads as a
    ''' cancel.
    ''' </summary>
    Public Result As MsgBoxResult = MsgBoxResult.Cancel
    Public Sub New()

        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

    End Sub
    Private Sub bOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOK.Click
        Result = MsgBoxResult.Ok
        Me.Close()
    End Sub

    Private Sub bAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnnuler.Click
        Me.Close()
    End Sub

End Class
