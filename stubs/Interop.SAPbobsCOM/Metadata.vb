' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): the user metadata objects. UserTablesMD,
' UserFieldsMD (with ValidValues) and UserKeysMD create, change and drop the real "@NAME" tables, their
' U_ columns and their keys, and keep the client's metadata tables (OUTB, CUFD, UFD1, OUKD, UKD1) in
' step; UserTables and UserTable read and write the rows of a user table. Written from the callers in
' 002_LorriNo.

Namespace SAPbobsCOM

    Friend Module Meta
        ''' <summary>The name a user table is kept under: upper case, without "@".</summary>
        Friend Function UserTableName(name As String) As String
            Return name.TrimStart("@"c).ToUpperInvariant()
        End Function

        ''' <summary>The table a user field or key belongs to: "@NAME" for a user table (named with or
        ''' without "@"), else the system table as named.</summary>
        Friend Function FieldTable(c As Company, name As String) As String
            If name.StartsWith("@") Then Return "@" & UserTableName(name)
            If CInt(c.Scalar("SELECT COUNT(*) FROM OUTB WHERE TableName = @p0", UserTableName(name))) > 0 Then Return "@" & UserTableName(name)
            Return name.ToUpperInvariant()
        End Function

        Friend Function Quote(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function
    End Module

    ''' <summary>A user table's definition (OUTB) and the table itself.</summary>
    Public Class UserTablesMD
        Private ReadOnly _company As Company
        Private _loaded As String

        Public Property TableName As String = ""
        Public Property TableDescription As String = ""
        Public Property TableType As BoUTBTableType
        Public Property Archivable As BoYesNoEnum

        Friend Sub New(company As Company)
            _company = company
        End Sub

        Public Function GetByKey(tableName As String) As Boolean
            _company.ClearError()
            Using r = _company.Command("SELECT TableName, Descr, ObjectType, Archivable FROM OUTB WHERE TableName = @p0", UserTableName(tableName)).ExecuteReader()
                If Not r.Read() Then
                    _company.SetError(Company.ErrNotFound, "No user table " & tableName)
                    Return False
                End If
                Me.TableName = r.GetString(0)
                TableDescription = If(r.IsDBNull(1), "", r.GetString(1))
                TableType = CType(r.GetInt32(2), BoUTBTableType)
                Archivable = CType(ToType(If(r.IsDBNull(3), "N", r.GetString(3)), GetType(BoYesNoEnum)), BoYesNoEnum)
            End Using
            _loaded = Me.TableName
            Return True
        End Function

        ''' <summary>Creates the table "@NAME" (Code, Name) and its OUTB row.</summary>
        Public Function Add() As Integer
            Dim name = UserTableName(TableName)
            Return _company.InStep(
                Sub()
                    If name = "" Then Throw New StandInError(Company.ErrInvalid, "The table name is missing")
                    If CInt(_company.Scalar("SELECT COUNT(*) FROM OUTB WHERE TableName = @p0", name)) > 0 Then
                        Throw New StandInError(Company.ErrExists, "User table " & name & " already exists")
                    End If
                    _company.Exec("CREATE TABLE " & Quote("@" & name) & " (""Code"" VARCHAR(50) NOT NULL PRIMARY KEY, ""Name"" VARCHAR(100))")
                    _company.Exec("INSERT INTO OUTB (TableName, Descr, TblNum, ObjectType, Archivable) " &
                                  "SELECT @p0, @p1, COALESCE(MAX(TblNum), 0) + 1, @p2, @p3 FROM OUTB", name, TableDescription, CInt(TableType), Archivable)
                    _company.ForgetColumns("@" & name)
                End Sub)
        End Function

        Public Function Update() As Integer
            Return _company.InStep(
                Sub()
                    If _loaded Is Nothing Then Throw New StandInError(Company.ErrNotFound, "No user table loaded")
                    _company.Exec("UPDATE OUTB SET Descr = @p0, Archivable = @p1 WHERE TableName = @p2", TableDescription, Archivable, _loaded)
                End Sub)
        End Function

        ''' <summary>Drops the table with its fields' and keys' definitions.</summary>
        Public Function Remove() As Integer
            Return _company.InStep(
                Sub()
                    If _loaded Is Nothing Then Throw New StandInError(Company.ErrNotFound, "No user table loaded")
                    _company.Exec("DROP TABLE " & Quote("@" & _loaded))
                    _company.Exec("DELETE FROM OUTB WHERE TableName = @p0", _loaded)
                    For Each t In {"CUFD", "UFD1"}
                        _company.Exec("DELETE FROM " & t & " WHERE TableID = @p0", "@" & _loaded)
                    Next
                    For Each t In {"OUKD", "UKD1"}
                        _company.Exec("DELETE FROM " & t & " WHERE TableName = @p0", "@" & _loaded)
                    Next
                    _company.ForgetColumns("@" & _loaded)
                    _loaded = Nothing
                End Sub)
        End Function
    End Class

    ''' <summary>The valid values of a user field being defined: one current line at a time.</summary>
    Public Class ValidValues
        ''' <summary>
        ''' Unlike the library's ValidValues, this stub has no Count and no SetCurrentLine. The
        ''' current line moves only on Add, so Value and Description reach just the line selected by
        ''' the last Add (the first line until then).
        ''' </summary>
        Friend ReadOnly Lines As New List(Of String()) From {New String() {"", ""}}
        Private _current As Integer

        Public Property Value As String
            Get
                Return Lines(_current)(0)
            End Get
            Set(v As String)
                Lines(_current)(0) = v
            End Set
        End Property

        Public Property Description As String
            Get
                Return Lines(_current)(1)
            End Get
            Set(v As String)
                Lines(_current)(1) = v
            End Set
        End Property

        Public Sub Add()
            Lines.Add(New String() {"", ""})
            _current = Lines.Count - 1
        End Sub
    End Class

    ''' <summary>A user field's definition (CUFD, UFD1) and its U_ column.</summary>
    Public Class UserFieldsMD
        Private ReadOnly _company As Company
        Private _loadedTable As String
        Private _loadedId As Integer

        Public Property TableName As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Type As BoFieldTypes
        Public Property SubType As BoFldSubTypes
        Public Property Size As Integer
        Public Property EditSize As Integer
        Public Property DefaultValue As String = ""
        Public Property Mandatory As BoYesNoEnum
        Public Property LinkedTable As String = ""
        Public ReadOnly Property ValidValues As New ValidValues

        Friend Sub New(company As Company)
            _company = company
        End Sub

        Public Function GetByKey(tableName As String, fieldID As Integer) As Boolean
            _company.ClearError()
            Dim table = FieldTable(_company, tableName)
            Using r = _company.Command("SELECT AliasID, Descr, TypeID, EditType, SizeID, EditSize, Dflt, NotNull, RTable FROM CUFD " &
                                       "WHERE TableID = @p0 AND FieldID = @p1", table, fieldID).ExecuteReader()
                If Not r.Read() Then
                    _company.SetError(Company.ErrNotFound, "No user field " & fieldID & " in " & tableName)
                    Return False
                End If
                Me.TableName = table
                Name = r.GetString(0)
                Description = If(r.IsDBNull(1), "", r.GetString(1))
                Type = CType(ToType(r.GetValue(2), GetType(BoFieldTypes)), BoFieldTypes)
                SubType = CType(ToType(If(r.IsDBNull(3), "", r.GetValue(3)), GetType(BoFldSubTypes)), BoFldSubTypes)
                Size = If(r.IsDBNull(4), 0, r.GetInt32(4))
                EditSize = If(r.IsDBNull(5), 0, r.GetInt32(5))
                DefaultValue = If(r.IsDBNull(6), "", r.GetString(6))
                Mandatory = If(Not r.IsDBNull(7) AndAlso r.GetString(7) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
                LinkedTable = If(r.IsDBNull(8), "", r.GetString(8))
            End Using
            ValidValues.Lines.Clear()
            Using r = _company.Command("SELECT FldValue, Descr FROM UFD1 WHERE TableID = @p0 AND FieldID = @p1 ORDER BY IndexID", table, fieldID).ExecuteReader()
                While r.Read()
                    ValidValues.Lines.Add(New String() {r.GetString(0), If(r.IsDBNull(1), "", r.GetString(1))})
                End While
            End Using
            If ValidValues.Lines.Count = 0 Then ValidValues.Lines.Add(New String() {"", ""})
            _loadedTable = table
            _loadedId = fieldID
            Return True
        End Function

        ''' <summary>The column's SQL type and its size as CUFD keeps it.</summary>
        Private Function ColumnType(ByRef kept As Integer) As String
            Select Case Type
                Case BoFieldTypes.db_Alpha
                    kept = If(EditSize > 0, EditSize, If(Size > 0, Size, 10))
                    Return "VARCHAR(" & kept & ")"
                Case BoFieldTypes.db_Memo : kept = 64000 : Return "LONGTEXT"
                Case BoFieldTypes.db_Numeric : kept = If(EditSize > 0, EditSize, 11) : Return "INT"
                Case BoFieldTypes.db_Date : kept = 8 : Return "DATETIME"
                Case Else : kept = 20 : Return "DECIMAL(19,6)"
            End Select
        End Function

        Private Function ColumnDefinition(ByRef kept As Integer) As String
            Dim sql = """U_" & Name & """ " & ColumnType(kept)
            If DefaultValue <> "" AndAlso Type <> BoFieldTypes.db_Memo Then sql &= " DEFAULT '" & DefaultValue.Replace("'", "''") & "'"
            If Mandatory = BoYesNoEnum.tYES Then sql &= " NOT NULL"
            Return sql
        End Function

        ''' <summary>Adds the U_ column to the table and its definition to CUFD and UFD1.</summary>
        Public Function Add() As Integer
            Return _company.InStep(
                Sub()
                    If Name = "" OrElse TableName = "" Then Throw New StandInError(Company.ErrInvalid, "The field's table or name is missing")
                    Dim table = FieldTable(_company, TableName)
                    If _company.Columns(table).Count = 0 Then Throw New StandInError(Company.ErrInvalid, "No table " & TableName)
                    If CInt(_company.Scalar("SELECT COUNT(*) FROM CUFD WHERE TableID = @p0 AND AliasID = @p1", table, Name)) > 0 OrElse
                       _company.Columns(table).Any(Function(c) String.Equals(c.Name, "U_" & Name, StringComparison.OrdinalIgnoreCase)) Then
                        Throw New StandInError(Company.ErrExists, "Field U_" & Name & " already exists in " & table)
                    End If
                    Dim kept As Integer
                    _company.Exec("ALTER TABLE " & Quote(table) & " ADD " & ColumnDefinition(kept))
                    _company.ForgetColumns(table)
                    Dim id = CInt(_company.Scalar("SELECT COALESCE(MAX(FieldID) + 1, 0) FROM CUFD WHERE TableID = @p0", table))
                    _company.Exec("INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditType, SizeID, EditSize, Dflt, NotNull, RTable) " &
                                  "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                                  table, id, Name, Description, Type, SubType, kept, kept, DefaultValue, Mandatory, LinkedTable)
                    SaveValidValues(table, id)
                End Sub)
        End Function

        ''' <summary>Changes the description, size, default and valid values of the loaded field.</summary>
        Public Function Update() As Integer
            Return _company.InStep(
                Sub()
                    If _loadedTable Is Nothing Then Throw New StandInError(Company.ErrNotFound, "No user field loaded")
                    Dim kept As Integer
                    _company.Exec("ALTER TABLE " & Quote(_loadedTable) & " MODIFY " & ColumnDefinition(kept))
                    _company.ForgetColumns(_loadedTable)
                    _company.Exec("UPDATE CUFD SET Descr = @p0, SizeID = @p1, EditSize = @p1, Dflt = @p2, NotNull = @p3, RTable = @p4 WHERE TableID = @p5 AND FieldID = @p6",
                                  Description, kept, DefaultValue, Mandatory, LinkedTable, _loadedTable, _loadedId)
                    SaveValidValues(_loadedTable, _loadedId)
                End Sub)
        End Function

        ''' <summary>Drops the U_ column and its definition.</summary>
        Public Function Remove() As Integer
            Return _company.InStep(
                Sub()
                    If _loadedTable Is Nothing Then Throw New StandInError(Company.ErrNotFound, "No user field loaded")
                    _company.Exec("ALTER TABLE " & Quote(_loadedTable) & " DROP COLUMN " & Quote("U_" & Name))
                    _company.ForgetColumns(_loadedTable)
                    _company.Exec("DELETE FROM CUFD WHERE TableID = @p0 AND FieldID = @p1", _loadedTable, _loadedId)
                    _company.Exec("DELETE FROM UFD1 WHERE TableID = @p0 AND FieldID = @p1", _loadedTable, _loadedId)
                    _loadedTable = Nothing
                End Sub)
        End Function

        Private Sub SaveValidValues(table As String, id As Integer)
            _company.Exec("DELETE FROM UFD1 WHERE TableID = @p0 AND FieldID = @p1", table, id)
            Dim i = 0
            For Each v In ValidValues.Lines.Where(Function(l) l(0) <> "")
                _company.Exec("INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr) VALUES (@p0, @p1, @p2, @p3, @p4)", table, id, i, v(0), v(1))
                i += 1
            Next
        End Sub
    End Class

    ''' <summary>The columns of a user key being defined: one current element at a time.</summary>
    Public Class UserKeysMD_Elements
        ''' <summary>
        ''' Unlike the library's elements collection, this stub has no Count and no SetCurrentLine,
        ''' so ColumnAlias always reads and writes the last element.
        ''' </summary>
        Friend ReadOnly Aliases As New List(Of String) From {""}

        Public Property ColumnAlias As String
            Get
                Return Aliases(Aliases.Count - 1)
            End Get
            Set(v As String)
                Aliases(Aliases.Count - 1) = v
            End Set
        End Property

        Public Sub Add()
            Aliases.Add("")
        End Sub
    End Class

    ''' <summary>A user key's definition (OUKD, UKD1) and its index on the table.</summary>
    Public Class UserKeysMD
        ''' <summary>
        ''' Unlike the library's UserKeysMD, this stub has only Add: it offers no GetByKey and no
        ''' Remove.
        ''' </summary>
        Private ReadOnly _company As Company

        Public Property TableName As String = ""
        Public Property KeyName As String = ""
        Public Property Unique As BoYesNoEnum
        Public ReadOnly Property Elements As New UserKeysMD_Elements

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ''' <summary>Creates the index on the columns named (U_ + alias, or the column itself) and its definition.</summary>
        Public Function Add() As Integer
            Return _company.InStep(
                Sub()
                    Dim table = FieldTable(_company, TableName)
                    Dim cols = _company.Columns(table)
                    If cols.Count = 0 Then Throw New StandInError(Company.ErrInvalid, "No table " & TableName)
                    If CInt(_company.Scalar("SELECT COUNT(*) FROM OUKD WHERE TableName = @p0 AND KeyName = @p1", table, KeyName)) > 0 Then
                        Throw New StandInError(Company.ErrExists, "Key " & KeyName & " already exists on " & table)
                    End If
                    Dim names As New List(Of String)
                    For Each a In Elements.Aliases.Where(Function(s) s <> "")
                        Dim c = cols.FirstOrDefault(Function(k) String.Equals(k.Name, "U_" & a, StringComparison.OrdinalIgnoreCase))
                        If c Is Nothing Then c = cols.FirstOrDefault(Function(k) String.Equals(k.Name, a, StringComparison.OrdinalIgnoreCase))
                        If c Is Nothing Then Throw New StandInError(Company.ErrInvalid, "No field " & a & " in " & table)
                        names.Add(Quote(c.Name))
                    Next
                    If names.Count = 0 Then Throw New StandInError(Company.ErrInvalid, "The key has no field")
                    _company.Exec("CREATE " & If(Unique = BoYesNoEnum.tYES, "UNIQUE ", "") & "INDEX " & Quote(KeyName) & " ON " & Quote(table) & " (" & String.Join(", ", names) & ")")
                    Dim id = CInt(_company.Scalar("SELECT COALESCE(MAX(KeyID) + 1, 1) FROM OUKD WHERE TableName = @p0", table))
                    _company.Exec("INSERT INTO OUKD (TableName, KeyID, KeyName, UniqueKey) VALUES (@p0, @p1, @p2, @p3)", table, id, KeyName, Unique)
                    Dim i = 0
                    For Each a In Elements.Aliases.Where(Function(s) s <> "")
                        _company.Exec("INSERT INTO UKD1 (TableName, KeyID, SubKeyID, ColAlias) VALUES (@p0, @p1, @p2, @p3)", table, id, i, a)
                        i += 1
                    Next
                End Sub)
        End Function
    End Class

    ''' <summary>The user tables of the company, by position (in OUTB order) or by name.</summary>
    Public Class UserTables
        Private ReadOnly _company As Company

        Friend Sub New(company As Company)
            _company = company
        End Sub

        Private Function Names() As List(Of String)
            Dim list As New List(Of String)
            Using r = _company.Command("SELECT TableName FROM OUTB ORDER BY TblNum").ExecuteReader()
                While r.Read()
                    list.Add(r.GetString(0))
                End While
            End Using
            Return list
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Names().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As UserTable
            Get
                Dim list = Names()
                Dim name As String
                If TypeOf index Is String Then
                    name = list.FirstOrDefault(Function(n) n = UserTableName(CStr(index)))
                    If name Is Nothing Then Throw New ArgumentException("No user table " & CStr(index))
                Else
                    name = list(CInt(index))
                End If
                Return New UserTable(_company, name)
            End Get
        End Property
    End Class

    ''' <summary>The rows of a user table (Code, Name and the U_ fields).</summary>
    Public Class UserTable
        Inherits BusinessObject

        Public Property Code As String
        Public Property Name As String

        Friend Sub New(company As Company, name As String)
            MyBase.New(company, "@" & name, "Code")
            Me.TableName = name
        End Sub

        Public ReadOnly Property TableName As String

        Public ReadOnly Property UserFields As UserFields
            Get
                Return ObjUserFields
            End Get
        End Property

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return 0
            End Get
        End Property
    End Class

End Namespace
