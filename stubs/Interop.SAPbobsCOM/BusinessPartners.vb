' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): BusinessPartners and its line
' collections (contacts, addresses, payment methods, bank accounts, discount groups), kept in OCRD and
' its child tables. Written from the callers in 002_LorriNo.

Namespace SAPbobsCOM

    ''' <summary>
    ''' This interface declares only a few of the members of the real IBusinessPartners, which also
    ''' has many others such as Phone1 and EmailAddress; code that uses those members will not
    ''' compile against this stub.
    ''' </summary>
    Public Interface IBusinessPartners
        Property CardCode As String
        Property CardName As String
        Property CardType As BoCardTypes
        Property Series As Integer
        Property ContactPerson As String
        Property ShipToDefault As String
        Property BilltoDefault As String
        Property PeymentMethodCode As String
        Property PaymentBlock As BoYesNoEnum
        Property PaymentBlockDescription As Integer
        Property DefaultBankCode As String
        Property DefaultBranch As String
        Property BankCountry As String
        Property DefaultAccount As String
        Property Properties(index As Integer) As BoYesNoEnum
        ReadOnly Property ContactEmployees As ContactEmployees
        ReadOnly Property Addresses As BPAddresses
        ReadOnly Property BPPaymentMethods As BPPaymentMethods
        ReadOnly Property BPBankAccounts As BPBankAccounts
        ReadOnly Property DiscountGroups As DiscountGroups
        ReadOnly Property UserFields As UserFields
        ReadOnly Property Browser As Browser
    End Interface

    Public Class BusinessPartners
        Inherits BusinessObject
        Implements IBusinessPartners

        Public Property CardCode As String Implements IBusinessPartners.CardCode
        Public Property CardName As String Implements IBusinessPartners.CardName
        Public Property CardType As BoCardTypes Implements IBusinessPartners.CardType
        Public Property Series As Integer Implements IBusinessPartners.Series
        <Col("CntctPrsn")> Public Property ContactPerson As String Implements IBusinessPartners.ContactPerson
        <Col("ShipToDef")> Public Property ShipToDefault As String Implements IBusinessPartners.ShipToDefault
        <Col("BillToDef")> Public Property BilltoDefault As String Implements IBusinessPartners.BilltoDefault
        <Col("PymCode")> Public Property PeymentMethodCode As String Implements IBusinessPartners.PeymentMethodCode
        <Col("PayBlock")> Public Property PaymentBlock As BoYesNoEnum Implements IBusinessPartners.PaymentBlock
        <Col("PayBlckRef")> Public Property PaymentBlockDescription As Integer Implements IBusinessPartners.PaymentBlockDescription
        <Col("BankCode")> Public Property DefaultBankCode As String Implements IBusinessPartners.DefaultBankCode
        <Col("DflBranch")> Public Property DefaultBranch As String Implements IBusinessPartners.DefaultBranch
        <Col("BankCountr")> Public Property BankCountry As String Implements IBusinessPartners.BankCountry
        <Col("DflAccount")> Public Property DefaultAccount As String Implements IBusinessPartners.DefaultAccount
        Public ReadOnly Property ContactEmployees As ContactEmployees Implements IBusinessPartners.ContactEmployees
        Public ReadOnly Property Addresses As BPAddresses Implements IBusinessPartners.Addresses
        Public ReadOnly Property BPPaymentMethods As BPPaymentMethods Implements IBusinessPartners.BPPaymentMethods
        Public ReadOnly Property BPBankAccounts As BPBankAccounts Implements IBusinessPartners.BPBankAccounts
        Public ReadOnly Property DiscountGroups As DiscountGroups Implements IBusinessPartners.DiscountGroups

        Friend Sub New(company As Company)
            MyBase.New(company, "OCRD", "CardCode")
            ContactEmployees = New ContactEmployees(company)
            Addresses = New BPAddresses(company)
            BPPaymentMethods = New BPPaymentMethods(company)
            BPBankAccounts = New BPBankAccounts(company)
            DiscountGroups = New DiscountGroups(company)
        End Sub

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return BoObjectTypes.oBusinessPartners
            End Get
        End Property

        Friend Overrides Function LineSets() As LinesObject()
            Return {ContactEmployees, Addresses, BPPaymentMethods, BPBankAccounts, DiscountGroups}
        End Function

        Friend Overrides Function RawColumn(name As String) As Boolean
            Return MyBase.RawColumn(name) OrElse name.StartsWith("QryGroup", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The properties 1 to 64 (columns QryGroup1 ... QryGroup64).</summary>
        Public Property Properties(index As Integer) As BoYesNoEnum Implements IBusinessPartners.Properties
            Get
                Dim v As Object = Nothing
                Row.TryGetValue("QryGroup" & index, v)
                Return CType(ToType(v, GetType(BoYesNoEnum)), BoYesNoEnum)
            End Get
            Set(value As BoYesNoEnum)
                Row("QryGroup" & index) = value
            End Set
        End Property

        Public ReadOnly Property UserFields As UserFields Implements IBusinessPartners.UserFields
            Get
                Return ObjUserFields
            End Get
        End Property

        Public ReadOnly Property Browser As Browser Implements IBusinessPartners.Browser
            Get
                Return ObjBrowser
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The real IContactEmployees also has many more members, such as E_Mail and Phone1. Here only
    ''' Count, SetCurrentLine, Add and Name are declared.
    ''' </summary>
    Public Interface IContactEmployees
        ReadOnly Property Count As Integer
        Sub SetCurrentLine(lineNum As Integer)
        Sub Add()
        Property Name As String
    End Interface

    Public Class ContactEmployees
        Inherits LinesObject
        Implements IContactEmployees

        Public Property Name As String Implements IContactEmployees.Name

        Friend Sub New(company As Company)
            MyBase.New(company, "OCPR", "CardCode", "CntctCode", 1)
        End Sub

        Public ReadOnly Property Count As Integer Implements IContactEmployees.Count
            Get
                Return LineCount
            End Get
        End Property

        Public Sub SetCurrentLine(lineNum As Integer) Implements IContactEmployees.SetCurrentLine
            MoveTo(lineNum)
        End Sub

        Public Sub Add() Implements IContactEmployees.Add
            AddLine()
        End Sub

        Public Sub Delete()
            DeleteLine()
        End Sub
    End Class

    Public Interface IBPAddresses
        ReadOnly Property Count As Integer
        Sub SetCurrentLine(lineNum As Integer)
        Sub Add()
        Property AddressName As String
        Property AddressType As BoAddressType
        Property Street As String
        Property Block As String
        Property ZipCode As String
        Property City As String
    End Interface

    Public Class BPAddresses
        Inherits LinesObject
        Implements IBPAddresses

        <Col("Address")> Public Property AddressName As String Implements IBPAddresses.AddressName
        <Col("AdresType")> Public Property AddressType As BoAddressType Implements IBPAddresses.AddressType
        Public Property Street As String Implements IBPAddresses.Street
        Public Property Block As String Implements IBPAddresses.Block
        Public Property ZipCode As String Implements IBPAddresses.ZipCode
        Public Property City As String Implements IBPAddresses.City

        Friend Sub New(company As Company)
            MyBase.New(company, "CRD1", "CardCode", "LineNum", 0)
        End Sub

        Public ReadOnly Property Count As Integer Implements IBPAddresses.Count
            Get
                Return LineCount
            End Get
        End Property

        Public Sub SetCurrentLine(lineNum As Integer) Implements IBPAddresses.SetCurrentLine
            MoveTo(lineNum)
        End Sub

        Public Sub Add() Implements IBPAddresses.Add
            AddLine()
        End Sub

        Public Sub Delete()
            DeleteLine()
        End Sub
    End Class

    Public Interface IBPPaymentMethods
        ReadOnly Property Count As Integer
        Sub SetCurrentLine(lineNum As Integer)
        Sub Add()
        Property PaymentMethodCode As String
    End Interface

    Public Class BPPaymentMethods
        Inherits LinesObject
        Implements IBPPaymentMethods

        <Col("PymCode")> Public Property PaymentMethodCode As String Implements IBPPaymentMethods.PaymentMethodCode

        Friend Sub New(company As Company)
            MyBase.New(company, "CRD2", "CardCode", "LineNum", 0)
        End Sub

        Public ReadOnly Property Count As Integer Implements IBPPaymentMethods.Count
            Get
                Return LineCount
            End Get
        End Property

        Public Sub SetCurrentLine(lineNum As Integer) Implements IBPPaymentMethods.SetCurrentLine
            MoveTo(lineNum)
        End Sub

        Public Sub Add() Implements IBPPaymentMethods.Add
            AddLine()
        End Sub
    End Class

    Public Interface IBPBankAccounts
        ReadOnly Property Count As Integer
        Sub SetCurrentLine(lineNum As Integer)
        Sub Add()
        Property BPCode As String
        Property BankCode As String
        Property Branch As String
        Property Country As String
        Property AccountNo As String
    End Interface

    Public Class BPBankAccounts
        Inherits LinesObject
        Implements IBPBankAccounts

        <Col("CardCode")> Public Property BPCode As String Implements IBPBankAccounts.BPCode
        Public Property BankCode As String Implements IBPBankAccounts.BankCode
        Public Property Branch As String Implements IBPBankAccounts.Branch
        Public Property Country As String Implements IBPBankAccounts.Country
        <Col("Account")> Public Property AccountNo As String Implements IBPBankAccounts.AccountNo

        Friend Sub New(company As Company)
            MyBase.New(company, "OCRB", "CardCode", "LineNum", 0)
        End Sub

        Friend Overrides ReadOnly Property ShowsEmptyLine As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements IBPBankAccounts.Count
            Get
                Return LineCount
            End Get
        End Property

        Public Sub SetCurrentLine(lineNum As Integer) Implements IBPBankAccounts.SetCurrentLine
            MoveTo(lineNum)
        End Sub

        Public Sub Add() Implements IBPBankAccounts.Add
            AddLine()
        End Sub
    End Class

    Public Interface IDiscountGroups
        ReadOnly Property Count As Integer
        Sub SetCurrentLine(lineNum As Integer)
        Sub Add()
        Property BaseObjectType As DiscountGroupBaseObjectEnum
        Property ObjectEntry As String
    End Interface

    Public Class DiscountGroups
        Inherits LinesObject
        Implements IDiscountGroups

        <Col("ObjType")> Public Property BaseObjectType As DiscountGroupBaseObjectEnum Implements IDiscountGroups.BaseObjectType
        <Col("ObjKey")> Public Property ObjectEntry As String Implements IDiscountGroups.ObjectEntry

        Friend Sub New(company As Company)
            MyBase.New(company, "OSPG", "CardCode", "LineNum", 0)
        End Sub

        Friend Overrides ReadOnly Property ShowsEmptyLine As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements IDiscountGroups.Count
            Get
                Return LineCount
            End Get
        End Property

        Public Sub SetCurrentLine(lineNum As Integer) Implements IDiscountGroups.SetCurrentLine
            MoveTo(lineNum)
        End Sub

        Public Sub Add() Implements IDiscountGroups.Add
            AddLine()
        End Sub

        Public Sub Delete()
            DeleteLine()
        End Sub
    End Class

End Namespace
