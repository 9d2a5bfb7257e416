' STAND-IN for the ERP client's UI API (SAPbouiCOM): the client itself, running inside the add-on's
' process. SboGuiApi hands out the one running client (Application). Its company is the data API
' stand-in's, logged on with MariaDbBridge's settings (SBO_DB_SERVER, SBO_COMPANY_DB, SBO_USER); the
' connection string is taken as given and never decoded. Status bar texts and message boxes go to
' standard output; a message box answers its default button.
' Members marked STAND-IN ONLY play the user's part (open a form, set a value, press an item, choose
' a menu, load a document); each raises the client's events before and after (BeforeAction True then
' False) and a BubbleEvent set to False in a "before" handler stops the action.
' Written from its callers in 002_LorriNo.
Imports System.Runtime.InteropServices
Imports MySqlConnector

Namespace SAPbouiCOM

    Public Class SboGuiApi
        Private _connected As Boolean

        ''' <summary>Attaches to the running client. The connection string is passed on as it is.</summary>
        Public Sub Connect(connectionString As String)
            If String.IsNullOrEmpty(connectionString) Then Throw New COMException("Connection - No connection string was given", -7201)
            _connected = True
        End Sub

        Public Function GetApplication(Optional index As Integer = -1) As Application
            If Not _connected Then Throw New COMException("Connection - Not connected to the client", -7200)
            Return Application.Running
        End Function
    End Class

    Public Class SboGuiApiClass
        Inherits SboGuiApi
    End Class

    Public Class Application
        ''' <summary>The one client of this process.</summary>
        Friend Shared ReadOnly Running As New Application()

        Public Event ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Public ReadOnly Property Forms As New Forms(Me)
        Public ReadOnly Property Menus As Menus
        Public ReadOnly Property StatusBar As New StatusBar()
        Public ReadOnly Property Desktop As New Desktop()
        Public ReadOnly Property Company As New Company()

        ''' <summary>STAND-IN ONLY: the row (from 0) the user picks in a formatted search's list.</summary>
        Public Property UserPickerRow As Integer = 0

        Private _filters As EventFilters
        Private _batchErrors As New List(Of String)
        Private _autoRefresh As Boolean = True
        Private _metadataMark As String
        Private _refreshPending As Boolean

        Private Sub New()
            Menus = ClientMenus.Build(Me)
            Forms.Open(New Form(Me, Form.MainMenu, Form.MainMenu) With {.Title = "Menu principal"})
        End Sub

#Region "Messages"
        Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok", Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
            Console.WriteLine("[message box] " & Text)
            Return DefaultBtn
        End Function

        Public Sub SetStatusBarMessage(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional IsError As Boolean = True)
            StatusBar.SetText(Text, Seconds, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_Success))
        End Sub
#End Region

#Region "Batches and filters"
        ''' <summary>Carries out a batch of form actions (XML, see BatchLoader); errors go to GetLastBatchResults.</summary>
        Public Sub LoadBatchActions(XmlStr As String)
            RefreshIfPending()
            _batchErrors = BatchLoader.Run(Me, XmlStr)
        End Sub

        Public Function GetLastBatchResults() As String
            Dim s As New Text.StringBuilder("<result><errors>")
            For Each e In _batchErrors
                s.Append("<error code=""-1"" descr=""" & Security.SecurityElement.Escape(e) & """/>")
            Next
            Return If(_batchErrors.Count = 0, "<result><errors/></result>", s.Append("</errors></result>").ToString())
        End Function

        Public Function GetFilter() As EventFilters
            If _filters Is Nothing Then _filters = New EventFilters()
            Return _filters
        End Function

        Public Sub SetFilter(Optional filters As EventFilters = Nothing)
            _filters = filters
        End Sub

        ''' <summary>With filters set, only the event types (and form types) they name reach the handlers.</summary>
        Private Function Passes(type As BoEventTypes, formType As String) As Boolean
            If _filters Is Nothing OrElse _filters.Count = 0 Then Return True
            Return _filters.List.Any(Function(f) (f.EventType = type OrElse f.EventType = BoEventTypes.et_ALL_EVENTS) AndAlso
                                                 (f.FormTypes.Count = 0 OrElse f.FormTypes.Contains(formType)))
        End Function

        ''' <summary>Turned back on after the data API changed user tables, fields or keys, the client
        ''' has to reload them; it does so when the add-on next polls its forms or opens one (see
        ''' RefreshIfPending): it asks to close every window (answered by the default, yes) and closes them.</summary>
        Public Property MetadataAutoRefresh As Boolean
            Get
                Return _autoRefresh
            End Get
            Set(value As Boolean)
                If value AndAlso Not _autoRefresh AndAlso MetadataMark() <> _metadataMark Then _refreshPending = True
                If Not value AndAlso _autoRefresh Then _metadataMark = MetadataMark()
                _autoRefresh = value
            End Set
        End Property

        Friend Sub RefreshIfPending()
            If Not _refreshPending Then Return
            _refreshPending = False
            MessageBox("Les données utilisateur ont changé. Fermer toutes les fenêtres ?", 1, "Oui", "Non")
            For Each f In Forms.List.ToArray()
                If f.UniqueID <> Form.MainMenu AndAlso Not f.Closed Then CloseForm(f)
            Next
        End Sub

        Private Function MetadataMark() As String
            Try
                Using c As New MySqlCommand("CHECKSUM TABLE OUTB, CUFD, UFD1, OUKD, UKD1", Company.GetDICompany().StandInConnection), r = c.ExecuteReader()
                    Dim s = ""
                    While r.Read()
                        s &= Convert.ToString(r.GetValue(1)) & ";"
                    End While
                    Return s
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function
#End Region

#Region "Events"
        ''' <summary>Raises an item event; True unless a "before" handler set BubbleEvent to False.</summary>
        Friend Function RaiseItem(f As Form, type As BoEventTypes, before As Boolean, Optional itemUID As String = "", Optional row As Integer = -1, Optional modifiers As BoModifiersEnum = BoModifiersEnum.mt_None) As Boolean
            If Not Passes(type, f.TypeEx) Then Return True
            Dim e As New SAPbouiCOM.ItemEvent With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .EventType = type, .BeforeAction = before,
                .ItemUID = itemUID, .Row = row, .Modifiers = modifiers}
            Dim bubble = True
            RaiseEvent ItemEvent(f.UniqueID, e, bubble)
            Return bubble OrElse Not before
        End Function

        ''' <summary>Raises the "before" event, does the action unless stopped, then raises the "after" event.</summary>
        Friend Function Act(f As Form, type As BoEventTypes, action As Action, Optional itemUID As String = "", Optional row As Integer = -1, Optional modifiers As BoModifiersEnum = BoModifiersEnum.mt_None) As Boolean
            If Not RaiseItem(f, type, True, itemUID, row, modifiers) Then Return False
            If f.Closed Then Return False
            If action IsNot Nothing Then action()
            If Not f.Closed Then RaiseItem(f, type, False, itemUID, row, modifiers)
            Return True
        End Function

        Private Function RaiseData(f As Form, before As Boolean) As Boolean
            If Not Passes(BoEventTypes.et_FORM_DATA_LOAD, f.TypeEx) Then Return True
            Dim e As New BusinessObjectInfo With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .EventType = BoEventTypes.et_FORM_DATA_LOAD, .BeforeAction = before}
            Dim bubble = True
            RaiseEvent FormDataEvent(e, bubble)
            Return bubble OrElse Not before
        End Function

        Private Function RaiseMenu(uid As String, before As Boolean) As Boolean
            Dim e As New SAPbouiCOM.MenuEvent With {.MenuUID = uid, .BeforeAction = before}
            Dim bubble = True
            RaiseEvent MenuEvent(e, bubble)
            Return bubble OrElse Not before
        End Function
#End Region

#Region "The client's own actions"
        ''' <summary>Chooses a menu: MenuEvent before, the client's action, MenuEvent after.</summary>
        Public Sub ActivateMenuItem(MenuUID As String)
            Dim m = Menus.Find(MenuUID)
            If m Is Nothing Then Throw New COMException("Menu - Not found [" & MenuUID & "]", -1)
            Dim f = Forms.ActiveForm
            If ClientMenus.IsDataMenu(MenuUID) AndAlso (f Is Nothing OrElse Not f.IsMenuEnabled(MenuUID)) Then
                Throw New COMException("Menu - Not enabled [" & MenuUID & "]", -1)
            End If
            If Not RaiseMenu(MenuUID, True) Then Return
            ClientMenus.DoAction(Me, m, f)
            RaiseMenu(MenuUID, False)
        End Sub

        ''' <summary>Closes a form: FORM_CLOSE then FORM_UNLOAD, each before and after.</summary>
        Friend Function CloseForm(f As Form) As Boolean
            If f.Closed Then Throw New COMException("Form - Invalid Form [" & f.UniqueID & "]", -1)
            If Not RaiseItem(f, BoEventTypes.et_FORM_CLOSE, True) OrElse f.Closed Then Return False
            RaiseItem(f, BoEventTypes.et_FORM_CLOSE, False)
            If Not RaiseItem(f, BoEventTypes.et_FORM_UNLOAD, True) OrElse f.Closed Then Return False
            Forms.Remove(f)
            RaiseItem(f, BoEventTypes.et_FORM_UNLOAD, False)
            Return True
        End Function

        ''' <summary>Loads the record of key into a form with a main table: FormDataEvent before and after.</summary>
        Friend Function LoadRecord(f As Form, key As String) As Boolean
            Dim ds = f.MainSource
            If ds Is Nothing Then Throw New COMException("Form - No business object in form [" & f.UniqueID & "]", -1)
            If Not RaiseData(f, True) Then Return False
            If Not ds.Load(Company.GetDICompany().StandInConnection, key) Then Throw New COMException("Form - No matching record [" & key & "]", -1)
            f.Mode = BoFormMode.fm_OK_MODE
            RaiseData(f, False)
            Return True
        End Function

        ''' <summary>Item "1" in find mode: the first record whose columns match the filled bound items.</summary>
        Friend Sub Find(f As Form)
            Dim ds = f.MainSource
            If ds Is Nothing Then Return
            Dim crit As New Dictionary(Of String, String)
            For Each it In f.Items.List
                If it.Bind IsNot Nothing AndAlso String.Equals(it.Bind.TableName, ds.TableName, StringComparison.OrdinalIgnoreCase) AndAlso it.GetValue() <> "" Then
                    crit(it.Bind.Alias) = it.GetValue()
                End If
            Next
            Dim key = ds.FindKey(Company.GetDICompany().StandInConnection, crit)
            If key Is Nothing Then
                StatusBar.SetText("Aucun enregistrement correspondant", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Else
                LoadRecord(f, key)
            End If
        End Sub
#End Region

#Region "STAND-IN ONLY: the user's part"
        ''' <summary>STAND-IN ONLY: the user opens a form of one of the client's own types (149: sales
        ''' quotation). FORM_LOAD before and after; the form opens in add mode.</summary>
        Public Function UserOpenForm(FormType As String) As Form
            RefreshIfPending()
            Dim uid = "F_" & Forms.NextNumber().ToString()
            Dim def = ClientForms.Definition(FormType, uid, Desktop)
            If def Is Nothing Then Throw New ArgumentException("The client has no form of type " & FormType)
            Dim errs = BatchLoader.Run(Me, def)
            If errs.Count > 0 Then Throw New InvalidOperationException(String.Join("; ", errs))
            Dim f = Forms.Item(uid)
            f.ClientOwn = True
            f.Mode = BoFormMode.fm_ADD_MODE
            If Not RaiseItem(f, BoEventTypes.et_FORM_LOAD, True) Then
                Forms.Remove(f)
                Return Nothing
            End If
            RaiseItem(f, BoEventTypes.et_FORM_LOAD, False)
            Return f
        End Function

        ''' <summary>STAND-IN ONLY: the user types a value in an edit text (et_VALIDATE), picks a value of
        ''' a combo box (et_COMBO_SELECT), or fills a cell of a grid or matrix (ColUID and Row, et_VALIDATE).
        ''' A "before" handler that sets BubbleEvent to False puts the old value back.</summary>
        Public Sub UserSetValue(FormUID As String, ItemUID As String, Value As String, Optional ColUID As String = "", Optional Row As Integer = -1)
            Dim f = Forms.Item(FormUID)
            Dim it = f.Items.Item(ItemUID)
            If Not it.Enabled OrElse Not it.Visible Then Throw New COMException("Item - Can't set value on item [" & ItemUID & "]", -1)
            Dim getter As Func(Of String), setter As Action(Of String)
            Dim type = BoEventTypes.et_VALIDATE
            Select Case it.Type
                Case BoFormItemTypes.it_EDIT
                    getter = Function() it.GetValue()
                    setter = Sub(v) it.SetValue(v)
                Case BoFormItemTypes.it_COMBO_BOX
                    Dim cb As ComboBox = it.Specific
                    getter = Function() it.GetValue()
                    setter = Sub(v) If v = "" Then it.SetValue(v) Else cb.Select(v, BoSearchKey.psk_ByValue)
                    type = BoEventTypes.et_COMBO_SELECT
                Case BoFormItemTypes.it_GRID
                    Dim g As Grid = it.Specific
                    If Not g.Columns.Item(ColUID).Editable Then Throw New COMException("Grid - Column is not editable [" & ColUID & "]", -1)
                    getter = Function() DataTable.ToText(g.DataTable.GetValue(ColUID, g.GetDataTableRowIndex(Row)))
                    setter = Sub(v) g.DataTable.SetValue(ColUID, g.GetDataTableRowIndex(Row), v)
                Case BoFormItemTypes.it_MATRIX
                    Dim m As Matrix = it.Specific
                    getter = Function() m.Columns.Item(ColUID).Cells.Item(Row).Specific.Value
                    setter = Sub(v) m.Columns.Item(ColUID).Cells.Item(Row).Specific.Value = v
                Case Else
                    Throw New ArgumentException("Press item " & ItemUID & " instead: it takes no typed value")
            End Select
            Dim old = getter()
            setter(Value)
            If Not RaiseItem(f, type, True, ItemUID, Row) Then
                setter(old)
                Return
            End If
            If f.Mode = BoFormMode.fm_OK_MODE Then f.Mode = BoFormMode.fm_UPDATE_MODE
            If Not f.Closed Then RaiseItem(f, type, False, ItemUID, Row)
        End Sub

        ''' <summary>STAND-IN ONLY: the user clicks an item (et_CLICK; on a grid, Row is the row clicked
        ''' and Modifiers the keys held) and, for buttons, check boxes and option buttons, presses it
        ''' (et_ITEM_PRESSED).</summary>
        Public Sub UserPress(FormUID As String, ItemUID As String, Optional Row As Integer = -1, Optional Modifiers As BoModifiersEnum = BoModifiersEnum.mt_None)
            Forms.Item(FormUID).Items.Item(ItemUID).Press(Row, Modifiers)
        End Sub

        ''' <summary>STAND-IN ONLY: the user chooses a menu (same as ActivateMenuItem).</summary>
        Public Sub UserChooseMenu(MenuUID As String)
            ActivateMenuItem(MenuUID)
        End Sub

        ''' <summary>STAND-IN ONLY: the user loads the record of that key (DocEntry for a document) into a
        ''' form of the client's own (FormDataEvent et_FORM_DATA_LOAD before and after).</summary>
        Public Sub UserLoadDocument(FormUID As String, Key As String)
            LoadRecord(Forms.Item(FormUID), Key)
        End Sub

        ''' <summary>STAND-IN ONLY: the user closes a form (same as Form.Close).</summary>
        Public Sub UserCloseForm(FormUID As String)
            CloseForm(Forms.Item(FormUID))
        End Sub
#End Region
    End Class

    ''' <summary>The client's company, as the UI API shows it.</summary>
    Public Class Company
        Private _di As SAPbobsCOM.Company

        ''' <summary>The data API company of the client's session, connected.</summary>
        Public Function GetDICompany() As SAPbobsCOM.Company
            Dim server = MariaDbBridge.Db.DefaultServer, db = MariaDbBridge.Db.DefaultCompanyDB, user = MariaDbBridge.Db.DefaultUserName
            If _di Is Nothing OrElse Not _di.Connected OrElse _di.Server <> server OrElse _di.CompanyDB <> db OrElse _di.UserName <> user Then
                Dim c As New SAPbobsCOM.Company With {.Server = server, .CompanyDB = db, .UserName = user}
                If c.Connect() <> 0 Then Throw New COMException(c.GetLastErrorDescription(), c.GetLastErrorCode())
                _di = c
            End If
            Return _di
        End Function

        Public ReadOnly Property ServerName As String
            Get
                Return MariaDbBridge.Db.DefaultServer
            End Get
        End Property

        ''' <summary>The installation number kept in the company's CINF.</summary>
        Public ReadOnly Property InstallationId As String
            Get
                Using c As New MySqlCommand("SELECT InstallNo FROM CINF", GetDICompany().StandInConnection)
                    Return Convert.ToString(c.ExecuteScalar())
                End Using
            End Get
        End Property

        ''' <summary>The login context of the client's session for a data API company that gave this cookie:
        ''' "Cookie=...;Server=...;CompanyDB=...;UserName=..." (for Company.SetSboLoginContext).</summary>
        Public Function GetConnectionContext(cookie As String) As String
            Dim b As New Data.Common.DbConnectionStringBuilder()
            b("Cookie") = cookie
            b("Server") = MariaDbBridge.Db.DefaultServer
            b("CompanyDB") = MariaDbBridge.Db.DefaultCompanyDB
            b("UserName") = MariaDbBridge.Db.DefaultUserName
            Return b.ConnectionString
        End Function
    End Class

    Public Class StatusBar
        Public Sub SetText(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            Console.WriteLine("[status bar " & Type.ToString() & "] " & Text)
        End Sub

        Public Function CreateProgressBar(Text As String, Maximum As Integer, Stoppable As Boolean) As ProgressBar
            Console.WriteLine("[progress bar] " & Text)
            Return New ProgressBar()
        End Function
    End Class

    Public Class ProgressBar
        Public Property Value As Integer

        Public Sub [Stop]()
        End Sub
    End Class

    ''' <summary>The client's main window.</summary>
    Public Class Desktop
        Public ReadOnly Property Width As Integer = 1600
        Public ReadOnly Property Height As Integer = 900
    End Class

    Public Class EventFilters
        Friend ReadOnly List As New List(Of EventFilter)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Add(EventType As BoEventTypes) As EventFilter
            Dim f As New EventFilter With {.EventType = EventType}
            List.Add(f)
            Return f
        End Function
    End Class

    Public Class EventFilter
        Friend EventType As BoEventTypes
        Friend ReadOnly FormTypes As New List(Of String)

        Public Sub AddEx(FormType As String)
            FormTypes.Add(FormType)
        End Sub
    End Class

    Public Class ItemEvent
        Public Property FormUID As String
        Public Property FormTypeEx As String
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
        Public Property ItemUID As String
        Public Property ColUID As String = ""
        Public Property Row As Integer
        Public Property Modifiers As BoModifiersEnum
    End Class

    Public Class MenuEvent
        Public Property MenuUID As String
        Public Property BeforeAction As Boolean
    End Class

    Public Class BusinessObjectInfo
        Public Property FormUID As String
        Public Property FormTypeEx As String
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
    End Class

End Namespace
