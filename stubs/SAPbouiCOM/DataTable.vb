' STAND-IN for the ERP client's UI API (SAPbouiCOM): the data table of a form, filled by a query on the
' data API stand-in's database (through MariaDbBridge.Db.Rewrite) or from its XML form:
' <DataTable Uid=".."><Columns><Column Uid=".." Type="BoFieldsType" MaxLength=".."/></Columns>
' <Rows><Row><Cells><Cell><ColumnUid>..</ColumnUid><Value>..</Value></Cell></Cells></Row></Rows></DataTable>
' where numbers are written with a "." and dates as yyyyMMdd. Written from its callers in 002_LorriNo.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Xml
Imports MySqlConnector

Namespace SAPbouiCOM

    Public Class DataTable
        Private ReadOnly _app As Application
        Friend ReadOnly Data As New List(Of Object())
        ''' <summary>Raised when the table gets new columns and rows (not when one value changes).</summary>
        Friend Event Changed()

        Friend Sub New(app As Application, uid As String)
            _app = app
            UniqueID = uid
            Rows = New DataRows(Me)
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Columns As New DataColumns()
        Public ReadOnly Property Rows As DataRows

        Public Sub ExecuteQuery(QueryStr As String)
            Try
                Using c As New MySqlCommand(MariaDbBridge.Db.Rewrite(QueryStr), _app.Company.GetDICompany().StandInConnection), r = c.ExecuteReader()
                    Columns.List.Clear()
                    Data.Clear()
                    Dim schema = r.GetSchemaTable()
                    For i = 0 To r.FieldCount - 1
                        Dim t = Type.GetTypeCode(r.GetFieldType(i)), size = CInt(schema.Rows(i)("ColumnSize"))
                        Dim ft = BoFieldsType.ft_AlphaNumeric
                        Select Case t
                            Case TypeCode.DateTime : ft = BoFieldsType.ft_Date
                            Case TypeCode.Int16 : ft = BoFieldsType.ft_ShortNumber
                            Case TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64, TypeCode.Byte, TypeCode.SByte : ft = BoFieldsType.ft_Integer
                            Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single : ft = BoFieldsType.ft_Float
                            Case Else : If size > 254 Then ft = BoFieldsType.ft_Text
                        End Select
                        Columns.List.Add(New DataColumn With {.Name = r.GetName(i), .Type = ft, .MaxLength = If(ft = BoFieldsType.ft_AlphaNumeric, size, 0)})
                    Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For i = 0 To r.FieldCount - 1
                            row(i) = Convert(r.GetValue(i), Columns.List(i).Type)
                        Next
                        Data.Add(row)
                    End While
                End Using
            Catch ex As MySqlException
                Throw New COMException("DataTable - Query failed: " & ex.Message, -1)
            End Try
            RaiseEvent Changed()
        End Sub

        ''' <summary>The value of a column (by position or name) in a row (from 0).</summary>
        Public Function GetValue(Column As Object, rowIndex As Integer) As Object
            If rowIndex < 0 OrElse rowIndex >= Data.Count Then Throw New COMException("DataTable - Invalid row [" & rowIndex & "]", -1)
            Return Data(rowIndex)(Columns.IndexOf(Column))
        End Function

        ''' <summary>
        ''' In this stub SetValue is Friend, so code outside the assembly can only read cells. The
        ''' real DataTable exposes SetValue publicly.
        ''' </summary>
        Friend Sub SetValue(Column As Object, rowIndex As Integer, value As Object)
            If rowIndex < 0 OrElse rowIndex >= Data.Count Then Throw New COMException("DataTable - Invalid row [" & rowIndex & "]", -1)
            Dim i = Columns.IndexOf(Column)
            Data(rowIndex)(i) = Convert(value, Columns.List(i).Type)
        End Sub

        Public Function SerializeAsXML(XmlSelect As BoDataTableXmlSelect) As String
            Dim s As New Text.StringBuilder("<DataTable Uid=""" & Esc(UniqueID) & """>")
            If XmlSelect = BoDataTableXmlSelect.dxs_All Then
                s.Append("<Columns>")
                For Each c In Columns.List
                    s.Append("<Column Uid=""" & Esc(c.Name) & """ Type=""" & CInt(c.Type) & """ MaxLength=""" & c.MaxLength & """/>")
                Next
                s.Append("</Columns>")
            End If
            s.Append("<Rows>")
            For Each row In Data
                s.Append("<Row><Cells>")
                For i = 0 To Columns.List.Count - 1
                    s.Append("<Cell><ColumnUid>" & Esc(Columns.List(i).Name) & "</ColumnUid><Value>" & Esc(ToText(row(i))) & "</Value></Cell>")
                Next
                s.Append("</Cells></Row>")
            Next
            Return s.Append("</Rows></DataTable>").ToString()
        End Function

        ''' <summary>Takes columns and rows (dxs_All) or only rows (dxs_DataOnly) from the XML form.</summary>
        Public Sub LoadSerializedXML(XmlSelect As BoDataTableXmlSelect, XmlStr As String)
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            doc.LoadXml(XmlStr)
            If XmlSelect = BoDataTableXmlSelect.dxs_All Then
                Columns.List.Clear()
                For Each c As XmlElement In doc.SelectNodes("/DataTable/Columns/Column")
                    Dim ml = 0
                    Integer.TryParse(c.GetAttribute("MaxLength"), ml)
                    Columns.List.Add(New DataColumn With {.Name = c.GetAttribute("Uid"), .Type = BatchLoader.ParseEnum(Of BoFieldsType)(c.GetAttribute("Type")), .MaxLength = ml})
                Next
            End If
            Data.Clear()
            For Each r As XmlElement In doc.SelectNodes("/DataTable/Rows/Row")
                Dim row(Columns.List.Count - 1) As Object
                For i = 0 To row.Length - 1
                    row(i) = Convert("", Columns.List(i).Type)
                Next
                For Each c As XmlElement In r.SelectNodes("Cells/Cell")
                    Dim i = Columns.IndexOf(c.SelectSingleNode("ColumnUid").InnerText)
                    row(i) = Convert(c.SelectSingleNode("Value")?.InnerText, Columns.List(i).Type)
                Next
                Data.Add(row)
            Next
            RaiseEvent Changed()
        End Sub

        Private Shared Function Esc(s As String) As String
            Return Security.SecurityElement.Escape(s)
        End Function

        ''' <summary>A value as text: numbers with a ".", dates as yyyyMMdd, null as "".</summary>
        Friend Shared Function ToText(v As Object) As String
            If v Is Nothing OrElse v Is DBNull.Value Then Return ""
            If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            If TypeOf v Is Byte() Then Return Text.Encoding.UTF8.GetString(DirectCast(v, Byte()))
            Return System.Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A value (database value, or text in the XML form) as a column of that type keeps it;
        ''' null gives "", 0, or the empty date 1899-12-30.</summary>
        Friend Shared Function Convert(v As Object, type As BoFieldsType) As Object
            Dim empty = v Is Nothing OrElse v Is DBNull.Value OrElse (TypeOf v Is String AndAlso CStr(v).Trim() = "")
            Select Case type
                Case BoFieldsType.ft_Date
                    If empty Then Return #12/30/1899#
                    If TypeOf v Is DateTime Then Return v
                    Return DateTime.ParseExact(CStr(v).Trim(), {"yyyyMMdd", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                    If empty Then Return 0
                    Dim d = System.Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                    Return If(d >= Integer.MinValue AndAlso d <= Integer.MaxValue, CInt(d), CObj(CLng(d)))
                Case BoFieldsType.ft_AlphaNumeric, BoFieldsType.ft_Text, BoFieldsType.ft_NotDefined
                    Return ToText(v)
                Case Else
                    If empty Then Return 0.0
                    Return System.Convert.ToDouble(v, CultureInfo.InvariantCulture)
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Columns come only from a query or from the XML form in this stub, because there is no Add
    ''' method. The real DataColumns can add a column by UID, type and maximum length.
    ''' </summary>
    Public Class DataColumns
        Inherits Named(Of DataColumn)

        Friend Overrides Function KeyOf(x As DataColumn) As String
            Return x.Name
        End Function

        Default Public ReadOnly Property Item(Index As Object) As DataColumn
            Get
                Return Pick(Index, "DataColumn")
            End Get
        End Property

        Friend Function IndexOf(col As Object) As Integer
            Return List.IndexOf(Item(col))
        End Function
    End Class

    Public Class DataColumn
        Public Property Name As String
        Public Property Type As BoFieldsType
        Public Property MaxLength As Integer
    End Class

    ''' <summary>
    ''' This stub gives only the row count. The real DataRows can also add and remove rows.
    ''' </summary>
    Public Class DataRows
        Private ReadOnly _table As DataTable

        Friend Sub New(t As DataTable)
            _table = t
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _table.Data.Count
            End Get
        End Property
    End Class

End Namespace
