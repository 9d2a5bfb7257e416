' Stores the schedule of a repeated job and tells whether the job may run now. clsPlanifTools
' wraps one ExecutionProperties. When built from an app name, section and key, every public method
' first reloads that object from stored SOAP text and saves it back after any change. When built
' from an instance, it works in memory and saving does nothing. ExecutionProperties keeps either
' an interval schedule or a planned schedule as French strings and exposes them as enums. It
' serializes itself through ISerializable and SoapFormatter, and toString describes the schedule
' in French.
Imports System.Runtime.Serialization
Imports System.Runtime.Remoting
Imports System.Reflection
Imports System.Xml
Imports System.Web.Mail
Imports System.IO
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text
Imports System.Windows.Forms

Public Class clsPlanifTools
    ''' <summary>
    ''' In auto-managed mode this stays Nothing until a method that calls getObjectProperties runs.
    ''' </summary>
    Dim execProp As ExecutionProperties
    Public AutoUpdateExecDate As Boolean = False
    'auto managed properties
    Private AppName As String
    Private Section As String
    Private Clee As String
    Private FromLocal As Boolean = False
    Private AutoManaged As Boolean = False

    ''' <summary>
    ''' Empty stored text gives a default instance. Otherwise FromXML returns either the decoded
    ''' object or defaults. Any in-memory change that was not saved is replaced on each reload.
    ''' </summary>
    Private Sub getObjectProperties()
        If AutoManaged Then
            Dim s As String = ""
            If FromLocal Then
                s = LocalGetSetting(AppName, Section, Clee, "")
            Else
                s = GlobalGetSetting(AppName, Section, Clee, "", Nothing)
            End If
            If s <> "" Then execProp = ExecutionProperties.FromXML(s) Else execProp = New ExecutionProperties
        End If
    End Sub

    Private Sub SaveObjectProperties()
        If AutoManaged Then
            If FromLocal Then
                LocalSaveSetting(AppName, Section, Clee, execProp.ToXML)
            Else
                GlobalSaveSetting(AppName, Section, Clee, execProp.ToXML, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores only where the settings live. Nothing is read until the first method that needs the
    ''' properties.
    ''' </summary>
    Public Sub New(pAppName As String, pSection As String, pClee As String, Optional pFromLocal As Boolean = False, Optional pAutoUpdateExecDate As Boolean = False)
        AutoManaged = True
        AutoUpdateExecDate = pAutoUpdateExecDate
        AppName = pAppName
        Section = pSection
        Clee = pClee
        FromLocal = pFromLocal
    End Sub

    ''' <summary>
    ''' A Nothing argument gives a default schedule. In this mode, getObjectProperties and
    ''' SaveObjectProperties do nothing.
    ''' </summary>
    Public Sub New(Optional execPropParams As ExecutionProperties = Nothing, Optional pAutoUpdateExecDate As Boolean = False)
        AutoUpdateExecDate = pAutoUpdateExecDate
        If execPropParams Is Nothing Then execProp = New ExecutionProperties Else execProp = execPropParams
    End Sub

    ''' <summary>
    ''' Returns the current instance without reloading it.
    ''' </summary>
    Public Function GetObjectData() As ExecutionProperties
        Return execProp
    End Function

    Public Sub SetLastExecDate(pLastExec As DateTime)
        getObjectProperties()
        execProp.LastExecution = pLastExec
        SaveObjectProperties()
    End Sub

    Public Function GetLastExecDate() As DateTime
        getObjectProperties()
        Return execProp.LastExecution
    End Function

    ''' <summary>
    ''' Only OK replaces the held object with the form's Prop and saves it. Any other result returns
    ''' False without saving.
    ''' </summary>
    Public Function ShowParamsWindows() As Boolean
        getObjectProperties()
        Using Frm As New frmPlanifParams()
            Frm.Prop = execProp
            If Frm.ShowDialog() = DialogResult.OK Then
                execProp = Frm.Prop
                SaveObjectProperties()
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' With AutoUpdateExecDate, a True answer also stamps LastExecution with the current time and
    ''' saves it, so the next check sees this run.
    ''' </summary>
    Public Function IsExecutable() As Boolean
        getObjectProperties()
        If execProp.isExecutable() Then
            If AutoUpdateExecDate Then
                execProp.LastExecution = Now
                SaveObjectProperties()
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function toString() As String
        getObjectProperties()
        Return execProp.ToString
    End Function
End Class

<Serializable()> _
 Public Class ExecutionProperties
    Implements ISerializable

    Public Enum Exec_Type
        Planifié = 1
        Regulier = 2
    End Enum

    Public Enum Planif_Type
        Une_fois = 1
        Chaque_mois = 2
        Chaque_jour = 3
        Chaque_semaine = 4
    End Enum

    Public Enum Interval_Type
        secondes = 1
        minutes = 2
        heures = 3
    End Enum

    Public LastExecution As DateTime
    Private IsPlanif As Boolean = False
    ''' <summary>
    ''' With Freqtype "heure", the default interval is every 12 hours.
    ''' </summary>
    Public FreqScan As Integer = 12
    Private Freqtype As String = "heure"
    Private PlanifType As String
    ''' <summary>
    ''' Time entries separated by "|". In interval mode each entry is a "start-end" range, such as
    ''' "08:00-12:00".
    ''' </summary>
    Public PlanifTime As String
    ''' <summary>
    ''' Holds a Date for a one-time plan. Otherwise it holds "|"-separated day text.
    ''' </summary>
    Private PlanifLe As Object
    Public Property ExecutionType() As Exec_Type
        Get
            If IsPlanif Then Return Exec_Type.Planifié Else Return Exec_Type.Regulier
        End Get
        Set(ByVal Value As Exec_Type)
            If Value = Exec_Type.Planifié Then IsPlanif = True Else IsPlanif = False
        End Set
    End Property

    Public Property ExecIntervalType() As Interval_Type
        Get
            ' Stored text that matches no case makes the getter return 0, which is not a member of
            ' Interval_Type.
            Select Case Freqtype
                Case "minute" : Return Interval_Type.minutes
                Case "heure" : Return Interval_Type.heures
                Case "seconde" : Return Interval_Type.secondes
            End Select
        End Get
        Set(ByVal Value As Interval_Type)
            Select Case Value
                Case Interval_Type.minutes : Freqtype = "minute"
                Case Interval_Type.heures : Freqtype = "heure"
                Case Interval_Type.secondes : Freqtype = "seconde"
            End Select
        End Set
    End Property

    Public Property ExecPlanifType() As Planif_Type
        Get
            Select Case PlanifType
                Case "une fois" : Return Planif_Type.Une_fois
                ' The stored text carries a plural "s", and other text must match exactly or the
                ' getter returns 0.
                Case "chaque semaines" : Return Planif_Type.Chaque_semaine
                Case "chaque mois" : Return Planif_Type.Chaque_mois
                Case "chaque jour" : Return Planif_Type.Chaque_jour
            End Select
        End Get
        Set(ByVal Value As Planif_Type)
            Select Case Value
                Case Planif_Type.Une_fois : PlanifType = "une fois"
                Case Planif_Type.Chaque_semaine : PlanifType = "chaque semaines"
                Case Planif_Type.Chaque_mois : PlanifType = "chaque mois"
                Case Planif_Type.Chaque_jour : PlanifType = "chaque jour"
            End Select
        End Set
    End Property

    Public Property ExecPlanifDay() As Object
        Get
            Return PlanifLe
        End Get
        Set(ByVal value As Object)
            PlanifLe = value
        End Set
    End Property

    ''' <summary>
    ''' Any exception stops writing silently, so the entries after the failing one are missing from
    ''' the output.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        Try
            info.AddValue("LastExecution", LastExecution.ToString("o")) ' Dates go as text: Mono's SoapFormatter can't read back a DateTime added here
            info.AddValue("IsPlanif", IsPlanif)
            info.AddValue("FreqScan", FreqScan)
            info.AddValue("Freqtype", Freqtype)
            info.AddValue("PlanifType", PlanifType)
            info.AddValue("PlanifTime", PlanifTime)
            ' A Date is written as round-trip text; any other value is written as it is.
            info.AddValue("PlanifLe", If(TypeOf PlanifLe Is Date, CDate(PlanifLe).ToString("o"), PlanifLe))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            ' The round-trip text written by GetObjectData is read back through the info's
            ' converter.
            LastExecution = info.GetDateTime("LastExecution")
            IsPlanif = info.GetBoolean("IsPlanif")
            FreqScan = info.GetInt32("FreqScan")
            Freqtype = info.GetString("Freqtype")
            PlanifType = info.GetString("PlanifType")
            PlanifTime = info.GetString("PlanifTime")
            ' PlanifType and IsPlanif must already be read here, because they decide whether
            ' PlanifLe is read as a date or as text.
            If IsPlanif AndAlso ExecPlanifType = Planif_Type.Une_fois Then
                PlanifLe = info.GetDateTime("PlanifLe")
            Else
                PlanifLe = info.GetString("PlanifLe")
            End If
        Catch ex As Exception
        End Try
    End Sub

    Sub New()
    End Sub

    Public Function ToXML() As String
        Dim myStream As New MemoryStream
        Dim myFormatter As New SoapFormatter
        myFormatter.Serialize(myStream, Me)

        ' GetBuffer returns the stream's whole internal array, which can be longer than the data,
        ' so the string may end in NUL characters. ReferencesOnlyOwnTypes trims them before
        ' parsing.
        Return System.Text.Encoding.UTF8.GetString(myStream.GetBuffer())
    End Function

    Public Shared Function FromXML(ByVal sXML As String) As ExecutionProperties
        Try
            ' Text that names any other CLR type namespace is never handed to the formatter; a
            ' default instance is returned instead.
            If Not ReferencesOnlyOwnTypes(sXML) Then Return New ExecutionProperties
            Dim myFormattor As New SoapFormatter
            ' The buffer is zero-filled past the encoded bytes.
            Dim bytes(sXML.Length * 2) As Byte
            System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, bytes, 0)
            Dim myStream As New MemoryStream(bytes)

            myFormattor.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
            Return CType(myFormattor.Deserialize(myStream), ExecutionProperties)
        Catch ex As Exception
            Return New ExecutionProperties
        End Try
    End Function

    ''' <summary>
    ''' Returns False as soon as an xmlns attribute names a CLR type namespace that does not decode,
    ''' or that decodes to a namespace other than this type's, or to an assembly without a name or
    ''' with a different name.
    ''' </summary>
    Private Shared Function ReferencesOnlyOwnTypes(ByVal sXML As String) As Boolean
        Dim ownType As Type = GetType(ExecutionProperties)
        Dim settings As New XmlReaderSettings()
        settings.DtdProcessing = DtdProcessing.Ignore
        settings.XmlResolver = Nothing
        settings.CheckCharacters = False
        ' DTDs are ignored and no resolver is set, so no external resource is fetched. Character
        ' checking is off so that the parse does not fail on unusual characters.
        Using reader As XmlReader = XmlReader.Create(New StringReader(sXML.TrimEnd(ChrW(0))), settings)
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element AndAlso reader.MoveToFirstAttribute() Then
                    Do
                        ' Only namespace declarations that start with the CLR type prefix and go
                        ' beyond it are checked. Other namespaces, such as the SOAP envelope ones,
                        ' pass.
                        If (reader.Prefix = "xmlns" OrElse reader.Name = "xmlns") AndAlso reader.Value.StartsWith(SoapServices.XmlNsForClrType, StringComparison.Ordinal) AndAlso reader.Value <> SoapServices.XmlNsForClrType Then
                            Dim typeNs As String = Nothing
                            Dim asmName As String = Nothing
                            If Not SoapServices.DecodeXmlNamespaceForClrTypeNamespace(reader.Value, typeNs, asmName) Then Return False
                            If typeNs <> ownType.Namespace OrElse String.IsNullOrEmpty(asmName) Then Return False
                            If New AssemblyName(asmName).Name <> ownType.Assembly.GetName().Name Then Return False
                        End If
                    Loop While reader.MoveToNextAttribute()
                End If
            End While
        End Using
        ' Also True for text that declares no CLR type namespace at all.
        Return True
    End Function

    ''' <summary>
    ''' Planned weekly with PlanifLe "lundi|jeudi" and PlanifTime "08:00|14:00" gives "Chaque
    ''' semaine le(s) lundi,jeudi à 08:00,14:00". A planned schedule needs a non-Nothing PlanifTime.
    ''' </summary>
    Public Overrides Function toString() As String
        Dim rep As String = ""
        If IsPlanif Then
            Select Case ExecPlanifType
                Case Planif_Type.Chaque_jour
                    rep = "Chaque jour"
                Case Planif_Type.Chaque_mois
                    rep = "Chaque mois"
                Case Planif_Type.Chaque_semaine
                    rep = "Chaque semaine"
                Case Planif_Type.Une_fois
                    ' ExecPlanifDay must convert with CDate, as it does after deserializing a
                    ' one-time plan.
                    rep = "Une fois le " & Format(CDate(ExecPlanifDay), "dd/MM/yyyy")
            End Select
            If ExecPlanifType = Planif_Type.Chaque_mois OrElse ExecPlanifType = Planif_Type.Chaque_semaine Then
                ' Split is called late-bound on the Object field, so PlanifLe must hold text for
                ' monthly and weekly plans.
                Dim itemCouNt As Integer = PlanifLe.Split("|").Length
                Dim itmdName As String
                rep += " le(s) "
                For _i As Integer = 0 To itemCouNt - 1
                    itmdName = PlanifLe.Split("|")(_i)
                    rep += itmdName & ","
                Next
                ' Removes the trailing comma left by the loop.
                rep = rep.Substring(0, rep.Length - 1)
            End If
            rep += " à "
            Dim len As Integer = PlanifTime.Split("|").Length
            Dim chps As String
            For _i As Integer = 0 To len - 1
                chps = PlanifTime.Split("|")(_i)
                rep += chps & ","
            Next
            rep = rep.Substring(0, rep.Length - 1)
        Else
            ' The plural is made by appending "s", so 12 with "heure" gives "Toutes les 12
            ' heures".
            rep = "Toutes les " & FreqScan.ToString & " " & Freqtype & "s"
            If Not PlanifLe Is Nothing AndAlso PlanifLe.ToString <> "" Then
                Dim itemCouNt As Integer = PlanifLe.Split("|").Length
                Dim itmdName As String
                rep += " les "
                For _i As Integer = 0 To itemCouNt - 1
                    itmdName = PlanifLe.Split("|")(_i)
                    rep += itmdName & ","
                Next
                rep = rep.Substring(0, rep.Length - 1)
            End If
            If PlanifTime <> "" Then
                Dim len As Integer = PlanifTime.Split("|").Length
                Dim secPlanif As String
                Dim hdeb, hfin As String
                rep += " de "
                For _i As Integer = 0 To len - 1
                    secPlanif = PlanifTime.Split("|")(_i)
                    hdeb = secPlanif.Split("-")(0)
                    ' Each range must contain "-", or index 1 does not exist.
                    hfin = secPlanif.Split("-")(1)

                    rep += hdeb & " à " & hfin & " et de "
                Next
                ' Removes the final " et de ", which is 7 characters. "08:00-12:00|14:00-18:00"
                ' gives " de 08:00 à 12:00 et de 14:00 à 18:00".
                rep = rep.Substring(0, rep.Length - 7)
            End If
        End If
        Return rep
    End Function

End Class
