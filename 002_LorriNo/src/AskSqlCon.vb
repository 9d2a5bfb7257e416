''' <summary>
''' A modal dialog that collects a SQL login and password. The caller may preset Login and Pass, and
''' the Load handler copies them into the text boxes. Save accepts the input only when both fields
''' are non-empty, then returns OK. Cancel clears both fields and returns Cancel, so callers should
''' check DialogResult before using the values.
''' </summary>
Public Class AskSqlCon
    Public Login As String
    Public Pass As String

    Private Sub bSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSave.Click
        Login = tSQLLogin.Text
        Pass = tSqlPass.Text
        If Login = "" Or Pass = "" Then
            MsgBox("Les informations de connexions ne sont pas complètes", MsgBoxStyle.Critical)
            Return
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub AskSqlCon_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tSQLLogin.Text = Login
        tSqlPass.Text = Pass
    End Sub

    Private Sub bAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnnuler.Click
        Login = ""
        Pass = ""
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
