' STAND-IN for the ADODB COM library (ActiveX Data Objects): Connection, Recordset, Fields, Field,
' Stream and the enums the code names. It opens the server and database that the connection string
' names on MariaDB (through MariaDbBridge) and reads each result whole, as a client cursor does.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace ADODB

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum ExecuteOptionEnum
        adExecuteNoRecords = 128
    End Enum

    Public Enum DataTypeEnum
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adDate = 7
        adBSTR = 8
        adBoolean = 11
        adVariant = 12
        adDecimal = 14
        adTinyInt = 16
        adUnsignedTinyInt = 17
        adUnsignedSmallInt = 18
        adUnsignedInt = 19
        adBigInt = 20
        adUnsignedBigInt = 21
        adBinary = 128
        adChar = 129
        adWChar = 130
        adNumeric = 131
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adPropVariant = 138
        adVarNumeric = 139
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
        adVarBinary = 204
        adLongVarBinary = 205
        adArray = 8192
    End Enum

    Public Enum StreamTypeEnum
        adTypeBinary = 1
    End Enum

    Public Enum ConnectModeEnum
        adModeUnknown = 0
    End Enum

    Public Enum StreamOpenOptionsEnum
        adOpenStreamUnspecified = -1
    End Enum

    Public Enum SaveOptionsEnum
        adSaveCreateOverWrite = 2
    End Enum

    Public Class Connection
        Public Property ConnectionString As String = ""
        Public Property CursorLocation As CursorLocationEnum
        Friend Cn As MySqlConnection

        ''' <summary>Opens the database the connection string names (Initial Catalog or Database) on the
        ''' server it names (Data Source, Server or SERVERNODE; a port or instance after it is left to
        ''' the stand-in's setting), with its User ID/UID and Password/PWD. OLE DB and ODBC forms alike.</summary>
        Public Sub Open()
            Dim p As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part In Me.ConnectionString.Split(";"c)
                Dim i = part.IndexOf("="c)
                If i > 0 Then p(part.Substring(0, i).Trim()) = part.Substring(i + 1).Trim()
            Next
            Dim server = Value(p, "Data Source", "Server", "SERVERNODE").Split(":"c, ","c, "\"c)(0)
            Cn = MariaDbBridge.Db.Open(server, Value(p, "Initial Catalog", "Database"), Value(p, "User ID", "UID"), Value(p, "Password", "PWD"))
        End Sub

        Private Shared Function Value(p As Dictionary(Of String, String), ParamArray keys() As String) As String
            For Each k In keys
                If p.ContainsKey(k) Then Return p(k)
            Next
            Return ""
        End Function

        ''' <summary>Runs the statement; a statement that returns no rows gives a closed recordset.</summary>
        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
            ' Options is ignored here, so adExecuteNoRecords still builds a recordset, which ADO
            ' does not. For a statement with no rows, EOF then reads True instead of raising ADO's
            ' error on a closed recordset.
            Dim rs As New Recordset
            RecordsAffected = rs.Load(CommandText, Me)
            Return rs
        End Function
    End Class

    Public Class Recordset
        Public Property CursorLocation As CursorLocationEnum
        Public ReadOnly Property Fields As New Fields
        Friend Rows As New List(Of Object())
        Friend Position As Integer

        ''' <summary>
        ''' CursorType, LockType and Options are ignored here, so every result is read whole into
        ''' memory. Calling Open on a recordset that is already open reloads it, while ADO raises an
        ''' error.
        ''' </summary>
        Public Sub Open(Source As String, ActiveConnection As Connection, Optional CursorType As Integer = -1, Optional LockType As Integer = -1, Optional Options As Integer = -1)
            Load(Source, ActiveConnection)
        End Sub

        ''' <summary>Reads the whole first result; calls on one connection from several threads take turns.</summary>
        Friend Function Load(sql As String, cn As Connection) As Integer
            Close()
            SyncLock cn
                Using c = Command(sql, cn.Cn), r = c.ExecuteReader()
                    Dim schema = r.GetSchemaTable()
                    For i = 0 To r.FieldCount - 1
                        Fields.List.Add(New Field(Me, i, r.GetName(i), CType(schema.Rows(i)("ProviderType"), MySqlDbType), CInt(schema.Rows(i)("ColumnSize"))))
                    Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For i = 0 To r.FieldCount - 1
                            If r.IsDBNull(i) Then
                                row(i) = DBNull.Value
                            ElseIf Fields.List(i).Type = DataTypeEnum.adDBTimeStamp OrElse Fields.List(i).Type = DataTypeEnum.adDBDate Then
                                row(i) = r.GetDateTime(i)
                            ElseIf Fields.List(i).Type = DataTypeEnum.adBoolean Then
                                row(i) = r.GetBoolean(i)
                            Else
                                row(i) = r.GetValue(i)
                            End If
                        Next
                        Rows.Add(row)
                    End While
                    r.Close()
                    Return r.RecordsAffected
                End Using
            End SyncLock
        End Function

        ''' <summary>The statement in MariaDB's SQL. In INSERT INTO t (columns) VALUES (...), a text for a date
        ''' column is read in the current culture's date format, as SQL Server reads it in its session's
        ''' (ADOTools.DataTableToDB writes dates so), and passed as that date.</summary>
        Private Shared Function Command(sql As String, cn As MySqlConnection) As MySqlCommand
            Dim c As New MySqlCommand(MariaDbBridge.Db.Rewrite(sql), cn)
            Dim m = Regex.Match(c.CommandText, "^\s*INSERT\s+INTO\s+([^\s(]+)\s*\(([^)]*)\)\s*VALUES\s*\((.*)\)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim cols = m.Groups(2).Value.Split(","c).Select(Function(n) n.Trim(" "c, "["c, "]"c)).ToArray()
            Dim vals = Regex.Matches(m.Groups(3).Value, "'(?:[^']|'')*'|[^,\s][^,]*")
            Dim d As Date
            ' The table's date columns are read only when a quoted text reads as a date.
            If Not m.Success OrElse vals.Count <> cols.Length OrElse
                Not vals.Cast(Of Match).Any(Function(v) v.Value.StartsWith("'") AndAlso Date.TryParse(v.Value.Trim("'"c), d)) Then Return c
            Dim dates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using q As New MySqlCommand("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND DATA_TYPE IN ('date', 'datetime', 'timestamp')", cn)
                q.Parameters.AddWithValue("@t", m.Groups(1).Value.Trim("["c, "]"c))
                Using r = q.ExecuteReader()
                    While r.Read()
                        dates.Add(r.GetString(0))
                    End While
                End Using
            End Using
            For i = vals.Count - 1 To 0 Step -1
                Dim at = m.Groups(3).Index + vals(i).Index
                If dates.Contains(cols(i)) AndAlso vals(i).Value.StartsWith("'") AndAlso Date.TryParse(vals(i).Value.Trim("'"c), d) Then
                    c.CommandText = c.CommandText.Remove(at, vals(i).Length).Insert(at, "@d" & i)
                    c.Parameters.AddWithValue("@d" & i, d)
                End If
            Next
            Return c
        End Function

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' Always the number of rows read. ADO can return -1 for a cursor that cannot count
                ' its rows.
                Return Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            ' Position grows without a check, even past the last row. ADO raises an error when
            ' MoveNext is called at EOF.
            Position += 1
        End Sub

        Public Sub Close()
            ' Clearing leaves the recordset usable, with no fields and EOF True. ADO raises an
            ' error on most calls to a closed recordset.
            Fields.List.Clear()
            Rows.Clear()
            Position = 0
        End Sub
    End Class

    Public Class Fields
        Friend List As New List(Of Field)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A field by its ordinal or by its name, in any case.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If Not TypeOf Index Is String Then Return List(CInt(Index))
                For Each f In List
                    If String.Equals(f.Name, Index, StringComparison.OrdinalIgnoreCase) Then Return f
                Next
                Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & Index)
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset, ordinal As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As DataTypeEnum
        Public ReadOnly Property DefinedSize As Integer

        Friend Sub New(rs As Recordset, ordinal As Integer, name As String, t As MySqlDbType, size As Integer)
            Me.rs = rs : Me.ordinal = ordinal : Me.Name = name : DefinedSize = size
            Select Case t
                Case MySqlDbType.VarChar, MySqlDbType.VarString : Type = DataTypeEnum.adVarChar
                Case MySqlDbType.String : Type = DataTypeEnum.adChar
                Case MySqlDbType.TinyText, MySqlDbType.Text, MySqlDbType.MediumText, MySqlDbType.LongText : Type = DataTypeEnum.adLongVarChar
                Case MySqlDbType.Int16, MySqlDbType.UInt16 : Type = DataTypeEnum.adSmallInt
                Case MySqlDbType.Int24, MySqlDbType.UInt24, MySqlDbType.Int32, MySqlDbType.UInt32, MySqlDbType.Year : Type = DataTypeEnum.adInteger
                Case MySqlDbType.Int64, MySqlDbType.UInt64 : Type = DataTypeEnum.adBigInt
                Case MySqlDbType.Byte, MySqlDbType.UByte : Type = DataTypeEnum.adTinyInt
                Case MySqlDbType.Float : Type = DataTypeEnum.adSingle
                Case MySqlDbType.Double : Type = DataTypeEnum.adDouble
                Case MySqlDbType.Decimal, MySqlDbType.NewDecimal : Type = DataTypeEnum.adNumeric
                Case MySqlDbType.DateTime, MySqlDbType.Timestamp : Type = DataTypeEnum.adDBTimeStamp
                Case MySqlDbType.Date : Type = DataTypeEnum.adDBDate
                Case MySqlDbType.Time : Type = DataTypeEnum.adDBTime
                Case MySqlDbType.Bit, MySqlDbType.Bool : Type = DataTypeEnum.adBoolean
                Case MySqlDbType.Binary : Type = DataTypeEnum.adBinary
                Case MySqlDbType.VarBinary : Type = DataTypeEnum.adVarBinary
                Case MySqlDbType.TinyBlob, MySqlDbType.Blob, MySqlDbType.MediumBlob, MySqlDbType.LongBlob : Type = DataTypeEnum.adLongVarBinary
                Case Else : Type = DataTypeEnum.adVariant
            End Select
        End Sub

        ''' <summary>The value in the current row; DBNull for NULL.</summary>
        Public ReadOnly Property Value As Object
            Get
                ' With no current row, this throws the list's ArgumentOutOfRangeException rather
                ' than ADO's error for a missing current record.
                Return rs.Rows(rs.Position)(ordinal)
            End Get
        End Property
    End Class

    Public Class Stream
        Public Property Type As StreamTypeEnum
        Private ReadOnly data As New IO.MemoryStream

        Public Sub Open(Optional Source As Object = Nothing, Optional Mode As ConnectModeEnum = ConnectModeEnum.adModeUnknown, Optional Options As StreamOpenOptionsEnum = StreamOpenOptionsEnum.adOpenStreamUnspecified, Optional UserName As String = "", Optional Password As String = "")
            data.SetLength(0)
        End Sub

        Public Sub Write(Buffer As Object)
            ' The Type property is ignored, and Buffer must be a Byte array. Write also works
            ' without a prior Open, whereas ADO requires an open stream.
            Dim b = DirectCast(Buffer, Byte())
            data.Write(b, 0, b.Length)
        End Sub

        Public Sub SaveToFile(FileName As String, Options As SaveOptionsEnum)
            ' Options is ignored, so the file is always overwritten. With adSaveCreateNotExist,
            ' ADO fails when the file already exists.
            IO.File.WriteAllBytes(FileName, data.ToArray())
        End Sub

        ''' <summary>
        ''' This does nothing here, so the bytes stay in memory until the next Open. In ADO, a
        ''' closed stream can no longer be written.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

End Namespace
