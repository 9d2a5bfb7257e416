' Shows a modal window with a given message and title, and closes it with an OK result when the
' button is clicked.
#Region "Imports"

Imports System.Windows.Forms

#End Region

Public Class MessageBox

#Region "Constructor"

    Public Sub New(ByVal pMessage As String, ByVal pTitre As String)

        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        TextBox1.Text = pMessage
        Me.Text = pTitre
        ' The dialog opens inside the constructor, so New returns only after the user closes the
        ' window.
        ShowDialog()

    End Sub

#End Region

#Region "Members"

#Region "Form Events"

#End Region

#Region "Components Events"

    Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOk.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub MessageBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Gives the dialog focus as soon as it loads.
        Me.Activate()
    End Sub

#End Region

#End Region

End Class
