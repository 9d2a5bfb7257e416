' STAND-IN for the ERP client's data API (Interop.SAPbobsCOM): ServiceContracts (OCTR, lines in CTR1)
' and CustomerEquipmentCards (OINS). A contract line that names an item and a serial number is linked
' to the equipment card of that item and serial (CTR1.InsID). Written from the callers in 002_LorriNo.

Namespace SAPbobsCOM

    Public Interface IServiceContracts
        ReadOnly Property ContractID As Integer
        Property Description As String
        Property ContractType As BoContractTypes
        Property Status As BoSvcContractStatus
        Property ServiceType As BoSvcContractTypes
        Property StartDate As Date
        Property EndDate As Date
        Property TerminationDate As Date
        Property Renewal As BoYesNoEnum
        Property ReminderTime As Integer
        Property RemindUnit As BoSvcTimeUnits
        Property ResponseTime As Integer
        Property ResponseUnit As BoSvcTimeUnits
        Property ResolutionTime As Integer
        Property ResolutionUnit As BoSvcTimeUnits
        Property IncludeHolidays As BoYesNoEnum
        Property IncludeLabor As BoYesNoEnum
        Property IncludeParts As BoYesNoEnum
        Property IncludeTravel As BoYesNoEnum
        Property MondayEnabled As BoYesNoEnum
        Property MondayStart As Date
        Property MondayEnd As Date
        Property TuesdayEnabled As BoYesNoEnum
        Property TuesdayStart As Date
        Property TuesdayEnd As Date
        Property WednesdayEnabled As BoYesNoEnum
        Property WednesdayStart As Date
        Property WednesdayEnd As Date
        Property ThursdayEnabled As BoYesNoEnum
        Property ThursdayStart As Date
        Property ThursdayEnd As Date
        Property FridayEnabled As BoYesNoEnum
        Property FridayStart As Date
        Property FridayEnd As Date
        Property SaturdayEnabled As BoYesNoEnum
        Property SaturdayStart As Date
        Property SaturdayEnd As Date
        Property SundayEnabled As BoYesNoEnum
        Property SundayStart As Date
        Property SundayEnd As Date
        ReadOnly Property Lines As ServiceContract_Lines
        ReadOnly Property UserFields As UserFields
        ReadOnly Property Browser As Browser
    End Interface

    Public Class ServiceContracts
        Inherits BusinessObject
        Implements IServiceContracts

        Public Property ContractID As Integer Implements IServiceContracts.ContractID
        <Col("Descriptio")> Public Property Description As String Implements IServiceContracts.Description
        <Col("CntrcType")> Public Property ContractType As BoContractTypes Implements IServiceContracts.ContractType
        Public Property Status As BoSvcContractStatus Implements IServiceContracts.Status
        <Col("SvcType")> Public Property ServiceType As BoSvcContractTypes Implements IServiceContracts.ServiceType
        <Col("StartDate")> Public Property StartDate As Date Implements IServiceContracts.StartDate
        <Col("EndDate")> Public Property EndDate As Date Implements IServiceContracts.EndDate
        <Col("TermDate")> Public Property TerminationDate As Date Implements IServiceContracts.TerminationDate
        Public Property Renewal As BoYesNoEnum Implements IServiceContracts.Renewal
        <Col("RemindTime")> Public Property ReminderTime As Integer Implements IServiceContracts.ReminderTime
        <Col("RemindUnit")> Public Property RemindUnit As BoSvcTimeUnits Implements IServiceContracts.RemindUnit
        <Col("RespTime")> Public Property ResponseTime As Integer Implements IServiceContracts.ResponseTime
        <Col("RespUnit")> Public Property ResponseUnit As BoSvcTimeUnits Implements IServiceContracts.ResponseUnit
        <Col("ResolTime")> Public Property ResolutionTime As Integer Implements IServiceContracts.ResolutionTime
        <Col("ResolUnit")> Public Property ResolutionUnit As BoSvcTimeUnits Implements IServiceContracts.ResolutionUnit
        <Col("InclHolid")> Public Property IncludeHolidays As BoYesNoEnum Implements IServiceContracts.IncludeHolidays
        <Col("InclLabor")> Public Property IncludeLabor As BoYesNoEnum Implements IServiceContracts.IncludeLabor
        <Col("InclParts")> Public Property IncludeParts As BoYesNoEnum Implements IServiceContracts.IncludeParts
        <Col("InclTravel")> Public Property IncludeTravel As BoYesNoEnum Implements IServiceContracts.IncludeTravel
        <Col("MonEnbl")> Public Property MondayEnabled As BoYesNoEnum Implements IServiceContracts.MondayEnabled
        <Col("MonStart")> Public Property MondayStart As Date Implements IServiceContracts.MondayStart
        <Col("MonEnd")> Public Property MondayEnd As Date Implements IServiceContracts.MondayEnd
        <Col("TueEnbl")> Public Property TuesdayEnabled As BoYesNoEnum Implements IServiceContracts.TuesdayEnabled
        <Col("TueStart")> Public Property TuesdayStart As Date Implements IServiceContracts.TuesdayStart
        <Col("TueEnd")> Public Property TuesdayEnd As Date Implements IServiceContracts.TuesdayEnd
        <Col("WedEnbl")> Public Property WednesdayEnabled As BoYesNoEnum Implements IServiceContracts.WednesdayEnabled
        <Col("WedStart")> Public Property WednesdayStart As Date Implements IServiceContracts.WednesdayStart
        <Col("WedEnd")> Public Property WednesdayEnd As Date Implements IServiceContracts.WednesdayEnd
        <Col("ThuEnbl")> Public Property ThursdayEnabled As BoYesNoEnum Implements IServiceContracts.ThursdayEnabled
        <Col("ThuStart")> Public Property ThursdayStart As Date Implements IServiceContracts.ThursdayStart
        <Col("ThuEnd")> Public Property ThursdayEnd As Date Implements IServiceContracts.ThursdayEnd
        <Col("FriEnbl")> Public Property FridayEnabled As BoYesNoEnum Implements IServiceContracts.FridayEnabled
        <Col("FriStart")> Public Property FridayStart As Date Implements IServiceContracts.FridayStart
        <Col("FriEnd")> Public Property FridayEnd As Date Implements IServiceContracts.FridayEnd
        <Col("SatEnbl")> Public Property SaturdayEnabled As BoYesNoEnum Implements IServiceContracts.SaturdayEnabled
        <Col("SatStart")> Public Property SaturdayStart As Date Implements IServiceContracts.SaturdayStart
        <Col("SatEnd")> Public Property SaturdayEnd As Date Implements IServiceContracts.SaturdayEnd
        <Col("SunEnbl")> Public Property SundayEnabled As BoYesNoEnum Implements IServiceContracts.SundayEnabled
        <Col("SunStart")> Public Property SundayStart As Date Implements IServiceContracts.SundayStart
        <Col("SunEnd")> Public Property SundayEnd As Date Implements IServiceContracts.SundayEnd
        Public ReadOnly Property Lines As ServiceContract_Lines Implements IServiceContracts.Lines

        Friend Sub New(company As Company)
            MyBase.New(company, "OCTR", "ContractID")
            Lines = New ServiceContract_Lines(company)
        End Sub

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return BoObjectTypes.oServiceContracts
            End Get
        End Property

        Friend Overrides Function LineSets() As LinesObject()
            Return {Lines}
        End Function

        ''' <summary>A new contract takes the next number of ONNM (object 190).</summary>
        Friend Overrides Sub BeforeAdd()
            Row("ContractID") = Company.NextAutoKey("190")
            MyBase.BeforeAdd()
        End Sub

        Public ReadOnly Property UserFields As UserFields Implements IServiceContracts.UserFields
            Get
                Return ObjUserFields
            End Get
        End Property

        Public ReadOnly Property Browser As Browser Implements IServiceContracts.Browser
            Get
                Return ObjBrowser
            End Get
        End Property
    End Class

    Public Interface IServiceContract_Lines
        ReadOnly Property Count As Integer
        Sub SetCurrentLine(lineNum As Integer)
        Sub Add()
        Property ItemCode As String
        Property InternalSerialNum As String
        Property ManufacturerSerialNum As String
        Property ItemGroup As Integer
        Property StartDate As Date
        Property EndDate As Date
        Property TerminationDate As Date
        ReadOnly Property UserFields As UserFields
    End Interface

    Public Class ServiceContract_Lines
        Inherits LinesObject
        Implements IServiceContract_Lines

        Public Property ItemCode As String Implements IServiceContract_Lines.ItemCode
        <Col("InternalSN")> Public Property InternalSerialNum As String Implements IServiceContract_Lines.InternalSerialNum
        <Col("ManufSN")> Public Property ManufacturerSerialNum As String Implements IServiceContract_Lines.ManufacturerSerialNum
        <Col("ItmsGrpCod")> Public Property ItemGroup As Integer Implements IServiceContract_Lines.ItemGroup
        Public Property StartDate As Date Implements IServiceContract_Lines.StartDate
        Public Property EndDate As Date Implements IServiceContract_Lines.EndDate
        <Col("TermDate")> Public Property TerminationDate As Date Implements IServiceContract_Lines.TerminationDate

        Friend Sub New(company As Company)
            MyBase.New(company, "CTR1", "ContractID", "Line", 1)
        End Sub

        ''' <summary>Links the line to the equipment card of its item and serial number.</summary>
        Friend Overrides Sub Prepare(row As Dictionary(Of String, Object))
            row("InsID") = Company.Scalar("SELECT MIN(insID) FROM OINS WHERE itemCode = @p0 AND (internalSN = @p1 OR manufSN = @p2)",
                                          row("ItemCode"), row("InternalSN"), row("ManufSN"))
        End Sub

        Public ReadOnly Property Count As Integer Implements IServiceContract_Lines.Count
            Get
                Return LineCount
            End Get
        End Property

        Public Sub SetCurrentLine(lineNum As Integer) Implements IServiceContract_Lines.SetCurrentLine
            MoveTo(lineNum)
        End Sub

        Public Sub Add() Implements IServiceContract_Lines.Add
            AddLine()
        End Sub

        Public ReadOnly Property UserFields As UserFields Implements IServiceContract_Lines.UserFields
            Get
                Return LineUserFields
            End Get
        End Property
    End Class

    Public Interface ICustomerEquipmentCards
        ReadOnly Property EquipmentCardNum As Integer
        Property CustomerCode As String
        Property ItemCode As String
        Property InternalSerialNum As String
        Property ManufacturerSerialNum As String
        Property InstallLocation As String
        ReadOnly Property UserFields As UserFields
        ReadOnly Property Browser As Browser
    End Interface

    Public Class CustomerEquipmentCards
        Inherits BusinessObject
        Implements ICustomerEquipmentCards

        <Col("insID")> Public Property EquipmentCardNum As Integer Implements ICustomerEquipmentCards.EquipmentCardNum
        <Col("customer")> Public Property CustomerCode As String Implements ICustomerEquipmentCards.CustomerCode
        <Col("itemCode")> Public Property ItemCode As String Implements ICustomerEquipmentCards.ItemCode
        <Col("internalSN")> Public Property InternalSerialNum As String Implements ICustomerEquipmentCards.InternalSerialNum
        <Col("manufSN")> Public Property ManufacturerSerialNum As String Implements ICustomerEquipmentCards.ManufacturerSerialNum
        <Col("instLction")> Public Property InstallLocation As String Implements ICustomerEquipmentCards.InstallLocation

        Friend Sub New(company As Company)
            MyBase.New(company, "OINS", "insID")
        End Sub

        Friend Overrides ReadOnly Property ObjectType As BoObjectTypes
            Get
                Return BoObjectTypes.oCustomerEquipmentCards
            End Get
        End Property

        ''' <summary>A new card takes the next number of ONNM (object 176).</summary>
        Friend Overrides Sub BeforeAdd()
            Row("insID") = Company.NextAutoKey("176")
            MyBase.BeforeAdd()
        End Sub

        Public ReadOnly Property UserFields As UserFields Implements ICustomerEquipmentCards.UserFields
            Get
                Return ObjUserFields
            End Get
        End Property

        Public ReadOnly Property Browser As Browser Implements ICustomerEquipmentCards.Browser
            Get
                Return ObjBrowser
            End Get
        End Property
    End Class

End Namespace
