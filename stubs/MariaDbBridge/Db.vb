' STAND-IN SUPPORT, not part of the product: the one place where the stand-ins of the ERP client's
' data API (Interop.SAPbobsCOM) and of ADODB/ADOX open the MariaDB server that keeps their data,
' and where SQL Server's T-SQL that MariaDB refuses, even in sql_mode MSSQL, is turned into MariaDB's.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace MariaDbBridge
    Public Module Db

        ''' <summary>A stand-in setting: the environment variable of that name, else the default.</summary>
        Public Function Setting(name As String, defaultValue As String) As String
            Dim v = Environment.GetEnvironmentVariable(name)
            Return If(String.IsNullOrEmpty(v), defaultValue, v)
        End Function

        ''' <summary>The server the stand-ins use when the caller names none (SBO_DB_SERVER).</summary>
        Public ReadOnly Property DefaultServer As String
            Get
                Return Setting("SBO_DB_SERVER", "127.0.0.1")
            End Get
        End Property

        ''' <summary>The company database the client stand-in logs on to (SBO_COMPANY_DB).</summary>
        Public ReadOnly Property DefaultCompanyDB As String
            Get
                Return Setting("SBO_COMPANY_DB", "SBO_STANDIN")
            End Get
        End Property

        ''' <summary>The client user the client stand-in logs on as (SBO_USER).</summary>
        Public ReadOnly Property DefaultUserName As String
            Get
                Return Setting("SBO_USER", "manager")
            End Get
        End Property

        ''' <summary>Opens a connection to that server and database (created from schema.sql when missing),
        ''' in sql_mode MSSQL (REAL_AS_FLOAT: a real is 4 bytes, as SQL Server's). Empty user or password take the stand-ins' own login (SBO_DB_USER, SBO_DB_PASSWORD).</summary>
        Public Function Open(server As String, database As String, Optional user As String = "", Optional password As String = "") As MySqlConnection
            Dim b As New MySqlConnectionStringBuilder()
            b.Server = If(String.IsNullOrEmpty(server), DefaultServer, server)
            b.Port = CUInt(Setting("SBO_DB_PORT", "3306"))
            b.UserID = If(String.IsNullOrEmpty(user), Setting("SBO_DB_USER", "sbo"), user)
            b.Password = If(String.IsNullOrEmpty(password), Setting("SBO_DB_PASSWORD", "sbo"), password)
            b.AllowUserVariables = True
            b.ConvertZeroDateTime = True
            b.NoBackslashEscapes = True
            b.Pooling = False
            Dim cn As New MySqlConnection(b.ConnectionString)
            cn.Open()
            Execute(cn, "SET SESSION sql_mode='MSSQL,NO_BACKSLASH_ESCAPES,REAL_AS_FLOAT'")
            If Not String.IsNullOrEmpty(database) Then
                EnsureDatabase(cn, database)
                cn.ChangeDatabase(database)
            End If
            Return cn
        End Function

        Private Sub EnsureDatabase(cn As MySqlConnection, database As String)
            Using c As New MySqlCommand("SELECT COUNT(*) FROM information_schema.SCHEMATA WHERE SCHEMA_NAME = @n", cn)
                c.Parameters.AddWithValue("@n", database)
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
            Execute(cn, "CREATE DATABASE `" & database.Replace("`", "``") & "`")
            cn.ChangeDatabase(database)
            Using s = GetType(Db).Assembly.GetManifestResourceStream("schema.sql")
                Using r As New IO.StreamReader(s)
                    For Each stmt In r.ReadToEnd().Split({";" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        If stmt.Trim() <> "" Then Execute(cn, stmt)
                    Next
                End Using
            End Using
        End Sub

        Public Function Execute(cn As MySqlConnection, sql As String, Optional tx As MySqlTransaction = Nothing) As Integer
            Using c As New MySqlCommand(sql, cn, tx)
                Return c.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Turns what MariaDB refuses of SQL Server's T-SQL into MariaDB's; what it takes passes unchanged.</summary>
        Public Function Rewrite(sql As String) As String
            If sql Is Nothing Then Return sql
            ' Texts in quotes stay as sent: they are set aside, as '0', '1', ..., while the rest is rewritten.
            Dim texts As New List(Of String)
            sql = Regex.Replace(sql, "'(?:[^']|'')*'", Function(m)
                                                          texts.Add(m.Value)
                                                          Return "'" & (texts.Count - 1) & "'"
                                                      End Function)
            ' CREATE PROC name AS <statements separated by tabs>: the log archive procedure of
            ' SBOTools.InitLogTable. MariaDB's procedure has () and a BEGIN ... END body of ";"-ended statements.
            sql = Regex.Replace(sql, "^\s*CREATE\s+PROC(?:EDURE)?\s+(\w+)\s+AS\s+(.*?)\s*$",
                Function(m) "CREATE PROCEDURE " & m.Groups(1).Value & "() BEGIN " & Regex.Replace(m.Groups(2).Value, "\t+", ";" & vbLf) & "; END",
                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' BEGIN TRAN followed by more statements without ";", DECLARE @var (MariaDB's user variables need
            ' none), SELECT @var = ... (assignment is :=), STUFF and LEN: SBOTools.AddLog's and
            ' clsDocMonitor.WriteOpen's numbered insert, and the log archive procedure.
            sql = Regex.Replace(sql, "\bBEGIN\s+TRAN(?:SACTION)?\b(\s*;)?", "START TRANSACTION;", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bDECLARE\s+@\w+\s+(?:AS\s+)?\w+(?:\s*\([^)]*\))?\s*;?", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bSELECT\s+(@\w+)\s*=(?!=)", "SELECT $1 :=", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bSTUFF\s*\(", "INSERT(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bLEN\s*\(", "CHAR_LENGTH(", RegexOptions.IgnoreCase)
            ' table WITH (UPDLOCK) (MariaDB locks the rows read with FOR UPDATE at the statement's end): the
            ' same numbered inserts of SBOTools.AddLog and clsDocMonitor.WriteOpen.
            sql = Regex.Replace(sql, "\s+WITH\s*\(\s*UPDLOCK\s*\)([^;]*)", "$1 FOR UPDATE", RegexOptions.IgnoreCase)
            ' DATEADD(d, n, date): the log archive procedure.
            sql = Regex.Replace(sql, "\bDATEADD\s*\(\s*(?:d|dd|day)\s*,\s*(-?\d+)\s*,\s*(GETDATE\s*\(\s*\)|[\w@.""\[\]]+)\s*\)",
                "DATE_ADD($2, INTERVAL $1 DAY)", RegexOptions.IgnoreCase)
            ' DATEDIFF(s, a, b): clsDocMonitor.ClearOlderThan and GetOpenState.
            sql = Regex.Replace(sql, "\bDATEDIFF\s*\(\s*(?:s|ss|second)\s*,", "TIMESTAMPDIFF(SECOND,", RegexOptions.IgnoreCase)
            ' [db]..table (the default schema of another database): SBOTools.DefineReadingCon's query of
            ' the client's common database.
            sql = Regex.Replace(sql, "\]\.\.", "].")
            ' + between strings (MariaDB's || in sql_mode MSSQL): QuotationSuperUpdate's ship-to address and
            ' DefineReadingCon's port.
            sql = ConcatStrings(sql)
            ' ISNULL(a, b): MariaDB's ISNULL takes one argument.
            sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            ' GetDate()
            sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "NOW()", RegexOptions.IgnoreCase)
            ' BEGIN/COMMIT/ROLLBACK TRANSACTION: ADOTools.DataTableToDB with pUseTransaction.
            sql = Regex.Replace(sql, "\bBEGIN\s+TRAN(SACTION)?\b", "START TRANSACTION", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\b(COMMIT|ROLLBACK)\s+TRAN(SACTION)?\b", "$1", RegexOptions.IgnoreCase)
            ' SET SCHEMA "db": SBOTools.GetReadingCnx and, on the other server type, GetADOcnx.
            sql = Regex.Replace(sql, "^\s*SET\s+SCHEMA\b", "USE", RegexOptions.IgnoreCase)
            ' sys.objects (SQL Server's catalogue view): SBOTools.SQL_ObjectExist; the schema's sysobjects view
            ' has its name and type columns.
            sql = Regex.Replace(sql, "\bsys\.objects\b", "sysobjects", RegexOptions.IgnoreCase)
            ' #MM/dd/yyyy# (Access date literal, where MariaDB reads # as a comment): ADOTools.CopyTable's
            ' INSERT in its default "Access" mode.
            sql = Regex.Replace(sql, "#(\d{2})\W(\d{2})\W(\d{4})#", "'$3-$1-$2'")
            ' smalldatetime (SQL Server's type, MariaDB's datetime): ADOTools.CopyTable's CREATE TABLE out of "Access" mode.
            sql = Regex.Replace(sql, "\bsmalldatetime\b", "datetime", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "'(\d+)'", Function(m) texts(CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>Turns a + next to a string literal or CHAR(n), outside literals, into ||.</summary>
        Private Function ConcatStrings(sql As String) As String
            Dim parts = Regex.Split(sql, "('(?:[^']|'')*')")
            For i = 0 To parts.Length - 1 Step 2
                Dim p = parts(i)
                p = Regex.Replace(p, "(\bCHAR\s*\(\s*\d+\s*\)\s*)\+", "$1||", RegexOptions.IgnoreCase)
                p = Regex.Replace(p, "\+(\s*CHAR\s*\()", "||$1", RegexOptions.IgnoreCase)
                If i > 0 Then p = Regex.Replace(p, "^(\s*)\+", "$1||")
                If i < parts.Length - 1 Then p = Regex.Replace(p, "\+(\s*)$", "||$1")
                parts(i) = p
            Next
            Return String.Concat(parts)
        End Function

    End Module
End Namespace
