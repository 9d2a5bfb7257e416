' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): the company object, which logs on to
' one company database, kept here in MariaDB (see stubs/MariaDbBridge), and hands out the business
' objects. Written from its callers in 002_LorriNo.
Imports System.Xml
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

        ' The error codes of this stand-in.
        Friend Const ErrDatabase As Integer = -1
        Friend Const ErrNotFound As Integer = -2
        Friend Const ErrExists As Integer = -3
        Friend Const ErrInvalid As Integer = -4
        Friend Const ErrLogin As Integer = -5

        Private _errCode As Integer
        Private _errText As String = ""
        Private _inTransaction As Boolean
        Private ReadOnly _columns As New Dictionary(Of String, List(Of ColumnInfo))(StringComparer.OrdinalIgnoreCase)
        Friend NewObjectKey As String = ""

        ''' <summary>Logs on: opens the company's database and checks that the user exists (server,
        ''' database and user left empty take the stand-in settings). 0 when done.</summary>
        Public Function Connect() As Integer
            ClearError()
            Try
                If StandInConnection IsNot Nothing Then Disconnect()
                If String.IsNullOrEmpty(Server) Then Server = MariaDbBridge.Db.DefaultServer
                If String.IsNullOrEmpty(CompanyDB) Then CompanyDB = MariaDbBridge.Db.DefaultCompanyDB
                If String.IsNullOrEmpty(UserName) Then UserName = MariaDbBridge.Db.DefaultUserName
                Dim cn = MariaDbBridge.Db.Open(Server, CompanyDB, DbUserName, DbPassword)
                Using c As New MySqlCommand("SELECT COUNT(*) FROM OUSR WHERE USER_CODE = @u", cn)
                    c.Parameters.AddWithValue("@u", UserName)
                    If CLng(c.ExecuteScalar()) = 0 Then
                        cn.Dispose()
                        Return SetError(ErrLogin, "Invalid user name: " & UserName)
                    End If
                End Using
                StandInConnection = cn
                _columns.Clear()
                Return 0
            Catch ex As Exception
                Return SetError(ErrLogin, "Connection to the company database failed: " & ex.Message)
            End Try
        End Function

        ''' <summary>A cookie for the UI API to answer with a login context (GetConnectionContext).</summary>
        Public Function GetContextCookie() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        ''' <summary>Takes the login context the UI API gave ("Server=...;CompanyDB=...;UserName=..."),
        ''' so that Connect logs on as the client's session. 0 when it could be read.</summary>
        Public Function SetSboLoginContext(context As String) As Integer
            ClearError()
            Try
                Dim b As New Data.Common.DbConnectionStringBuilder()
                b.ConnectionString = context
                If b.ContainsKey("Server") Then Server = CStr(b("Server"))
                If b.ContainsKey("CompanyDB") Then CompanyDB = CStr(b("CompanyDB"))
                If b.ContainsKey("UserName") Then UserName = CStr(b("UserName"))
                Return 0
            Catch ex As ArgumentException
                Return SetError(ErrInvalid, "Invalid login context: " & ex.Message)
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
            Conn()
            _columns.Clear()
            Select Case objectType
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case BoObjectTypes.BoBridge : Return New SBObob(Me)
                Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
                Case BoObjectTypes.oUserKeys : Return New UserKeysMD(Me)
                Case BoObjectTypes.oBusinessPartners : Return New BusinessPartners(Me)
                Case BoObjectTypes.oServiceContracts : Return New ServiceContracts(Me)
                Case BoObjectTypes.oCustomerEquipmentCards : Return New CustomerEquipmentCards(Me)
                Case BoObjectTypes.oQuotations : Return New Documents(Me, objectType)
                Case BoObjectTypes.oUserPermissionTree : Return New UserPermissionTree(Me)
                Case BoObjectTypes.oQueryCategories : Return New QueryCategories(Me)
                Case BoObjectTypes.oUserQueries : Return New UserQueries(Me)
                Case BoObjectTypes.oFormattedSearches : Return New FormattedSearches(Me)
                Case Else : Throw New NotSupportedException("Object type " & objectType.ToString() & " is not available")
            End Select
        End Function

        ''' <summary>A business object loaded from an XML file as GetAsXML writes it.</summary>
        Public Function GetBusinessObjectFromXML(fileName As String, index As Integer) As Object
            Dim xml = IO.File.ReadAllText(fileName)
            Dim x As New XmlDocument()
            x.LoadXml(xml)
            Dim o = DirectCast(GetBusinessObject(CType(CInt(x.SelectSingleNode("/BOM/BO/AdmInfo/Object").InnerText), BoObjectTypes)), BusinessObject)
            o.ReadXml(xml)
            Return o
        End Function

        Public ReadOnly Property UserTables As UserTables
            Get
                Conn()
                Return New UserTables(Me)
            End Get
        End Property

        Public Function GetCompanyService() As CompanyService
            Conn()
            Return New CompanyService(Me)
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
                c.Parameters.AddWithValue("@p" & i, ToDb(args(i)))
            Next
            Return c
        End Function

        ''' <summary>The columns of a table of this company's database (kept until this company changes
        ''' them or hands out a new object).</summary>
        Friend Function Columns(table As String) As List(Of ColumnInfo)
            Dim list As List(Of ColumnInfo) = Nothing
            If _columns.TryGetValue(table, list) Then Return list
            list = New List(Of ColumnInfo)
            Using c = Command("SELECT COLUMN_NAME, DATA_TYPE, IS_NULLABLE FROM information_schema.COLUMNS " &
                              "WHERE TABLE_SCHEMA = DATABASE() AND LOWER(TABLE_NAME) = LOWER(@p0) ORDER BY ORDINAL_POSITION", table)
                Using r = c.ExecuteReader()
                    While r.Read()
                        list.Add(New ColumnInfo With {.Name = r.GetString(0), .DbType = r.GetString(1).ToLowerInvariant(),
                                 .NotNull = r.GetString(2) = "NO", .BaseTable = table})
                    End While
                End Using
            End Using
            _columns(table) = list
            Return list
        End Function

        Friend Sub ForgetColumns(table As String)
            _columns.Remove(table)
        End Sub

        ''' <summary>Inserts the row's values of the table's columns.</summary>
        Friend Sub Insert(table As String, row As Dictionary(Of String, Object))
            Dim cols = Columns(table).Where(Function(c) row.ContainsKey(c.Name)).Select(Function(c) c.Name).ToList()
            Exec("INSERT INTO """ & table & """ (" & String.Join(", ", cols.Select(Function(c) """" & c & """")) & ") VALUES (" &
                 String.Join(", ", cols.Select(Function(c, i) "@p" & i)) & ")", cols.Select(Function(c) row(c)).ToArray())
        End Sub

        ''' <summary>Updates the row with that key to the row's values; gives the count of rows found.</summary>
        Friend Function Update(table As String, row As Dictionary(Of String, Object), ParamArray keyColumns() As String) As Integer
            Dim cols = Columns(table).Where(Function(c) row.ContainsKey(c.Name) AndAlso Not keyColumns.Contains(c.Name, StringComparer.OrdinalIgnoreCase)).Select(Function(c) c.Name).ToList()
            Dim args = cols.Select(Function(c) row(c)).Concat(keyColumns.Select(Function(k) row(k))).ToArray()
            Return Exec("UPDATE """ & table & """ SET " & String.Join(", ", cols.Select(Function(c, i) """" & c & """ = @p" & i)) &
                        " WHERE " & String.Join(" AND ", keyColumns.Select(Function(k, i) """" & k & """ = @p" & (cols.Count + i))), args)
        End Function

        ''' <summary>Runs one data API step (in a transaction of its own unless one is open): 0 when
        ''' done, else the error code, with the error kept for GetLastError. A failed step rolls back
        ''' and ends the transaction it ran in, the caller's (StartTransaction) too.</summary>
        Friend Function InStep(work As Action) As Integer
            ClearError()
            Dim own = Not _inTransaction
            Try
                If own Then Exec("START TRANSACTION")
                work()
                If own Then Exec("COMMIT")
                Return 0
            Catch ex As Exception
                _inTransaction = False
                Try
                    Exec("ROLLBACK")
                Catch
                End Try
                Dim se = TryCast(ex, StandInError)
                If se IsNot Nothing Then Return SetError(se.Code, se.Message)
                Dim me1 = TryCast(ex, MySqlException)
                If me1 IsNot Nothing AndAlso me1.ErrorCode = MySqlErrorCode.DuplicateKeyEntry Then Return SetError(ErrExists, "This entry already exists: " & ex.Message)
                Return SetError(ErrDatabase, ex.Message)
            End Try
        End Function

        ''' <summary>The next number of an object's automatic key (ONNM.AutoKey), taken.</summary>
        Friend Function NextAutoKey(objectCode As String) As Integer
            Dim k = CInt(Scalar("SELECT AutoKey FROM ONNM WHERE ObjectCode = @p0 FOR UPDATE", objectCode))
            Exec("UPDATE ONNM SET AutoKey = @p0 WHERE ObjectCode = @p1", k + 1, objectCode)
            Return k
        End Function
    End Class

    Public Class CompanyClass
        Inherits Company
    End Class

End Namespace
