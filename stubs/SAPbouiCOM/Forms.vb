' STAND-IN for the ERP client's UI API (SAPbouiCOM): the open forms of the client, each with its items
' and data sources (user data sources, the database tables of the client's own forms, data tables).
' Written from its callers in 002_LorriNo.
Imports System.Runtime.InteropServices
Imports MySqlConnector

Namespace SAPbouiCOM

    Public Class Forms
        Private ReadOnly _app As Application
        Friend ReadOnly List As New List(Of Form)
        ''' <summary>Forms in the order they were last brought to the front.</summary>
        Private ReadOnly _front As New List(Of Form)
        Private _number As Integer

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Friend Function NextNumber() As Integer
            Return Threading.Interlocked.Increment(_number)
        End Function

        ''' <summary>The number of open forms; the client first carries out a pending metadata refresh.</summary>
        Public ReadOnly Property Count As Integer
            Get
                _app.RefreshIfPending()
                Return List.Count
            End Get
        End Property

        ''' <summary>A form by its UniqueID, or by its position among the open forms.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Form
            Get
                SyncLock List
                    If TypeOf Index Is String Then
                        Dim f = List.Find(Function(x) x.UniqueID = CStr(Index))
                        If f Is Nothing Then Throw New COMException("Form - Invalid Form [" & CStr(Index) & "]", -1)
                        Return f
                    End If
                    If CInt(Index) < 0 OrElse CInt(Index) >= List.Count Then Throw New COMException("Form - Invalid Form index [" & CStr(Index) & "]", -1)
                    Return List(CInt(Index))
                End SyncLock
            End Get
        End Property

        ''' <summary>The visible form in front, if any.</summary>
        Public ReadOnly Property ActiveForm As Form
            Get
                SyncLock List
                    Return _front.LastOrDefault(Function(f) f.Visible)
                End SyncLock
            End Get
        End Property

        ''' <summary>The Count-th open form (from 1, in opening order) of that type.</summary>
        Public Function GetFormByTypeAndCount(FormType As String, Count As Integer) As Form
            SyncLock List
                Dim l = List.Where(Function(f) f.TypeEx = FormType).ToList()
                If Count < 1 OrElse Count > l.Count Then Throw New COMException("Form - Invalid Form [" & FormType & ", " & Count & "]", -1)
                Return l(Count - 1)
            End SyncLock
        End Function

        ''' <summary>Opens an empty form whose UniqueID and type are FormUID.</summary>
        Public Function Add(FormUID As String, Optional BorderStyle As Integer = 0, Optional Count As Integer = -1) As Form
            If List.Exists(Function(f) f.UniqueID = FormUID) Then Throw New COMException("Form - Already exists [" & FormUID & "]", -1)
            Return Open(New Form(_app, FormUID, FormUID) With {.BorderStyle = BorderStyle})
        End Function

        Friend Function Open(f As Form) As Form
            SyncLock List
                List.Add(f)
                _front.Add(f)
            End SyncLock
            Return f
        End Function

        Friend Sub ToFront(f As Form)
            SyncLock List
                If Not List.Contains(f) Then Return
                _front.Remove(f)
                _front.Add(f)
            End SyncLock
        End Sub

        Friend Sub Remove(f As Form)
            SyncLock List
                List.Remove(f)
                _front.Remove(f)
            End SyncLock
            f.Closed = True
        End Sub
    End Class

    Public Interface IForm
        ReadOnly Property Items As Items
    End Interface

    Public Class Form
        Implements IForm
        ''' <summary>The UniqueID and type of the client's main window, always open.</summary>
        Friend Const MainMenu As String = "MainMenu"
        Friend ReadOnly App As Application
        Friend Closed As Boolean
        ''' <summary>A form of the client's own (UserOpenForm): its first database data source is its table.</summary>
        Friend ClientOwn As Boolean
        Private _visible As Boolean = True
        Private ReadOnly _menus As New Dictionary(Of String, Boolean)

        Friend Sub New(app As Application, uid As String, type As String)
            Me.App = app
            UniqueID = uid
            TypeEx = type
            Items = New Items(Me)
            DataSources = New DataSources(Me)
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TypeEx As String
        Public Property Title As String = ""
        Public ReadOnly Property Items As Items Implements IForm.Items
        Public ReadOnly Property DataSources As DataSources
        Private _mode As BoFormMode = BoFormMode.fm_OK_MODE

        ''' <summary>Turning to find mode empties the record shown (its main table).</summary>
        Public Property Mode As BoFormMode
            Get
                Return _mode
            End Get
            Set(value As BoFormMode)
                _mode = value
                If value = BoFormMode.fm_FIND_MODE AndAlso MainSource IsNot Nothing Then MainSource.Clear()
            End Set
        End Property
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 400
        Public Property Height As Integer = 300
        Public Property State As BoFormStateEnum = BoFormStateEnum.fs_Restore
        Public Property BorderStyle As BoFormBorderStyle

        ''' <summary>Showing a form brings it to the front.</summary>
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                If value Then App.Forms.ToFront(Me)
            End Set
        End Property

        ''' <summary>
        ''' The body is empty in this stub, so freezing changes nothing. In the real client,
        ''' Freeze(True) stops the form from redrawing until Freeze(False) is called.
        ''' </summary>
        Public Sub Freeze(newVal As Boolean)
        End Sub

        Public Sub Resize(Width As Integer, Height As Integer)
            Me.Width = Width
            Me.Height = Height
        End Sub

        Public Sub Close()
            App.CloseForm(Me)
        End Sub

        ''' <summary>Brings the form to the front.</summary>
        Public Sub [Select]()
            If Closed Then Throw New COMException("Form - Invalid Form [" & UniqueID & "]", -1)
            Visible = True
        End Sub

        Public Sub EnableMenu(MenuUID As String, EnableFlag As Boolean)
            _menus(MenuUID) = EnableFlag
        End Sub

        ''' <summary>Find and Add are on for every form but the main window; browsing only on forms with a
        ''' main table.</summary>
        Friend Function IsMenuEnabled(uid As String) As Boolean
            If _menus.ContainsKey(uid) Then Return _menus(uid)
            If UniqueID = MainMenu Then Return False
            Return uid = "1281" OrElse uid = "1282" OrElse MainSource IsNot Nothing
        End Function

        ''' <summary>The table of a form of the client's own: its first database data source.</summary>
        Friend ReadOnly Property MainSource As DBDataSource
            Get
                Return If(ClientOwn AndAlso DataSources.DBDataSources.Count > 0, DataSources.DBDataSources.Item(0), Nothing)
            End Get
        End Property
    End Class

    Public Class DataSources
        Friend Sub New(f As Form)
            UserDataSources = New UserDataSources()
            DBDataSources = New DBDataSources()
            DataTables = New DataTables(f)
        End Sub

        Public ReadOnly Property UserDataSources As UserDataSources
        Public ReadOnly Property DBDataSources As DBDataSources
        Public ReadOnly Property DataTables As DataTables
    End Class

    ''' <summary>A named collection that finds its members by position or by (case-blind) name.</summary>
    Public MustInherit Class Named(Of T)
        Implements IEnumerable(Of T)
        Friend ReadOnly List As New List(Of T)
        Friend MustOverride Function KeyOf(x As T) As String

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Friend Function Find(name As String) As T
            Return List.Find(Function(x) String.Equals(KeyOf(x), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function Pick(index As Object, what As String) As T
            If TypeOf index Is String Then
                Dim x = Find(CStr(index))
                If x Is Nothing Then Throw New COMException(what & " - Not found [" & CStr(index) & "]", -1)
                Return x
            End If
            If CInt(index) < 0 OrElse CInt(index) >= List.Count Then Throw New COMException(what & " - Invalid index [" & CStr(index) & "]", -1)
            Return List(CInt(index))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class UserDataSources
        Inherits Named(Of UserDataSource)

        Friend Overrides Function KeyOf(x As UserDataSource) As String
            Return x.UID
        End Function

        Default Public ReadOnly Property Item(Index As Object) As UserDataSource
            Get
                Return Pick(Index, "DataSource")
            End Get
        End Property

        ''' <summary>
        ''' This stub takes no length argument, so a user data source has no size limit. The real
        ''' UserDataSources.Add also accepts a length, for example 20 for a short text.
        ''' </summary>
        Friend Function Add(uid As String, type As BoDataType) As UserDataSource
            Dim d As New UserDataSource With {.UID = uid, .DataType = type}
            List.Add(d)
            Return d
        End Function
    End Class

    ''' <summary>A value of the form, kept as text: numbers with a "." and dates as yyyyMMdd. A number
    ''' source keeps the number that the text gives ("1234.50" reads back "1234.5").</summary>
    Public Class UserDataSource
        Public Property UID As String
        Public Property DataType As BoDataType
        Private _value As String = ""

        Public Property ValueEx As String
            Get
                Return _value
            End Get
            Set(value As String)
                Dim n As Double
                Dim number = DataType >= BoDataType.dt_SHORT_NUMBER AndAlso DataType <= BoDataType.dt_PERCENT
                _value = If(number AndAlso Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n), n.ToString(Globalization.CultureInfo.InvariantCulture), value)
            End Set
        End Property

        Public Property Value As String
            Get
                Return ValueEx
            End Get
            Set(value As String)
                ValueEx = value
            End Set
        End Property
    End Class

    Public Class DBDataSources
        Inherits Named(Of DBDataSource)

        Friend Overrides Function KeyOf(x As DBDataSource) As String
            Return x.TableName
        End Function

        Default Public ReadOnly Property Item(Index As Object) As DBDataSource
            Get
                Return Pick(Index, "DBDataSource")
            End Get
        End Property

        Friend Function Add(table As String) As DBDataSource
            Dim d As New DBDataSource With {.TableName = table}
            List.Add(d)
            Return d
        End Function
    End Class

    ''' <summary>The current record of a table of the client's database shown in a form.</summary>
    Public Class DBDataSource
        Public Property TableName As String
        Private _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' In this stub the record values are Friend and are read by column name only, because just
        ''' one record is kept. The real DBDataSource has public GetValue and SetValue methods that
        ''' also take a record number, and it can hold several records.
        ''' </summary>
        Friend Function GetValue(name As String) As String
            Dim v As String = Nothing
            Return If(_values.TryGetValue(name, v), v, "")
        End Function

        Friend Sub SetValue(name As String, value As String)
            _values(name) = value
        End Sub

        Friend Sub Clear()
            _values.Clear()
        End Sub

        Private Function KeyColumn(cn As MySqlConnection) As String
            Using c As New MySqlCommand("SELECT COLUMN_NAME FROM information_schema.KEY_COLUMN_USAGE WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND CONSTRAINT_NAME = 'PRIMARY' ORDER BY ORDINAL_POSITION LIMIT 1", cn)
                c.Parameters.AddWithValue("@t", TableName)
                Dim k = c.ExecuteScalar()
                If k Is Nothing Then Throw New COMException("DBDataSource - No key in table [" & TableName & "]", -1)
                Return CStr(k)
            End Using
        End Function

        ''' <summary>Reads the record of that key; False when there is none.</summary>
        Friend Function Load(cn As MySqlConnection, key As String) As Boolean
            Using c As New MySqlCommand("SELECT * FROM `" & TableName & "` WHERE `" & KeyColumn(cn) & "` = @k", cn)
                c.Parameters.AddWithValue("@k", key)
                Using r = c.ExecuteReader()
                    If Not r.Read() Then Return False
                    _values.Clear()
                    For i = 0 To r.FieldCount - 1
                        _values(r.GetName(i)) = DataTable.ToText(r.GetValue(i))
                    Next
                    _values("@Key") = key
                    Return True
                End Using
            End Using
        End Function

        ''' <summary>The key of the first record whose columns hold those values.</summary>
        Friend Function FindKey(cn As MySqlConnection, crit As Dictionary(Of String, String)) As String
            Dim k = KeyColumn(cn)
            Dim sql = "SELECT `" & k & "` FROM `" & TableName & "` WHERE 1=1"
            Dim c As New MySqlCommand("", cn)
            For Each p In crit
                sql &= " AND `" & p.Key.Replace("`", "") & "` = @p" & c.Parameters.Count
                c.Parameters.AddWithValue("@p" & c.Parameters.Count, p.Value)
            Next
            c.CommandText = sql & " ORDER BY `" & k & "` LIMIT 1"
            Using c
                Dim v = c.ExecuteScalar()
                Return If(v Is Nothing, Nothing, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
            End Using
        End Function

        ''' <summary>The key of the first, last, next or previous record (wrapping round), Nothing when empty.</summary>
        Friend Function BrowseKey(cn As MySqlConnection, menuUID As String) As String
            Dim k = KeyColumn(cn)
            Dim cur = GetValue("@Key")
            Dim first = "SELECT MIN(`" & k & "`) FROM `" & TableName & "`", last = "SELECT MAX(`" & k & "`) FROM `" & TableName & "`"
            Dim sql As String
            Select Case If(cur = "", If(menuUID = "1289" OrElse menuUID = "1291", "1291", "1290"), menuUID)
                Case "1290" : sql = first
                Case "1291" : sql = last
                Case "1288" : sql = "SELECT COALESCE((SELECT MIN(`" & k & "`) FROM `" & TableName & "` WHERE `" & k & "` > @c), (" & first & "))"
                Case Else : sql = "SELECT COALESCE((SELECT MAX(`" & k & "`) FROM `" & TableName & "` WHERE `" & k & "` < @c), (" & last & "))"
            End Select
            Using c As New MySqlCommand(sql, cn)
                c.Parameters.AddWithValue("@c", cur)
                Dim v = c.ExecuteScalar()
                Return If(v Is Nothing OrElse v Is DBNull.Value, Nothing, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
            End Using
        End Function
    End Class

    Public Class DataTables
        Inherits Named(Of DataTable)
        Private ReadOnly _form As Form

        Friend Sub New(f As Form)
            _form = f
        End Sub

        Friend Overrides Function KeyOf(x As DataTable) As String
            Return x.UniqueID
        End Function

        Default Public ReadOnly Property Item(Index As Object) As DataTable
            Get
                Return Pick(Index, "DataTable")
            End Get
        End Property

        Friend Function Add(uid As String) As DataTable
            Dim d As New DataTable(_form.App, uid)
            List.Add(d)
            Return d
        End Function
    End Class

End Namespace
