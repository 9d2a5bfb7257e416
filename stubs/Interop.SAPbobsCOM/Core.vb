' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): the common ground of its objects.
' A business object keeps its header row and the rows of its line collections in memory; its
' properties are read from and written to those rows, which GetByKey, Add and Update load from and
' store in the company's MariaDB tables, and which GetAsXML and Browser.ReadXml turn into and read
' back from the XML the callers edit (BOM/BO/<type>/row, one element per property, user fields as
' U_ elements in their row). Written from the callers in 002_LorriNo.
Imports System.Globalization
Imports System.Reflection
Imports System.Xml
Imports MySqlConnector

Namespace SAPbobsCOM

    ''' <summary>The column that a property is kept in, when its name is not the property's.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Friend Class ColAttribute
        Inherits Attribute
        Friend ReadOnly Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The value that the database keeps for an enumeration member (as 'Y' for tYES).</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Friend Class DbValueAttribute
        Inherits Attribute
        Friend ReadOnly Value As String
        Public Sub New(value As String)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>A column of a table or of a query result.</summary>
    Friend Class ColumnInfo
        Friend Name As String
        Friend DbType As String = "varchar"
        Friend NotNull As Boolean
        Friend BaseTable As String = ""

        Friend ReadOnly Property FieldType As BoFieldTypes
            Get
                Select Case DbType
                    Case "datetime", "date", "timestamp", "time" : Return BoFieldTypes.db_Date
                    Case "decimal", "double", "float", "newdecimal" : Return BoFieldTypes.db_Float
                    Case "int", "bigint", "smallint", "tinyint", "mediumint", "bit", "year" : Return BoFieldTypes.db_Numeric
                    Case "text", "longtext", "mediumtext", "tinytext", "blob", "longblob" : Return BoFieldTypes.db_Memo
                    Case Else : Return BoFieldTypes.db_Alpha
                End Select
            End Get
        End Property

        ''' <summary>The .NET type the data API hands out for this column.</summary>
        Friend ReadOnly Property ClrType As Type
            Get
                Select Case FieldType
                    Case BoFieldTypes.db_Date : Return GetType(Date)
                    Case BoFieldTypes.db_Float : Return GetType(Double)
                    Case BoFieldTypes.db_Numeric : Return GetType(Integer)
                    Case Else : Return GetType(String)
                End Select
            End Get
        End Property
    End Class

    ''' <summary>What a Fields collection reads: a Recordset's current row or an object's user fields.</summary>
    Friend Interface IFieldHost
        Function FieldColumns() As List(Of ColumnInfo)
        Function GetFieldValue(index As Integer) As Object
        Sub SetFieldValue(index As Integer, value As Object)
    End Interface

    ''' <summary>Conversions between the values of properties, of the database and of the XML.</summary>
    Friend Module Values
        ''' <summary>The date the data API gives for an empty date.</summary>
        Friend ReadOnly EmptyDate As Date = #12/30/1899#

        ''' <summary>A raw database value as the data API hands it out: no nulls, whole numbers as
        ''' Integer, decimals as Double.</summary>
        Friend Function Out(v As Object, t As Type) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then
                If t Is GetType(Date) Then Return EmptyDate
                If t Is GetType(Double) Then Return 0.0
                If t Is GetType(Integer) Then Return 0
                Return ""
            End If
            Select Case Type.GetTypeCode(v.GetType())
                Case TypeCode.Int64, TypeCode.UInt64, TypeCode.UInt32
                    Dim d = Convert.ToDecimal(v)
                    If d >= Integer.MinValue AndAlso d <= Integer.MaxValue Then Return CInt(d)
                    Return CLng(d)
                Case TypeCode.Int16, TypeCode.UInt16, TypeCode.Byte, TypeCode.SByte
                    Return Convert.ToInt32(v)
                Case TypeCode.Decimal, TypeCode.Single
                    Return Convert.ToDouble(v)
                Case TypeCode.Boolean
                    Return If(CBool(v), 1, 0)
            End Select
            If TypeOf v Is Byte() Then Return Text.Encoding.UTF8.GetString(DirectCast(v, Byte()))
            ' Date columns come as MySqlDateTime (the sessions allow zero dates): a Date, a zero date as the empty one.
            If TypeOf v Is MySqlDateTime Then Return If(DirectCast(v, MySqlDateTime).IsValidDateTime, DirectCast(v, MySqlDateTime).GetDateTime(), EmptyDate)
            Return v
        End Function

        ''' <summary>A value (raw, or as set on a property) converted to a property's type.</summary>
        Friend Function ToType(v As Object, t As Type) As Object
            If v Is DBNull.Value Then v = Nothing
            If t.IsEnum Then
                If v Is Nothing Then Return [Enum].ToObject(t, 0)
                If v.GetType() Is t Then Return v
                Dim s = CStr(v)
                For Each f In t.GetFields(BindingFlags.Public Or BindingFlags.Static)
                    Dim a = f.GetCustomAttribute(Of DbValueAttribute)()
                    If String.Equals(f.Name, s, StringComparison.OrdinalIgnoreCase) OrElse (a IsNot Nothing AndAlso a.Value = s) Then Return f.GetValue(Nothing)
                Next
                Return [Enum].ToObject(t, CInt(v))
            End If
            If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "" AndAlso t IsNot GetType(String)) Then Return Out(Nothing, t)
            If t Is GetType(Date) AndAlso TypeOf v Is String Then
                Dim d As Date
                If Date.TryParseExact(CStr(v), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                Return Date.Parse(CStr(v), CultureInfo.InvariantCulture)
            End If
            If t Is GetType(Object) Then Return v
            Return Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A value as the database keeps it: enumerations by their kept value, empty text and
        ''' empty dates as NULL.</summary>
        Friend Function ToDb(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is [Enum] Then
                Dim f = v.GetType().GetField([Enum].GetName(v.GetType(), v))
                Dim a = f?.GetCustomAttribute(Of DbValueAttribute)()
                If a IsNot Nothing Then Return a.Value
                Return Convert.ToInt32(v)
            End If
            If TypeOf v Is String AndAlso CStr(v) = "" Then Return DBNull.Value
            If TypeOf v Is Date AndAlso (CDate(v) = EmptyDate OrElse CDate(v) = Date.MinValue) Then Return DBNull.Value
            Return v
        End Function

        ''' <summary>A value as the XML of GetAsXML writes it.</summary>
        Friend Function ToXml(v As Object) As String
            If v Is Nothing OrElse v Is DBNull.Value Then Return ""
            If TypeOf v Is Date Then
                If CDate(v) = EmptyDate OrElse CDate(v) = Date.MinValue Then Return ""
                Return CDate(v).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            End If
            If TypeOf v Is [Enum] Then Return v.ToString()
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Friend Function IsEmpty(v As Object) As Boolean
            If v Is Nothing OrElse v Is DBNull.Value Then Return True
            If TypeOf v Is String Then Return CStr(v) = ""
            If TypeOf v Is Date Then Return CDate(v) = EmptyDate OrElse CDate(v) = Date.MinValue
            If TypeOf v Is [Enum] OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal Then Return Convert.ToDouble(v) = 0
            Return False
        End Function

        ''' <summary>A new row: keys in any case.</summary>
        Friend Function NewRow() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The properties of the interface "I" + type name, as the callers read them.</summary>
        Friend Function InterfaceProperties(t As Type) As PropertyInfo()
            Dim i = t.GetInterface("I" & t.Name)
            Return If(i Is Nothing, New PropertyInfo() {}, i.GetProperties())
        End Function

        ''' <summary>The column a property of a stand-in class is kept in.</summary>
        Friend Function ColumnOf(p As PropertyInfo) As String
            Dim a = p.GetCustomAttribute(Of ColAttribute)()
            Return If(a Is Nothing, p.Name, a.Name)
        End Function

        ''' <summary>The plain-valued properties of a stand-in class that are kept in a row.</summary>
        Friend Function RowProperties(t As Type) As IEnumerable(Of PropertyInfo)
            Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
                Function(p) p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso
                    (p.PropertyType.IsPrimitive OrElse p.PropertyType.IsEnum OrElse p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Date)))
        End Function

        ''' <summary>Sets the plain properties to their empty values ("" for text, the empty date).</summary>
        Friend Sub ResetProperties(o As Object)
            For Each p In RowProperties(o.GetType())
                p.SetValue(o, If(p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Date), Out(Nothing, p.PropertyType), Activator.CreateInstance(p.PropertyType)))
            Next
        End Sub

        ''' <summary>Copies the plain properties into the row (by column).</summary>
        Friend Sub StoreProperties(o As Object, row As Dictionary(Of String, Object))
            For Each p In RowProperties(o.GetType())
                row(ColumnOf(p)) = p.GetValue(o)
            Next
        End Sub

        ''' <summary>Sets the plain properties from the row (by column); missing columns give empty values.</summary>
        Friend Sub FetchProperties(o As Object, row As Dictionary(Of String, Object))
            ResetProperties(o)
            For Each p In RowProperties(o.GetType())
                Dim v As Object = Nothing
                If row.TryGetValue(ColumnOf(p), v) Then p.SetValue(o, ToType(v, p.PropertyType))
            Next
        End Sub
    End Module

    ''' <summary>The Fields of an object's user fields: the U_ columns of its table, read from and
    ''' written to the object's current row.</summary>
    Friend Class RowFields
        Implements IFieldHost
        Private ReadOnly _company As Company
        Private ReadOnly _table As Func(Of String)
        Private ReadOnly _row As Func(Of Dictionary(Of String, Object))

        Friend Sub New(company As Company, table As Func(Of String), row As Func(Of Dictionary(Of String, Object)))
            _company = company
            _table = table
            _row = row
        End Sub

        Private Function FieldColumns() As List(Of ColumnInfo) Implements IFieldHost.FieldColumns
            Return _company.Columns(_table()).Where(Function(c) c.Name.StartsWith("U_", StringComparison.OrdinalIgnoreCase)).ToList()
        End Function

        Private Function GetFieldValue(index As Integer) As Object Implements IFieldHost.GetFieldValue
            Dim c = FieldColumns()(index)
            Dim v As Object = Nothing
            _row().TryGetValue(c.Name, v)
            If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
            Return ToType(Out(v, c.ClrType), c.ClrType)
        End Function

        Private Sub SetFieldValue(index As Integer, value As Object) Implements IFieldHost.SetFieldValue
            _row()(FieldColumns()(index).Name) = value
        End Sub
    End Class

    Public Interface IUserFields
        ReadOnly Property Fields As Fields
    End Interface

    ''' <summary>The user-defined fields of an object (or of the current line of a collection).</summary>
    Public Class UserFields
        Implements IUserFields
        Private ReadOnly _fields As Fields

        Friend Sub New(host As IFieldHost)
            _fields = New Fields(host)
        End Sub

        Public ReadOnly Property Fields As Fields Implements IUserFields.Fields
            Get
                Return _fields
            End Get
        End Property
    End Class

    Public Interface IBrowser
    End Interface

    ''' <summary>Loads its object from the XML that GetAsXML gives.</summary>
    Public Class Browser
        Implements IBrowser
        Private ReadOnly _owner As BusinessObject

        Friend Sub New(owner As BusinessObject)
            _owner = owner
        End Sub

        Public Sub ReadXml(xml As String, index As Integer)
            _owner.ReadXml(xml)
        End Sub
    End Class

    ''' <summary>A line collection kept in rows of a child table (parent key column, line column).
    ''' The plain properties of the derived class show the current line.</summary>
    Public MustInherit Class LinesObject
        Friend ReadOnly Company As Company
        Friend Table As String
        Friend ReadOnly ParentColumn As String
        Friend ReadOnly LineColumn As String
        Friend ReadOnly FirstLine As Integer
        Friend Rows As New List(Of Dictionary(Of String, Object))
        Friend Current As Integer
        Private _userFields As UserFields

        Friend Sub New(company As Company, table As String, parentColumn As String, lineColumn As String, firstLine As Integer)
            Me.Company = company
            Me.Table = table
            Me.ParentColumn = parentColumn
            Me.LineColumn = lineColumn
            Me.FirstLine = firstLine
            Clear()
        End Sub

        ''' <summary>Whether the collection shows one empty line when it has none (as a new object's
        ''' lines do); else its Count is 0.</summary>
        Friend Overridable ReadOnly Property ShowsEmptyLine As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>Back to no line (or the one empty line).</summary>
        Friend Sub Clear()
            Rows.Clear()
            If ShowsEmptyLine Then Rows.Add(NewRow())
            Current = 0
            ResetProperties(Me)
        End Sub

        Friend Function CurrentRow() As Dictionary(Of String, Object)
            Return Rows(Current)
        End Function

        Friend ReadOnly Property LineUserFields As UserFields
            Get
                If _userFields Is Nothing Then _userFields = New UserFields(New RowFields(Company, Function() Table, AddressOf CurrentRow))
                Return _userFields
            End Get
        End Property

        ''' <summary>Keeps what the properties show in the current line's row.</summary>
        Friend Sub Store()
            If Current < Rows.Count Then StoreProperties(Me, Rows(Current))
        End Sub

        Friend Sub MoveTo(index As Integer)
            If index < 0 OrElse index >= Rows.Count Then Throw New ArgumentOutOfRangeException("LineNum", "No line " & index)
            Store()
            Current = index
            FetchProperties(Me, Rows(Current))
        End Sub

        Friend Sub AddLine()
            Store()
            Rows.Add(NewRow())
            Current = Rows.Count - 1
            ResetProperties(Me)
        End Sub

        Friend Sub DeleteLine()
            If Rows.Count = 0 Then Return
            Rows.RemoveAt(Current)
            If Current >= Rows.Count Then Current = Math.Max(0, Rows.Count - 1)
            If Rows.Count > 0 Then FetchProperties(Me, Rows(Current)) Else ResetProperties(Me)
        End Sub

        Friend ReadOnly Property LineCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Friend Sub Load(parentKey As Object)
            Rows.Clear()
            Using c = Company.Command("SELECT * FROM """ & Table & """ WHERE """ & ParentColumn & """ = @p0 ORDER BY """ & LineColumn & """", parentKey)
                Using r = c.ExecuteReader()
                    While r.Read()
                        Dim row = ReadRow(r)
                        row(KeptLine) = row(LineColumn)
                        Rows.Add(row)
                    End While
                End Using
            End Using
            If Rows.Count = 0 AndAlso ShowsEmptyLine Then Rows.Add(NewRow())
            Current = 0
            If Rows.Count > 0 Then FetchProperties(Me, Rows(0)) Else ResetProperties(Me)
        End Sub

        ''' <summary>The key under which a row keeps the line number it was loaded (or last written) with.</summary>
        Friend Const KeptLine As String = "*line"

        ''' <summary>Writes the lines anew under that parent key: kept lines keep their number, new
        ''' lines take the next ones, and empty new lines are left out.</summary>
        Friend Sub Save(parentKey As Object)
            Store()
            Company.Exec("DELETE FROM """ & Table & """ WHERE """ & ParentColumn & """ = @p0", parentKey)
            Dim kept = Rows.Where(Function(r) r.ContainsKey(KeptLine)).Select(Function(r) CInt(r(KeptLine))).ToList()
            Dim nextLine = If(kept.Count = 0, FirstLine, Math.Max(FirstLine, kept.Max() + 1))
            For Each row In Rows.ToList()
                If Not row.ContainsKey(KeptLine) Then
                    If row.Values.All(Function(v) IsEmpty(v)) Then Continue For
                    row(KeptLine) = nextLine
                    nextLine += 1
                End If
                row(LineColumn) = row(KeptLine)
                row(ParentColumn) = parentKey
                Prepare(row)
                Company.Insert(Table, row)
            Next
            If Current < Rows.Count Then FetchProperties(Me, Rows(Current))
        End Sub

        ''' <summary>Completes a line's row before it is written.</summary>
        Friend Overridable Sub Prepare(row As Dictionary(Of String, Object))
        End Sub

        Friend Shared Function ReadRow(r As MySqlDataReader) As Dictionary(Of String, Object)
            Dim row = NewRow()
            For i = 0 To r.FieldCount - 1
                row(r.GetName(i)) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
            Next
            Return row
        End Function
    End Class

    ''' <summary>A business object kept in a header table (one row by key) and its line collections.</summary>
    Public MustInherit Class BusinessObject
        Friend ReadOnly Company As Company
        Friend Table As String
        Friend ReadOnly KeyColumn As String
        Friend Row As Dictionary(Of String, Object) = NewRow()
        Private _userFields As UserFields
        Private _browser As Browser

        Friend Sub New(company As Company, table As String, keyColumn As String)
            Me.Company = company
            Me.Table = table
            Me.KeyColumn = keyColumn
            ResetProperties(Me)
        End Sub

        ''' <summary>The object type that GetBusinessObject makes this object for.</summary>
        Friend MustOverride ReadOnly Property ObjectType As BoObjectTypes

        ''' <summary>The line collections kept in child tables.</summary>
        Friend Overridable Function LineSets() As LinesObject()
            Return New LinesObject() {}
        End Function

        Friend ReadOnly Property ObjUserFields As UserFields
            Get
                If _userFields Is Nothing Then _userFields = New UserFields(New RowFields(Company, Function() Table, Function() Row))
                Return _userFields
            End Get
        End Property

        Friend ReadOnly Property ObjBrowser As Browser
            Get
                If _browser Is Nothing Then _browser = New Browser(Me)
                Return _browser
            End Get
        End Property

        ''' <summary>Columns the XML carries as they are (user fields), not through a property.</summary>
        Friend Overridable Function RawColumn(name As String) As Boolean
            Return name.StartsWith("U_", StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Sub Store()
            StoreProperties(Me, Row)
            For Each l In LineSets()
                l.Store()
            Next
        End Sub

        ''' <summary>Loads the object with that key; False when there is none.</summary>
        Public Overridable Function GetByKey(key As Object) As Boolean
            Company.ClearError()
            Try
                Using c = Company.Command("SELECT * FROM """ & Table & """ WHERE """ & KeyColumn & """ = @p0", key)
                    Using r = c.ExecuteReader()
                        If Not r.Read() Then
                            Company.SetError(Company.ErrNotFound, "No matching record found (" & Table & " " & CStr(key) & ")")
                            Return False
                        End If
                        Row = LinesObject.ReadRow(r)
                    End Using
                End Using
                FetchProperties(Me, Row)
                For Each l In LineSets()
                    l.Load(Row(KeyColumn))
                Next
                Return True
            Catch ex As MySqlException
                Company.SetError(Company.ErrDatabase, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Gives the new object its key (and numbers); throws when it cannot be added.</summary>
        Friend Overridable Sub BeforeAdd()
            If IsEmpty(Row(KeyColumn)) Then Throw New StandInError(Company.ErrInvalid, KeyColumn & " is missing")
            If CInt(Company.Scalar("SELECT COUNT(*) FROM """ & Table & """ WHERE """ & KeyColumn & """ = @p0", Row(KeyColumn))) > 0 Then
                Throw New StandInError(Company.ErrExists, "This entry already exists (" & Table & " " & CStr(Row(KeyColumn)) & ")")
            End If
        End Sub

        ''' <summary>Adds the object as a new record; 0 when done, else the error code.</summary>
        Public Function Add() As Integer
            Return Save(True)
        End Function

        ''' <summary>Writes the changes of a loaded object; 0 when done, else the error code.</summary>
        Public Function Update() As Integer
            Return Save(False)
        End Function

        Private Function Save(adding As Boolean) As Integer
            Store()
            Return Company.InStep(
                Sub()
                    If adding Then
                        BeforeAdd()
                        Company.Insert(Table, Row)
                        Company.NewObjectKey = CStr(Row(KeyColumn))
                    Else
                        If Company.Update(Table, Row, KeyColumn) = 0 Then Throw New StandInError(Company.ErrNotFound, "No matching record found (" & Table & ")")
                    End If
                    For Each l In LineSets()
                        l.Save(Row(KeyColumn))
                    Next
                    FetchProperties(Me, Row)
                End Sub)
        End Function

        ''' <summary>The object as XML: BOM/BO with AdmInfo, a row for the object and a row for each line.</summary>
        Public Function GetAsXML() As String
            Store()
            Dim x As New XmlDocument()
            Dim bo = x.AppendChild(x.CreateElement("BOM")).AppendChild(x.CreateElement("BO"))
            bo.AppendChild(x.CreateElement("AdmInfo")).AppendChild(x.CreateElement("Object")).InnerText = CInt(ObjectType).ToString()
            WriteRows(bo, Me, Row, Table, 1)
            For Each l In LineSets()
                WriteRows(bo, l, Nothing, l.Table, l.LineCount)
            Next
            Return x.OuterXml
        End Function

        ''' <summary>Writes GetAsXML to a file.</summary>
        Public Sub SaveXML(ByRef fileName As String)
            IO.File.WriteAllText(fileName, GetAsXML(), Text.Encoding.UTF8)
        End Sub

        Private Sub WriteRows(bo As XmlNode, o As Object, row As Dictionary(Of String, Object), table As String, count As Integer)
            Dim x = bo.OwnerDocument
            Dim list = bo.AppendChild(x.CreateElement(o.GetType().Name))
            Dim lines = TryCast(o, LinesObject)
            Dim keep = If(lines Is Nothing, 0, lines.Current)
            For i = 0 To count - 1
                If lines IsNot Nothing Then
                    lines.MoveTo(i)
                    row = lines.CurrentRow()
                End If
                Dim e = list.AppendChild(x.CreateElement("row"))
                For Each p In InterfaceProperties(o.GetType())
                    If p.GetIndexParameters().Length > 0 OrElse GetType(LinesObject).IsAssignableFrom(p.PropertyType) OrElse
                       p.PropertyType Is GetType(Browser) OrElse p.PropertyType Is GetType(UserFields) Then Continue For
                    e.AppendChild(x.CreateElement(p.Name)).InnerText = ToXml(p.GetValue(o))
                Next
                For Each c In Company.Columns(table).Where(Function(k) RawColumn(k.Name))
                    Dim v As Object = Nothing
                    row.TryGetValue(c.Name, v)
                    e.AppendChild(x.CreateElement(c.Name)).InnerText = ToXml(If(v Is Nothing, Nothing, ToType(Out(v, c.ClrType), c.ClrType)))
                Next
            Next
            If lines IsNot Nothing AndAlso count > 0 Then lines.MoveTo(keep)
        End Sub

        ''' <summary>Loads the object afresh from XML as GetAsXML writes it (elements left out keep
        ''' their empty values; user fields are the U_ elements).</summary>
        Friend Sub ReadXml(xml As String)
            Dim x As New XmlDocument()
            x.LoadXml(xml)
            Row = NewRow()
            ResetProperties(Me)
            Dim head = x.SelectSingleNode("/BOM/BO/" & Me.GetType().Name & "/row")
            If head IsNot Nothing Then ReadRow(head, Me, Row)
            For Each l In LineSets()
                Dim rows = x.SelectNodes("/BOM/BO/" & l.GetType().Name & "/row")
                l.Clear()
                For i = 0 To rows.Count - 1
                    If i > 0 OrElse l.LineCount = 0 Then l.AddLine()
                    ReadRow(rows(i), l, l.CurrentRow())
                Next
                If l.LineCount > 0 Then l.MoveTo(0)
            Next
        End Sub

        Private Sub ReadRow(node As XmlNode, o As Object, row As Dictionary(Of String, Object))
            For Each e As XmlNode In node.ChildNodes
                If e.NodeType <> XmlNodeType.Element Then Continue For
                If RawColumn(e.Name) Then
                    row(e.Name) = If(e.InnerText = "", Nothing, e.InnerText)
                    Continue For
                End If
                Dim p = o.GetType().GetProperty(e.Name, BindingFlags.Public Or BindingFlags.Instance)
                If p IsNot Nothing AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then p.SetValue(o, ToType(e.InnerText, p.PropertyType))
            Next
        End Sub
    End Class

    ''' <summary>A failure a data API call reports with its code and text.</summary>
    Friend Class StandInError
        Inherits Exception
        Friend ReadOnly Code As Integer
        Friend Sub New(code As Integer, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

End Namespace
