' Wraps a SqlDataReader as a forward-only cursor. Open runs the query on the given connection, or
' on DefaultCnx, and loads the first row. MoveNext advances, and Item reads the current row. Once
' K is set to non-empty text, Item passes each value with _K through Objets.StrDecrypt. Reader
' exceptions are not caught, and this class never sets LastError.
Imports System.Data.SqlClient
Public Class ADONET_SQLRecordset

    Private _EOF As Boolean = True
    Private _LastRec As Boolean = False
    Private Tb As SqlDataReader

    Public LastError As String = ""

    Private _K As String = ""
    Public WriteOnly Property K()
        Set(ByVal pValue)
            _K = CType(pValue, String)
        End Set
    End Property

    Public ReadOnly Property EOF()
        Get
            Return _EOF
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pFieldName As String)
        Get
            If _K = "" Then
                Return Tb.Item(pFieldName)
            Else
                ' The field goes through ToString first, so a null field arrives as empty text.
                Return Objets.StrDecrypt(Tb.Item(pFieldName).ToString, _K, False)
            End If
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pIndexField As Integer)
        Get
            If _K = "" Then
                Return Tb.Item(pIndexField)
            Else
                Return Objets.StrDecrypt(Tb.Item(pIndexField).ToString, _K, False)
            End If
        End Get
    End Property

    Public DefaultCnx As SqlConnection = Nothing
    Public Function Open(ByVal pReqSql As String, Optional ByVal pCnx As SqlConnection = Nothing) As Boolean
        Dim Cmd As SqlCommand
        If pCnx Is Nothing Then Cmd = New SqlCommand(pReqSql, DefaultCnx) Else Cmd = New SqlCommand(pReqSql, pCnx)
        Tb = Cmd.ExecuteReader
        ' With no rows, MoveNext is not called, and _LastRec keeps whatever an earlier Open left
        ' in it.
        If Tb.HasRows Then
            _EOF = False
            _LastRec = False
            MoveNext()
        Else
            _EOF = True
        End If
        Return True
    End Function

    Public Function Open(ByVal pCnx As SqlConnection, ByVal pReqSql As String) As Boolean
        Return Open(pReqSql, pCnx)
    End Function

    Public Function MoveNext() As Boolean
        ' After Read has returned false, the reader is not read again. With rows A and B, Open
        ' loads A, the next call loads B, and the third call sets _LastRec and EOF. Later calls
        ' only keep EOF true.
        If _LastRec Then
            _EOF = True
            Return True
        End If
        _LastRec = Not Tb.Read
        _EOF = _LastRec
        Return True
    End Function

    Public Function Close() As Boolean
        Tb.Close()
        Return True
    End Function

    Public ReadOnly Property FieldsCount()
        Get
            Return Tb.FieldCount
        End Get
    End Property

End Class
