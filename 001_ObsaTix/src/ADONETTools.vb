' Runs SQL on an open SqlConnection: single commands, scripts split into batches, and queries read
' back as one text value or a row-exists test. Each script batch goes through SqlExecute. GetOne
' and Exists both load the whole result into a DataTable before reading it.
Imports System.IO
Imports System.Text
Public Class ADONETTools

    Public Shared Sub SqlExecute(pCnx As SqlClient.SqlConnection, pReqSql As String, Optional pCommandTimeout As Integer = -1)
        Dim Cmd As New SqlClient.SqlCommand(pReqSql, pCnx)
        ' -1 keeps the command's own default timeout.
        If pCommandTimeout <> -1 Then Cmd.CommandTimeout = pCommandTimeout
        Cmd.ExecuteNonQuery()
    End Sub


    Public Shared Sub SqlExecuteScript(pCnx As SqlClient.SqlConnection, pFichierScript As String, Optional pIgnoreErreurs As Boolean = False)
        ' When errors are ignored, a batch that fails is skipped and the next batch still runs.
        If pIgnoreErreurs Then On Error Resume Next
        Dim R As StreamReader = Nothing
        Dim RS As StringBuilder = Nothing
        ' Nothing, so that with errors ignored a script that cannot be opened ends both loops at once.
        Dim L As String = Nothing
        R = New StreamReader(pFichierScript)
        L = R.ReadLine
        Do While Not L Is Nothing
            RS = New StringBuilder
            ' A batch ends only at a line that is exactly GO, with no spaces and in capitals. Each
            ' kept line is prefixed by a line break.
            Do While Not L Is Nothing AndAlso L <> "GO"
                RS.Append(vbCrLf & L)
                L = R.ReadLine
            Loop
            SqlExecute(pCnx, RS.ToString)
            ' Reads past the GO line so it does not start the next batch.
            If Not L Is Nothing Then
                L = R.ReadLine
            End If
        Loop
        If Not R Is Nothing Then R.Close()
    End Sub


    Public Shared Function GetOne(pCnx As SqlClient.SqlConnection, pReqSql As String, Optional pField As String = "") As String
        Dim DT As New DataTable
        Dim DA As New SqlClient.SqlDataAdapter(pReqSql, pCnx)
        DA.Fill(DT)
        If DT.Rows.Count < 1 Then Return ""
        If pField = "" Then
            ' A non-text value is converted, so a first column holding 5 yields "5". No rows and a
            ' null field both yield an empty string.
            If IsDBNull(DT.Rows(0).Item(0)) Then Return "" Else Return CType(DT.Rows(0).Item(0), String)
        Else
            If IsDBNull(DT.Rows(0).Item(pField)) Then Return "" Else Return CType(DT.Rows(0).Item(pField), String)
        End If
    End Function


    Public Shared Function Exists(pCnx As SqlClient.SqlConnection, pReqSql As String) As Boolean
        Dim DT As New DataTable
        Dim DA As New SqlClient.SqlDataAdapter(pReqSql, pCnx)
        DA.Fill(DT)
        Return DT.Rows.Count > 0
    End Function


End Class
