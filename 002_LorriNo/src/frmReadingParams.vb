' Dialog for entering SQL server, port, login and password used for reading data. A test button
' tries an ADO connection through the HDBODBC32 ODBC driver to the current company database. The
' OK and cancel buttons set DialogResult. Closing in any other way counts as Abort.
Imports ObsaTix.IXVINOR
Imports LorriNo.SBOTools

Public Class frmReadingParams


    Private Sub frmReadingParams_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing with the window button leaves DialogResult at None, so the caller receives
        ' Abort, the same as cancel.
        If Me.DialogResult = Windows.Forms.DialogResult.None Then
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        Me.DialogResult = Windows.Forms.DialogResult.None
        ' TopMost is set here and dropped again in Load, which only brings the dialog in front
        ' when it appears.
        MyBase.TopMost = True
    End Sub

    Private Sub bTester2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTester2.Click
        ' The database name comes from SBOcomp.CompanyDB, so only server, port and credentials are
        ' taken from the form.
        Dim CString As String = "DRIVER={HDBODBC32};UID=" + tSQLLogin2.Text + ";PWD=" + tSQLPassword2.Text + ";SERVERNODE=" + tSQLServer2.Text + ":" + tPort.Text + ";DATABASE=" + SBOcomp.CompanyDB
        Try
            Dim ADOConn As New ADODB.Connection
            ADOConn.ConnectionString = CString
            ADOConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Any failure to open is caught below, and its message is shown to the user.
            ADOConn.Open()
            Marshal.ReleaseComObject(ADOConn)
            MsgBox("Connexion réussie", MsgBoxStyle.Information, Me.Text)
        Catch ex As Exception
            MsgBox("Echec du test de connexion : " + ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub bEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bEnd.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub bAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnnuler.Click
        Me.DialogResult = Windows.Forms.DialogResult.Abort
    End Sub

    ''' <summary>
    ''' The connection fields can be edited only while reading is active.
    ''' </summary>
    Private Sub chReadingActive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cReadingActive.CheckedChanged
        tSQLServer2.Enabled = cReadingActive.Checked
        tPort.Enabled = cReadingActive.Checked
        tSQLLogin2.Enabled = cReadingActive.Checked
        tSQLPassword2.Enabled = cReadingActive.Checked
    End Sub

    Private Sub frmReadingParams_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Me.Activate()
        Me.Focus()
        MyBase.TopMost = False
    End Sub
End Class
