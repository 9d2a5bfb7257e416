' STAND-IN for the ERP client's UI API (SAPbouiCOM): the batch of form actions that LoadBatchActions
' carries out (the form definitions .srf and the XML the code builds), the client's menus and the
' client's own forms. Written from its callers in 002_LorriNo. The batch it reads:
' <Application><forms><action type="add|update"><form uid=".." FormType=".." title=".." left=".." top=".."
'   width=".." height=".." BorderStyle="1 (sizable) or 0" visible="1|0">
'   <datasources>
'     <userdatasources><action type="add"><datasource uid=".." type="dt_SHORT_TEXT (BoDataType)"/></action></userdatasources>
'     <dbdatasources><action type="add"><datasource tablename=".."/></action></dbdatasources>
'     <DataTables><DataTable Uid=".."><Query>SELECT ..</Query></DataTable> (or Columns/Rows as DataTable's XML)</DataTables>
'   </datasources>
'   <items><action type="add|update"><item uid=".." type="it_EDIT (BoFormItemTypes)" enabled="1|0" visible="1|0" DisplayDesc="1|0">
'     <specific caption=".." ValOn=".." ValOff=".." SelectionMode="ms_Single" DataTable="DT uid" CollapseLevel="0">
'       <databind databound="1" table="(empty: a user data source)" alias=".."/>
'       <ValidValues><action type="add"><ValidValue value=".." description=".."/></action></ValidValues>
'       <columns><action type="add"><column uid=".."/></action></columns>   (matrix)
'     </specific></item></action></items>
' </form></action></forms></Application>
' Enum values are written by name or by the stand-in's numbers (Enums.vb).
Imports System.Runtime.InteropServices
Imports System.Xml
Imports MySqlConnector

Namespace SAPbouiCOM

    Friend Module BatchLoader

        Friend Function ParseEnum(Of T As Structure)(s As String) As T
            Dim n As Integer
            If Integer.TryParse(s, n) Then Return CType([Enum].ToObject(GetType(T), n), T)
            Return CType([Enum].Parse(GetType(T), s, True), T)
        End Function

        ''' <summary>Carries out the batch; returns the errors of the actions that failed.</summary>
        Friend Function Run(app As Application, xml As String) As List(Of String)
            Dim errs As New List(Of String)
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            Try
                doc.LoadXml(xml)
            Catch ex As XmlException
                Throw New COMException("Batch - Invalid XML: " & ex.Message, -1)
            End Try
            For Each act As XmlElement In doc.SelectNodes("/Application/forms/action")
                For Each fx As XmlElement In act.SelectNodes("form")
                    Try
                        Select Case act.GetAttribute("type").ToLowerInvariant()
                            Case "add" : AddForm(app, fx, errs)
                            Case "update"
                                Dim f = app.Forms.Item(fx.GetAttribute("uid"))
                                FormAttributes(f, fx)
                                ItemsOf(f, fx, errs)
                                If fx.HasAttribute("visible") Then f.Visible = fx.GetAttribute("visible") <> "0"
                            Case Else : Throw New COMException("Batch - Unknown action [" & act.GetAttribute("type") & "]", -1)
                        End Select
                    Catch ex As Exception
                        errs.Add(ex.Message)
                    End Try
                Next
            Next
            Return errs
        End Function

        Private Sub AddForm(app As Application, fx As XmlElement, errs As List(Of String))
            Dim uid = fx.GetAttribute("uid")
            If uid = "" Then Throw New COMException("Form - No uid", -1)
            If app.Forms.List.Exists(Function(x) x.UniqueID = uid) Then Throw New COMException("Form - Already exists [" & uid & "]", -1)
            Dim f As New Form(app, uid, fx.GetAttribute("FormType"))
            FormAttributes(f, fx)
            For Each d As XmlElement In fx.SelectNodes("datasources/userdatasources/action/datasource")
                f.DataSources.UserDataSources.Add(d.GetAttribute("uid"), ParseEnum(Of BoDataType)(d.GetAttribute("type")))
            Next
            For Each d As XmlElement In fx.SelectNodes("datasources/dbdatasources/action/datasource")
                f.DataSources.DBDataSources.Add(d.GetAttribute("tablename"))
            Next
            For Each d As XmlElement In fx.SelectNodes("datasources/DataTables/DataTable")
                Dim dt = f.DataSources.DataTables.Add(d.GetAttribute("Uid"))
                If d.SelectSingleNode("Query") IsNot Nothing Then
                    dt.ExecuteQuery(d.SelectSingleNode("Query").InnerText)
                ElseIf d.SelectSingleNode("Columns") IsNot Nothing Then
                    dt.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, d.OuterXml)
                End If
            Next
            ItemsOf(f, fx, errs)
            app.Forms.Open(f)
            f.Visible = fx.GetAttribute("visible") <> "0"
        End Sub

        Private Sub FormAttributes(f As Form, fx As XmlElement)
            If fx.HasAttribute("title") Then f.Title = fx.GetAttribute("title")
            If fx.HasAttribute("left") Then f.Left = CInt(Val(fx.GetAttribute("left")))
            If fx.HasAttribute("top") Then f.Top = CInt(Val(fx.GetAttribute("top")))
            If fx.HasAttribute("width") Then f.Width = CInt(Val(fx.GetAttribute("width")))
            If fx.HasAttribute("height") Then f.Height = CInt(Val(fx.GetAttribute("height")))
            If fx.HasAttribute("BorderStyle") Then f.BorderStyle = CInt(Val(fx.GetAttribute("BorderStyle")))
        End Sub

        Private Sub ItemsOf(f As Form, fx As XmlElement, errs As List(Of String))
            For Each act As XmlElement In fx.SelectNodes("items/action")
                For Each ix As XmlElement In act.SelectNodes("item")
                    Try
                        Dim it = If(act.GetAttribute("type").ToLowerInvariant() = "add",
                                    f.Items.Add(ix.GetAttribute("uid"), ParseEnum(Of BoFormItemTypes)(ix.GetAttribute("type"))),
                                    f.Items.Item(ix.GetAttribute("uid")))
                        ItemOf(f, it, ix)
                    Catch ex As Exception
                        errs.Add(ex.Message)
                    End Try
                Next
            Next
        End Sub

        Private Sub ItemOf(f As Form, it As Item, ix As XmlElement)
            If ix.HasAttribute("enabled") Then it.Enabled = ix.GetAttribute("enabled") <> "0"
            If ix.HasAttribute("visible") Then it.Visible = ix.GetAttribute("visible") <> "0"
            If ix.HasAttribute("DisplayDesc") Then it.DisplayDesc = ix.GetAttribute("DisplayDesc") <> "0"
            Dim db = CType(If(ix.SelectSingleNode("specific/databind"), ix.SelectSingleNode("databind")), XmlElement)
            If db IsNot Nothing AndAlso db.GetAttribute("databound") <> "0" Then
                Dim table = db.GetAttribute("table"), [alias] = db.GetAttribute("alias")
                Dim source As Object = If(table = "", CObj(f.DataSources.UserDataSources.Item([alias])), f.DataSources.DBDataSources.Item(table))
                it.Bind.TableName = table
                it.Bind.Alias = [alias]
            End If
            Dim sp = CType(ix.SelectSingleNode("specific"), XmlElement)
            If sp Is Nothing Then Return
            Dim s As Object = it.Specific
            ' A caption from the batch is applied only to static texts and buttons in this stub.
            ' In the real client, check boxes and option buttons also take a caption.
            If sp.HasAttribute("caption") AndAlso (TypeOf s Is StaticText OrElse TypeOf s Is Button) Then s.Caption = sp.GetAttribute("caption")
            If TypeOf s Is CheckBox Then
                If sp.HasAttribute("ValOn") Then CType(s, CheckBox).ValOn = sp.GetAttribute("ValOn")
                If sp.HasAttribute("ValOff") Then CType(s, CheckBox).ValOff = sp.GetAttribute("ValOff")
            ElseIf TypeOf s Is OptionBtn Then
                If sp.HasAttribute("ValOn") Then CType(s, OptionBtn).ValOn = sp.GetAttribute("ValOn")
                If sp.HasAttribute("ValOff") Then CType(s, OptionBtn).ValOff = sp.GetAttribute("ValOff")
            End If
            If TypeOf s Is Grid Then
                Dim g As Grid = s
                If sp.HasAttribute("DataTable") Then g.Bind(f.DataSources.DataTables.Item(sp.GetAttribute("DataTable")))
                If sp.HasAttribute("SelectionMode") Then g.SelectionMode = ParseEnum(Of BoMatrixSelect)(sp.GetAttribute("SelectionMode"))
                If sp.HasAttribute("CollapseLevel") Then g.CollapseLevel = CInt(sp.GetAttribute("CollapseLevel"))
            End If
            For Each act As XmlElement In sp.SelectNodes("ValidValues/action")
                For Each v As XmlElement In act.SelectNodes("ValidValue")
                    If act.GetAttribute("type").ToLowerInvariant() = "add" Then
                        s.ValidValues.Add(v.GetAttribute("value"), v.GetAttribute("description"))
                    Else
                        s.ValidValues.Remove(v.GetAttribute("value"), BoSearchKey.psk_ByValue)
                    End If
                Next
            Next
            For Each c As XmlElement In sp.SelectNodes("columns/action/column")
                CType(s, Matrix).Columns.Add(c.GetAttribute("uid"))
            Next
        End Sub
    End Module

    ''' <summary>The client's own forms that the user can open (UserOpenForm), as batches.</summary>
    Friend Module ClientForms
        ''' <summary>
        ''' Only the sales quotation (149) has a definition here, with four items. Any other form
        ''' type gives Nothing, while the real client can open any of its own forms.
        ''' </summary>
        Friend Function Definition(formType As String, uid As String, desk As Desktop) As String
            Select Case formType
                Case "149" ' sales quotation
                    Return "<Application><forms><action type=""add""><form uid=""" & uid & """ FormType=""149"" title=""Offre de vente"" " &
                        "left=""" & (desk.Width - 800) \ 2 & """ top=""" & (desk.Height - 600) \ 2 & """ width=""800"" height=""600"" BorderStyle=""1"" visible=""1"">" &
                        "<datasources><dbdatasources><action type=""add""><datasource tablename=""OQUT""/></action></dbdatasources></datasources>" &
                        "<items><action type=""add"">" &
                        "<item uid=""1"" type=""it_BUTTON""><specific caption=""OK""/></item>" &
                        "<item uid=""2"" type=""it_BUTTON""><specific caption=""Annuler""/></item>" &
                        "<item uid=""8"" type=""it_EDIT""><specific><databind databound=""1"" table=""OQUT"" alias=""DocNum""/></specific></item>" &
                        "<item uid=""88"" type=""it_COMBO_BOX""><specific><databind databound=""1"" table=""OQUT"" alias=""Series""/></specific></item>" &
                        "</action></items></form></action></forms></Application>"
            End Select
            Return Nothing
        End Function
    End Module

    Public Class Menus
        Private ReadOnly _list As Func(Of List(Of MenuItem))

        Friend Sub New(list As Func(Of List(Of MenuItem)))
            _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list().Count
            End Get
        End Property

        ''' <summary>A menu by position among these, or by UID anywhere below them.</summary>
        Default Public ReadOnly Property Item(Index As Object) As MenuItem
            Get
                If TypeOf Index Is String Then
                    Dim m = Find(CStr(Index))
                    If m Is Nothing Then Throw New COMException("Menu - Not found [" & CStr(Index) & "]", -1)
                    Return m
                End If
                Dim l = _list()
                If CInt(Index) < 0 OrElse CInt(Index) >= l.Count Then Throw New COMException("Menu - Invalid index [" & CStr(Index) & "]", -1)
                Return l(CInt(Index))
            End Get
        End Property

        Friend Function Find(uid As String) As MenuItem
            For Each m In _list()
                If m.UID = uid Then Return m
                Dim s = m.SubMenus?.Find(uid)
                If s IsNot Nothing Then Return s
            Next
            Return Nothing
        End Function
    End Class

    Public Class MenuItem
        Private ReadOnly _app As Application
        Private ReadOnly _subs As Func(Of List(Of MenuItem))
        ''' <summary>The SQL of a user query menu.</summary>
        Friend Query As String

        Friend Sub New(app As Application, uid As String, text As String, Optional subs As Func(Of List(Of MenuItem)) = Nothing)
            _app = app
            Me.UID = uid
            [String] = text
            _subs = subs
        End Sub

        Public ReadOnly Property UID As String
        Public Property [String] As String

        ''' <summary>The menus under this one, Nothing for a menu that opens something.</summary>
        Public ReadOnly Property SubMenus As Menus
            Get
                Return If(_subs Is Nothing, Nothing, New Menus(_subs))
            End Get
        End Property

        Public Sub Activate()
            _app.ActivateMenuItem(UID)
        End Sub
    End Class

    ''' <summary>The client's menus: data (1281 find, 1282 add, 1288-1291 browse) and the user queries
    ''' (53248), one menu per query category of OQCN holding one per query of OUQR.</summary>
    Friend Module ClientMenus
        Private ReadOnly DataMenus As String() = {"1281", "1282", "1288", "1289", "1290", "1291"}

        Friend Function Build(app As Application) As Menus
            ' The Data menu in this stub holds only find, add and the four browse entries. The
            ' real client's Data menu has more entries, such as duplicate and the row commands.
            Dim data = New List(Of MenuItem) From {
                New MenuItem(app, "1281", "Rechercher"), New MenuItem(app, "1282", "Créer"),
                New MenuItem(app, "1288", "Enregistrement suivant"), New MenuItem(app, "1289", "Enregistrement précédent"),
                New MenuItem(app, "1290", "Premier enregistrement"), New MenuItem(app, "1291", "Dernier enregistrement")}
            Dim top = New List(Of MenuItem) From {
                New MenuItem(app, "1280", "Données", Function() data),
                New MenuItem(app, "53248", "Requêtes utilisateur", Function() Categories(app))}
            Return New Menus(Function() top)
        End Function

        Private Function Categories(app As Application) As List(Of MenuItem)
            Dim l As New List(Of MenuItem)
            For Each r In Rows(app, "SELECT CategoryId, CatName FROM OQCN ORDER BY CategoryId")
                Dim id = r(0)
                l.Add(New MenuItem(app, "53248." & id, r(1), Function() Queries(app, id)))
            Next
            Return l
        End Function

        Private Function Queries(app As Application, category As String) As List(Of MenuItem)
            Dim l As New List(Of MenuItem)
            For Each r In Rows(app, "SELECT IntrnalKey, QName, QString FROM OUQR WHERE QCategory = @p ORDER BY IntrnalKey", category)
                l.Add(New MenuItem(app, "53248." & category & "." & r(0), r(1)) With {.Query = r(2)})
            Next
            Return l
        End Function

        Private Function Rows(app As Application, sql As String, Optional p As String = Nothing) As List(Of String())
            Dim l As New List(Of String())
            Try
                Using c As New MySqlCommand(sql, app.Company.GetDICompany().StandInConnection)
                    c.Parameters.AddWithValue("@p", p)
                    Using r = c.ExecuteReader()
                        While r.Read()
                            l.Add(Enumerable.Range(0, r.FieldCount).Select(Function(i) DataTable.ToText(r.GetValue(i))).ToArray())
                        End While
                    End Using
                End Using
            Catch ex As MySqlException
                ' no query tables in this company: no user query menus
            End Try
            Return l
        End Function

        Friend Function IsDataMenu(uid As String) As Boolean
            Return DataMenus.Contains(uid)
        End Function

        ''' <summary>The client's action for a chosen menu, on the active form.</summary>
        Friend Sub DoAction(app As Application, m As MenuItem, f As Form)
            Select Case m.UID
                Case "1281", "1282"
                    f.Mode = If(m.UID = "1281", BoFormMode.fm_FIND_MODE, BoFormMode.fm_ADD_MODE)
                    If f.MainSource IsNot Nothing Then f.MainSource.Clear()
                Case "1288", "1289", "1290", "1291"
                    If f.MainSource Is Nothing Then Return
                    Dim key = f.MainSource.BrowseKey(app.Company.GetDICompany().StandInConnection, m.UID)
                    If key IsNot Nothing Then app.LoadRecord(f, key)
                Case Else
                    If m.Query Is Nothing Then Return
                    Dim q As New Form(app, "F_" & app.Forms.NextNumber(), "UserQuery") With {.Title = m.String}
                    Dim g As Grid = q.Items.Add("grid", BoFormItemTypes.it_GRID).Specific
                    g.DataTable.ExecuteQuery(m.Query)
                    app.Forms.Open(q)
            End Select
        End Sub
    End Module

End Namespace
