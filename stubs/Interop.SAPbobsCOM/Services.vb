' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): SBObob (item prices, permissions, money
' format), the company service and its series service. Written from the callers in 002_LorriNo.
Imports System.Globalization

Namespace SAPbobsCOM

    Public Class SBObob
        Private ReadOnly _company As Company

        Friend Sub New(company As Company)
            _company = company
        End Sub

        ''' <summary>The item's price (and its currency) in the partner's price list (list 1 without
        ''' partner), as a Recordset of one row: Price, Currency.</summary>
        Public Function GetItemPrice(cardCode As String, itemCode As String, amount As Double, refDate As Date) As Recordset
            Dim rs As New Recordset(_company)
            rs.Run("SELECT COALESCE(MAX(Price), 0) AS Price, COALESCE(MAX(Currency), '') AS Currency FROM ITM1 " &
                   "WHERE ItemCode = @p0 AND PriceList = COALESCE((SELECT ListNum FROM OCRD WHERE CardCode = @p1), 1)", itemCode, cardCode)
            Return rs
        End Function

        ''' <summary>The user's permission (a BoPermission value) on that permission: full for a
        ''' superuser, else the user's row in USR3, else none.</summary>
        Public Function GetSystemPermission(userCode As String, permissionID As String) As Recordset
            Dim rs As New Recordset(_company)
            rs.Run("SELECT CASE WHEN u.SUPERUSER = 'Y' THEN @p2 WHEN p.Permission = 'F' THEN @p2 WHEN p.Permission = 'R' THEN @p3 ELSE @p4 END AS Permission " &
                   "FROM OUSR u LEFT JOIN USR3 p ON p.UserLink = u.USERID AND p.PermId = @p1 WHERE u.USER_CODE = @p0",
                   userCode, permissionID, CInt(BoPermission.boper_Full), CInt(BoPermission.boper_ReadOnly), CInt(BoPermission.boper_None))
            Return rs
        End Function

        ''' <summary>The value the database keeps for that member of the named enumeration.</summary>
        Public Function ConvertEnumValueToValidValue(enumTypeName As String, enumValue As Integer) As String
            Dim t = GetType(SBObob).Assembly.GetType("SAPbobsCOM." & enumTypeName, True)
            Return CStr(ToDb([Enum].ToObject(t, enumValue)))
        End Function

        ''' <summary>The amount as text with the company's price decimals (OADM), in the form that the
        ''' client's number data sources take: "." for decimals, no grouping.</summary>
        Public Function Format_MoneyToString(money As Double, precision As BoMoneyPrecisionTypes) As Recordset
            Dim rs As New Recordset(_company)
            rs.Run("SELECT @p0 AS Money", money.ToString("F" & CStr(_company.Scalar("SELECT PriceDec FROM OADM")), CultureInfo.InvariantCulture))
            Return rs
        End Function
    End Class

    Public Class CompanyService
        Private ReadOnly _company As Company

        Friend Sub New(company As Company)
            _company = company
        End Sub

        Public Function GetBusinessService(serviceType As ServiceTypes) As Object
            Return New SeriesService(_company)
        End Function
    End Class

    Public Class SeriesService
        Private ReadOnly _company As Company

        Friend Sub New(company As Company)
            _company = company
        End Sub

        Public Function GetDataInterface(dataInterface As SeriesServiceDataInterfaces) As Object
            If dataInterface = SeriesServiceDataInterfaces.ssdiSeries Then Return New Series()
            Return New DocumentTypeParams()
        End Function

        ''' <summary>The default series of the document type (ONNM.DfltSeries).</summary>
        Public Function GetDefaultSeries(documentTypeParams As DocumentTypeParams) As Series
            Dim s As New Series()
            s.Series = CInt(If(_company.Scalar("SELECT DfltSeries FROM ONNM WHERE ObjectCode = @p0", documentTypeParams.Document), 0))
            Return s
        End Function
    End Class

    Public Class Series
        Public Property Series As Integer
    End Class

    Public Class DocumentTypeParams
        ''' <summary>The object code of the document type.</summary>
        Public Property Document As String = ""
    End Class

End Namespace
