' Wraps an OleDbDataReader as a forward-only cursor. Open runs the query and reads the first row,
' MoveNext steps forward, and Item reads the current row while EOF is false. Exceptions are
' caught, stored in LastError and reported as False.
Imports System.Data.OleDb
Public Class ADONET_OLERecordset

    Private _EOF As Boolean = True
    Private Tb As OleDbDataReader

    Public LastError As String = ""

    Public ReadOnly Property EOF()
        Get
            Return _EOF
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pFieldName As String)
        Get
            Return Tb.Item(pFieldName)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pIndexField As Integer)
        Get
            Return Tb.Item(pIndexField)
        End Get
    End Property

    Public Function Open(ByVal pReqSql As String, ByVal pCnx As OleDbConnection) As Boolean
        Try
            Dim Cmd As New OleDbCommand(pReqSql, pCnx)
            Tb = Cmd.ExecuteReader
            ' EOF is true at once when the query returns no rows. A failed Open leaves EOF
            ' unchanged, which is True on a fresh object.
            _EOF = Not Tb.Read
            Return True
        Catch E As Exception
            LastError = E.Message
            Return False
        End Try
    End Function


    Public Function MoveNext() As Boolean
        Try
            _EOF = Not Tb.Read
            Return True
        Catch E As Exception
            LastError = E.Message
            Return False
        End Try
    End Function


    Public Function Close() As Boolean
        Try
            Tb.Close()
            Return True
        Catch E As Exception
            LastError = E.Message
            Return False
        End Try
    End Function

End Class
