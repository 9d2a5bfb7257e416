' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): Recordset, Fields and Field, which
' run the code's SQL on the company's MariaDB database (through MariaDbBridge.Db.Rewrite) and read
' the rows back. Written from its callers in 002_LorriNo.
Imports MySqlConnector

Namespace SAPbobsCOM

    Public Class Recordset
        Private ReadOnly _company As Company
        Private _names As New List(Of String)
        Private _types As New List(Of Type)
        Private _rows As New List(Of Object())
        Private _pos As Integer

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ''' <summary>Runs the statement(s); the first result set with columns becomes the rows.</summary>
        Public Sub DoQuery(queryStr As String)
            _names = New List(Of String)
            _types = New List(Of Type)
            _rows = New List(Of Object())
            _pos = 0
            _company.ClearError()
            Try
                Using c As New MySqlCommand(MariaDbBridge.Db.Rewrite(queryStr), _company.Conn())
                    Using r = c.ExecuteReader()
                        Do
                            If r.FieldCount > 0 AndAlso _names.Count = 0 Then
                                For i = 0 To r.FieldCount - 1
                                    _names.Add(r.GetName(i))
                                    _types.Add(r.GetFieldType(i))
                                Next
                                While r.Read()
                                    Dim row(r.FieldCount - 1) As Object
                                    For i = 0 To r.FieldCount - 1
                                        row(i) = ValueOf(r.GetValue(i), _types(i))
                                    Next
                                    _rows.Add(row)
                                End While
                            End If
                        Loop While r.NextResult()
                    End Using
                End Using
            Catch ex As MySqlException
                _company.SetError(-CInt(ex.ErrorCode), ex.Message)
                Throw New Runtime.InteropServices.COMException(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>The value as the data API gives it: no nulls, whole numbers as Integer, decimals as Double.</summary>
        Friend Shared Function ValueOf(v As Object, t As Type) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then
                If t Is GetType(String) Then Return ""
                If t Is GetType(DateTime) Then Return #12/30/1899#
                If t Is GetType(Byte()) Then Return ""
                Return 0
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
            Return v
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

        Public ReadOnly Property BoF As Boolean
            Get
                Return _pos <= 0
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

        Friend ReadOnly Property Names As List(Of String)
            Get
                Return _names
            End Get
        End Property

        Friend ReadOnly Property Types As List(Of Type)
            Get
                Return _types
            End Get
        End Property

        Friend Function CurrentValue(index As Integer) As Object
            If EoF Then Throw New InvalidOperationException("No current row")
            Return _rows(_pos)(index)
        End Function
    End Class

    ''' <summary>The columns of a Recordset's current row.</summary>
    Public Class Fields
        Implements IEnumerable
        Private ReadOnly _rs As Recordset

        Friend Sub New(rs As Recordset)
            _rs = rs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _rs.Names.Count
            End Get
        End Property

        ''' <summary>A column by position or by name (any case).</summary>
        Default Public ReadOnly Property Item(index As Object) As Field
            Get
                If TypeOf index Is String Then
                    Dim i = _rs.Names.FindIndex(Function(n) String.Equals(n, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If i < 0 Then Throw New ArgumentException("No field " & CStr(index))
                    Return New Field(_rs, i)
                End If
                Dim k = CInt(index)
                If k < 0 OrElse k >= Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return New Field(_rs, k)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) New Field(_rs, i)).GetEnumerator()
        End Function
    End Class

    ''' <summary>One column of a Recordset's current row.</summary>
    Public Class Field
        Private ReadOnly _rs As Recordset
        Private ReadOnly _index As Integer

        Friend Sub New(rs As Recordset, index As Integer)
            _rs = rs
            _index = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _rs.Names(_index)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return _rs.CurrentValue(_index)
            End Get
        End Property

        Public ReadOnly Property Type As BoFieldTypes
            Get
                Dim t = _rs.Types(_index)
                If t Is GetType(DateTime) Then Return BoFieldTypes.db_Date
                If t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single) Then Return BoFieldTypes.db_Float
                If t Is GetType(String) OrElse t Is GetType(Byte()) Then Return BoFieldTypes.db_Alpha
                Return BoFieldTypes.db_Numeric
            End Get
        End Property
    End Class

End Namespace
