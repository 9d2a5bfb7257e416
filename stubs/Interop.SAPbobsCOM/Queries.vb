' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): the user permission tree (OUPT, forms in
' UPT1), query categories (OQCN), user queries (OUQR) and formatted searches (CSHS). Written from the
' callers in 002_LorriNo.

Namespace SAPbobsCOM

    Public Class UserPermissionTree
        Inherits BusinessObject

        <Col("PermId")> Public Property PermissionID As String
        Public Property Name As String
        <Col("ParentId")> Public Property ParentID As String
        Public Property Options As BoUPTOptions
        Public ReadOnly Property UserPermissionForms As UserPermissionForms

        Friend Sub New(company As Company)
            MyBase.New(company, "OUPT", "PermId")
            UserPermissionForms = New UserPermissionForms(company)
        End Sub

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return BoObjectTypes.oUserPermissionTree
            End Get
        End Property

        Friend Overrides Function LineSets() As LinesObject()
            Return {UserPermissionForms}
        End Function
    End Class

    ''' <summary>The forms a permission applies to.</summary>
    Public Class UserPermissionForms
        Inherits LinesObject

        Public Property FormType As String

        Friend Sub New(company As Company)
            MyBase.New(company, "UPT1", "PermId", "LineNum", 0)
        End Sub
    End Class

    Public Class QueryCategories
        Inherits BusinessObject

        <Col("CatName")> Public Property Name As String

        Friend Sub New(company As Company)
            MyBase.New(company, "OQCN", "CategoryId")
        End Sub

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return BoObjectTypes.oQueryCategories
            End Get
        End Property

        Friend Overrides Sub BeforeAdd()
            Row("CategoryId") = Company.Scalar("SELECT COALESCE(MAX(CategoryId), 0) + 1 FROM OQCN")
            MyBase.BeforeAdd()
        End Sub
    End Class

    Public Class UserQueries
        Inherits BusinessObject

        <Col("QString")> Public Property Query As String
        <Col("QCategory")> Public Property QueryCategory As Integer
        <Col("QName")> Public Property QueryDescription As String

        Friend Sub New(company As Company)
            MyBase.New(company, "OUQR", "IntrnalKey")
        End Sub

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return BoObjectTypes.oUserQueries
            End Get
        End Property

        ''' <summary>Loads the query with that key in that category.</summary>
        Public Overloads Function GetByKey(internalKey As Integer, queryCategory As Integer) As Boolean
            If Not GetByKey(internalKey) Then Return False
            If Me.QueryCategory = queryCategory Then Return True
            Company.SetError(Company.ErrNotFound, "No query " & internalKey & " in category " & queryCategory)
            Return False
        End Function

        Friend Overrides Sub BeforeAdd()
            Row("IntrnalKey") = Company.Scalar("SELECT COALESCE(MAX(IntrnalKey), 0) + 1 FROM OUQR")
            MyBase.BeforeAdd()
        End Sub
    End Class

    Public Class FormattedSearches
        Inherits BusinessObject

        <Col("ActionT")> Public Property Action As BoFormattedSearchActionEnum
        Public Property FormID As String
        Public Property ItemID As String
        <Col("ColID")> Public Property ColumnID As String = "-1"
        <Col("QueryId")> Public Property QueryID As Integer
        Public Property ByField As BoYesNoEnum
        Public Property Refresh As BoYesNoEnum
        Public Property FieldID As String

        Friend Sub New(company As Company)
            MyBase.New(company, "CSHS", "IndexID")
        End Sub

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return BoObjectTypes.oFormattedSearches
            End Get
        End Property

        Friend Overrides Sub BeforeAdd()
            Row("IndexID") = Company.Scalar("SELECT COALESCE(MAX(IndexID), 0) + 1 FROM CSHS")
            MyBase.BeforeAdd()
        End Sub
    End Class

End Namespace
