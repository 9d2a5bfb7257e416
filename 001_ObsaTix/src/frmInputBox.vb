''' <summary>
''' Modal dialog whose OK and Cancel buttons set the DialogResult the caller reads after it closes,
''' with keyboard focus placed in tReponse.
''' </summary>
Public Class frmInputBox

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub frmInputBox_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Activated fires each time this window regains focus, not just on first display, so focus
        ' returns to tReponse every time.
        tReponse.Focus()
    End Sub
End Class
