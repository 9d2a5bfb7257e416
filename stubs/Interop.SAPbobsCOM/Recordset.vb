' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): Recordset, Fields and Field. DoQuery
' runs the code's SQL on the company's MariaDB database (through MariaDbBridge.Db.Rewrite) and keeps
' the rows for reading. Fields and Field also show an object's user fields. Written from the callers
' in 002_LorriNo.
Imports System.Xml
Imports MySqlConnector

Namespace SAPbobsCOM

    Public Class Recordset
        Implements IFieldHost
        Private ReadOnly _company As Company
        Private _columns As New List(Of ColumnInfo)
        Private _rows As New List(Of Object())
        Private _pos As Integer

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ''' <summary>Runs the statement(s); the first result set with columns becomes the rows.</summary>
        Public Sub DoQuery(queryStr As String)
            Run(MariaDbBridge.Db.Rewrite(queryStr))
        End Sub

        ''' <summary>Runs the stand-in's own SQL, with its values as @p0, @p1, ...</summary>
        Friend Sub Run(sql As String, ParamArray args() As Object)
            _columns = New List(Of ColumnInfo)
            _rows = New List(Of Object())
            _pos = 0
            _company.ClearError()
            Try
                Using c = _company.Command(sql, args)
                    Using r = c.ExecuteReader()
                        Do
                            If r.FieldCount > 0 AndAlso _columns.Count = 0 Then
                                For Each s In r.GetColumnSchema()
                                    _columns.Add(New ColumnInfo With {.Name = s.ColumnName, .DbType = TypeName(s.DataType), .BaseTable = If(s.BaseTableName, "")})
                                Next
                                While r.Read()
                                    Dim row(r.FieldCount - 1) As Object
                                    For i = 0 To r.FieldCount - 1
                                        row(i) = Out(r.GetValue(i), _columns(i).ClrType)
                                    Next
                                    _rows.Add(row)
                                End While
                            End If
                        Loop While r.NextResult()
                    End Using
                End Using
            Catch ex As MySqlException
                _company.SetError(Company.ErrDatabase, ex.Message)
                Throw New Runtime.InteropServices.COMException(ex.Message, ex)
            End Try
        End Sub

        Private Shared Function TypeName(t As Type) As String
            If t Is Nothing Then Return "varchar"
            If t Is GetType(DateTime) Then Return "datetime"
            If t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single) Then Return "decimal"
            If t.IsPrimitive Then Return "int"
            Return "varchar"
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Public ReadOnly Property EoF As Boolean
            Get
                Return _pos >= _rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            _pos = 0
        End Sub

        Public Sub MoveNext()
            If _pos < _rows.Count Then _pos += 1
        End Sub

        ''' <summary>The rows as XML: BOM/BO/Columns names each column (as &lt;name&gt;&lt;/name&gt;, also with no row), then
        ''' BOM/BO/Rows/Row holds each row with one element per column.</summary>
        Public Function GetAsXML() As String
            Dim x As New XmlDocument()
            Dim bo = x.AppendChild(x.CreateElement("BOM")).AppendChild(x.CreateElement("BO"))
            Dim cols = bo.AppendChild(x.CreateElement("Columns"))
            For Each c In _columns
                DirectCast(cols.AppendChild(x.CreateElement(XmlConvert.EncodeLocalName(c.Name))), XmlElement).IsEmpty = False
            Next
            Dim rows = bo.AppendChild(x.CreateElement("Rows"))
            For Each r In _rows
                Dim e = rows.AppendChild(x.CreateElement("Row"))
                For i = 0 To _columns.Count - 1
                    e.AppendChild(x.CreateElement(XmlConvert.EncodeLocalName(_columns(i).Name))).InnerText = ToXml(r(i))
                Next
            Next
            Return x.OuterXml
        End Function

        Private Function FieldColumns() As List(Of ColumnInfo) Implements IFieldHost.FieldColumns
            Return _columns
        End Function

        Private Function GetFieldValue(index As Integer) As Object Implements IFieldHost.GetFieldValue
            If EoF Then Throw New InvalidOperationException("No current row")
            Return _rows(_pos)(index)
        End Function

        Private Sub SetFieldValue(index As Integer, value As Object) Implements IFieldHost.SetFieldValue
            Throw New InvalidOperationException("A recordset's fields are read-only")
        End Sub
    End Class

    Public Interface IFields
        ReadOnly Property Count As Integer
        Function Item(index As Object) As Field
    End Interface

    ''' <summary>The columns of a Recordset's current row, or the user fields of an object.</summary>
    Public Class Fields
        Implements IFields, IEnumerable
        Private ReadOnly _host As IFieldHost

        Friend Sub New(host As IFieldHost)
            _host = host
        End Sub

        Public ReadOnly Property Count As Integer Implements IFields.Count
            Get
                Return _host.FieldColumns().Count
            End Get
        End Property

        ''' <summary>A field by position or by name (any case).</summary>
        Default Public ReadOnly Property Item(index As Object) As Field
            Get
                Dim cols = _host.FieldColumns()
                ' An unknown name or an out-of-range position throws ArgumentException or
                ' ArgumentOutOfRangeException in this stub, whereas the real SAPbobsCOM
                ' Fields.Item raises a COMException, so code that catches only COMException will
                ' not catch these here.
                If TypeOf index Is String Then
                    Dim i = cols.FindIndex(Function(c) String.Equals(c.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If i < 0 Then Throw New ArgumentException("No field " & CStr(index))
                    Return New Field(_host, i)
                End If
                Dim k = CInt(index)
                If k < 0 OrElse k >= cols.Count Then Throw New ArgumentOutOfRangeException(NameOf(index), "No field " & k)
                Return New Field(_host, k)
            End Get
        End Property

        Private Function ItemOf(index As Object) As Field Implements IFields.Item
            Return Item(index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) New Field(_host, i)).GetEnumerator()
        End Function
    End Class

    ''' <summary>One field: a column of a Recordset's current row, or a user field of an object.</summary>
    Public Class Field
        Private ReadOnly _host As IFieldHost
        Private ReadOnly _index As Integer

        Friend Sub New(host As IFieldHost, index As Integer)
            _host = host
            _index = index
        End Sub

        Private ReadOnly Property Column As ColumnInfo
            Get
                Return _host.FieldColumns()(_index)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Column.Name
            End Get
        End Property

        Public Property Value As Object
            Get
                Dim v = _host.GetFieldValue(_index)
                Return If(v, Out(Nothing, Column.ClrType))
            End Get
            Set(value As Object)
                _host.SetFieldValue(_index, value)
            End Set
        End Property

        Public ReadOnly Property Type As BoFieldTypes
            Get
                Return Column.FieldType
            End Get
        End Property

        ''' <summary>The table the column comes from.</summary>
        Public ReadOnly Property LinkedTable As String
            Get
                Return Column.BaseTable
            End Get
        End Property

        Public ReadOnly Property Mandatory As BoYesNoEnum
            Get
                Return If(Column.NotNull, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            End Get
        End Property

        Public ReadOnly Property IsNull As BoYesNoEnum
            Get
                Return If(_host.GetFieldValue(_index) Is Nothing, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            End Get
        End Property
    End Class

End Namespace
