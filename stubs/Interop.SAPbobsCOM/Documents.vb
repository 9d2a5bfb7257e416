' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): Documents and Document_Lines, kept in
' the header and line tables of their object type (quotations: OQUT and QUT1). A new document takes
' its DocEntry from ONNM and, unless hand-written, its DocNum from its series in NNM1. Written from the
' callers in 002_LorriNo.

Namespace SAPbobsCOM

    Public Interface IDocuments
        ReadOnly Property DocEntry As Integer
        Property DocNum As Integer
        Property Series As Integer
        Property HandWritten As BoYesNoEnum
        Property DocumentSubType As BoDocumentSubType
        Property CardCode As String
        Property CardName As String
        Property DocDate As Date
        Property DocDueDate As Date
        Property TaxDate As Date
        Property Address As String
        Property Address2 As String
        Property ShipToCode As String
        Property PayToCode As String
        Property ContactPersonCode As Integer
        Property SalesPersonCode As Integer
        Property PaymentMethod As String
        Property NumberOfInstallments As Integer
        Property WareHouseUpdateType As BoDocWhsUpdateTypes
        ReadOnly Property Lines As Document_Lines
        ReadOnly Property UserFields As UserFields
        ReadOnly Property Browser As Browser
    End Interface

    Public Class Documents
        Inherits BusinessObject
        Implements IDocuments

        Private ReadOnly _type As BoObjectTypes

        Public Property DocEntry As Integer Implements IDocuments.DocEntry
        Public Property DocNum As Integer Implements IDocuments.DocNum
        Public Property Series As Integer Implements IDocuments.Series
        Public Property HandWritten As BoYesNoEnum Implements IDocuments.HandWritten
        <Col("DocSubType")> Public Property DocumentSubType As BoDocumentSubType Implements IDocuments.DocumentSubType
        Public Property CardCode As String Implements IDocuments.CardCode
        Public Property CardName As String Implements IDocuments.CardName
        Public Property DocDate As Date Implements IDocuments.DocDate
        Public Property DocDueDate As Date Implements IDocuments.DocDueDate
        Public Property TaxDate As Date Implements IDocuments.TaxDate
        Public Property Address As String Implements IDocuments.Address
        Public Property Address2 As String Implements IDocuments.Address2
        Public Property ShipToCode As String Implements IDocuments.ShipToCode
        Public Property PayToCode As String Implements IDocuments.PayToCode
        <Col("CntctCode")> Public Property ContactPersonCode As Integer Implements IDocuments.ContactPersonCode
        <Col("SlpCode")> Public Property SalesPersonCode As Integer Implements IDocuments.SalesPersonCode
        <Col("PeyMethod")> Public Property PaymentMethod As String Implements IDocuments.PaymentMethod
        <Col("Installmnt")> Public Property NumberOfInstallments As Integer Implements IDocuments.NumberOfInstallments
        Public Property WareHouseUpdateType As BoDocWhsUpdateTypes Implements IDocuments.WareHouseUpdateType
        Public ReadOnly Property Lines As Document_Lines Implements IDocuments.Lines

        Friend Sub New(company As Company, type As BoObjectTypes)
            MyBase.New(company, "", "DocEntry")
            _type = type
            Dim tables = DocumentTables(type)
            Table = tables(0)
            Lines = New Document_Lines(company, tables(1))
        End Sub

        ''' <summary>The header and line tables of a document type.</summary>
        Private Shared Function DocumentTables(type As BoObjectTypes) As String()
            Select Case type
                Case BoObjectTypes.oQuotations : Return {"OQUT", "QUT1"}
                ' Only quotations are mapped to tables in this stub, and any other object type
                ' throws NotSupportedException when the object is built. The library's Documents
                ' object also serves orders, deliveries, invoices and the other marketing
                ' documents.
                Case Else : Throw New NotSupportedException("Documents of type " & type.ToString() & " are not available")
            End Select
        End Function

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return _type
            End Get
        End Property

        Friend Overrides Function LineSets() As LinesObject()
            Return {Lines}
        End Function

        ''' <summary>A new document takes the next DocEntry of its object type and, unless hand-written,
        ''' the next number of its series (the type's default series when none is given), and the
        ''' partner's ship-to address of its ship-to code when it has none.</summary>
        Friend Overrides Sub BeforeAdd()
            Dim code = CInt(_type).ToString()
            Row("DocEntry") = Company.NextAutoKey(code)
            Row("ObjType") = code
            If IsEmpty(Row("Series")) Then Row("Series") = Company.Scalar("SELECT DfltSeries FROM ONNM WHERE ObjectCode = @p0", code)
            If Not Equals(Row("HandWritten"), BoYesNoEnum.tYES) Then
                Dim n = Company.Scalar("SELECT NextNumber FROM NNM1 WHERE ObjectCode = @p0 AND Series = @p1 FOR UPDATE", code, Row("Series"))
                If n Is Nothing Then Throw New StandInError(Company.ErrInvalid, "No series " & CStr(Row("Series")) & " for object " & code)
                Row("DocNum") = n
                Company.Exec("UPDATE NNM1 SET NextNumber = NextNumber + 1 WHERE ObjectCode = @p0 AND Series = @p1", code, Row("Series"))
            End If
            If IsEmpty(Row("Address2")) AndAlso Not IsEmpty(Row("ShipToCode")) Then
                Row("Address2") = Company.Scalar("SELECT CONCAT(COALESCE(Street, ''), @p2, COALESCE(Block, ''), @p2, COALESCE(ZipCode, ''), ' ', COALESCE(City, '')) " &
                                                 "FROM CRD1 WHERE CardCode = @p0 AND AdresType = 'S' AND Address = @p1", Row("CardCode"), Row("ShipToCode"), vbCrLf)
            End If
            MyBase.BeforeAdd()
        End Sub

        Public ReadOnly Property UserFields As UserFields Implements IDocuments.UserFields
            Get
                Return ObjUserFields
            End Get
        End Property

        Public ReadOnly Property Browser As Browser Implements IDocuments.Browser
            Get
                Return ObjBrowser
            End Get
        End Property
    End Class

    Public Interface IDocument_Lines
        ReadOnly Property Count As Integer
        Sub SetCurrentLine(lineNum As Integer)
        Sub Add()
        ReadOnly Property LineNum As Integer
        ReadOnly Property VisualOrder As Integer
        ReadOnly Property LineStatus As BoStatus
        Property ItemCode As String
        Property Quantity As Double
        Property UnitPrice As Double
        Property DiscountPercent As Double
        Property Price As Double
        Property LineTotal As Double
        Property TreeType As BoItemTreeTypes
        Property ShipToCode As String
        ReadOnly Property UserFields As UserFields
    End Interface

    Public Class Document_Lines
        Inherits LinesObject
        Implements IDocument_Lines

        Public Property LineNum As Integer Implements IDocument_Lines.LineNum
        <Col("VisOrder")> Public Property VisualOrder As Integer Implements IDocument_Lines.VisualOrder
        Public Property LineStatus As BoStatus Implements IDocument_Lines.LineStatus
        Public Property ItemCode As String Implements IDocument_Lines.ItemCode
        Public Property Quantity As Double Implements IDocument_Lines.Quantity
        <Col("PriceBefDi")> Public Property UnitPrice As Double Implements IDocument_Lines.UnitPrice
        <Col("DiscPrcnt")> Public Property DiscountPercent As Double Implements IDocument_Lines.DiscountPercent
        Public Property Price As Double Implements IDocument_Lines.Price
        Public Property LineTotal As Double Implements IDocument_Lines.LineTotal
        Public Property TreeType As BoItemTreeTypes Implements IDocument_Lines.TreeType
        Public Property ShipToCode As String Implements IDocument_Lines.ShipToCode

        Friend Sub New(company As Company, table As String)
            MyBase.New(company, table, "DocEntry", "LineNum", 0)
        End Sub

        ''' <summary>Lines are shown in the order they are kept.</summary>
        Friend Overrides Sub Prepare(row As Dictionary(Of String, Object))
            row("VisOrder") = Rows.IndexOf(row)
        End Sub

        Public ReadOnly Property Count As Integer Implements IDocument_Lines.Count
            Get
                Return LineCount
            End Get
        End Property

        Public Sub SetCurrentLine(lineNum As Integer) Implements IDocument_Lines.SetCurrentLine
            MoveTo(lineNum)
        End Sub

        Public Sub Add() Implements IDocument_Lines.Add
            AddLine()
        End Sub

        Public Sub Delete()
            DeleteLine()
        End Sub

        Public ReadOnly Property UserFields As UserFields Implements IDocument_Lines.UserFields
            Get
                Return LineUserFields
            End Get
        End Property
    End Class

End Namespace
