' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): the company object, which logs on to
' one company database, kept here in MariaDB (see stubs/MariaDbBridge), and hands out the business
' objects. Written from its callers in 002_LorriNo.
Imports MySqlConnector

Namespace SAPbobsCOM

    Public Class Company
        Public Property Server As String = ""
        Public Property CompanyDB As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property DbUserName As String = ""
        Public Property DbPassword As String = ""
        Public Property UseTrusted As Boolean
        Public Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_MSSQL2012
        Public Property XmlExportType As BoXmlExportTypes = BoXmlExportTypes.xet_ExportImportMode
        Public Property XMLAsString As Boolean = True

        ''' <summary>Stand-in only: the open MariaDB connection of this company (Nothing when not connected).</summary>
        Public StandInConnection As MySqlConnection

        Private _errCode As Integer
        Private _errText As String = ""
        Private _inTransaction As Boolean
        Friend NewObjectKey As String = ""

        ''' <summary>Logs on: opens the company's database and checks that the user exists. 0 when done.</summary>
        Public Function Connect() As Integer
            ClearError()
            Try
                If StandInConnection IsNot Nothing Then Disconnect()
                If String.IsNullOrEmpty(CompanyDB) Then CompanyDB = MariaDbBridge.Db.DefaultCompanyDB
                If String.IsNullOrEmpty(UserName) Then UserName = MariaDbBridge.Db.DefaultUserName
                Dim cn = MariaDbBridge.Db.Open(Server, CompanyDB, DbUserName, DbPassword)
                Using c As New MySqlCommand("SELECT COUNT(*) FROM OUSR WHERE USER_CODE = @u", cn)
                    c.Parameters.AddWithValue("@u", UserName)
                    If CLng(c.ExecuteScalar()) = 0 Then
                        cn.Dispose()
                        Return SetError(-4008, "Invalid user name: " & UserName)
                    End If
                End Using
                StandInConnection = cn
                Return 0
            Catch ex As Exception
                Return SetError(-111, "Connection to the company database failed: " & ex.Message)
            End Try
        End Function

        Public ReadOnly Property Connected As Boolean
            Get
                Return StandInConnection IsNot Nothing
            End Get
        End Property

        Public Sub Disconnect()
            If StandInConnection Is Nothing Then Return
            If _inTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack)
            StandInConnection.Dispose()
            StandInConnection = Nothing
        End Sub

        Public ReadOnly Property CompanyName As String
            Get
                Return CStr(Scalar("SELECT CompnyName FROM CINF"))
            End Get
        End Property

        Public ReadOnly Property Version As Integer
            Get
                Return CInt(Scalar("SELECT Version FROM CINF"))
            End Get
        End Property

        ''' <summary>The last error a call of this company or of one of its objects left.</summary>
        Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
            errCode = _errCode
            errMsg = _errText
        End Sub

        Public Function GetLastErrorCode() As Integer
            Return _errCode
        End Function

        Public Function GetLastErrorDescription() As String
            Return _errText
        End Function

        Friend Function SetError(code As Integer, text As String) As Integer
            _errCode = code
            _errText = text
            Return code
        End Function

        Friend Sub ClearError()
            _errCode = 0
            _errText = ""
        End Sub

        ''' <summary>The key of the object the last Add made.</summary>
        Public Function GetNewObjectKey() As String
            Return NewObjectKey
        End Function

        Public Sub StartTransaction()
            If _inTransaction Then Throw New InvalidOperationException("A transaction is already open")
            Exec("START TRANSACTION")
            _inTransaction = True
        End Sub

        Public Sub EndTransaction(endType As BoWfTransOpt)
            If Not _inTransaction Then Throw New InvalidOperationException("No transaction is open")
            _inTransaction = False
            Exec(If(endType = BoWfTransOpt.wf_Commit, "COMMIT", "ROLLBACK"))
        End Sub

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return _inTransaction
            End Get
        End Property

        Public Function GetBusinessObject(objectType As BoObjectTypes) As Object
            Select Case objectType
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case Else : Throw New NotSupportedException("Object type " & objectType.ToString() & " is not available")
            End Select
        End Function

        Friend Function Conn() As MySqlConnection
            If StandInConnection Is Nothing Then Throw New InvalidOperationException("The company is not connected")
            Return StandInConnection
        End Function

        Friend Function Exec(sql As String, ParamArray args() As Object) As Integer
            Using c = Command(sql, args)
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Scalar(sql As String, ParamArray args() As Object) As Object
            Using c = Command(sql, args)
                Dim v = c.ExecuteScalar()
                Return If(v Is DBNull.Value, Nothing, v)
            End Using
        End Function

        ''' <summary>A command on this company's connection; args are the values of @p0, @p1, ...</summary>
        Friend Function Command(sql As String, ParamArray args() As Object) As MySqlCommand
            Dim c As New MySqlCommand(sql, Conn())
            For i = 0 To args.Length - 1
                c.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Return c
        End Function
    End Class

    Public Class CompanyClass
        Inherits Company
    End Class

End Namespace
