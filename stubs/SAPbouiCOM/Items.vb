' STAND-IN for the ERP client's UI API (SAPbouiCOM): the items of a form and what each kind holds
' (edit text, static text, button, check box, combo box with its valid values, option button, button
' combo, matrix). An item bound to a data source (DataBind) shows and keeps that source's value.
' Written from its callers in 002_LorriNo.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace SAPbouiCOM

    Public Class Items
        Inherits Named(Of Item)
        Private ReadOnly _form As Form

        Friend Sub New(f As Form)
            _form = f
        End Sub

        Friend Overrides Function KeyOf(x As Item) As String
            Return x.UniqueID
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Item
            Get
                Return Pick(Index, "Item")
            End Get
        End Property

        Friend Function Add(uid As String, type As BoFormItemTypes) As Item
            If Find(uid) IsNot Nothing Then Throw New COMException("Item - Already exists [" & uid & "]", -1)
            Dim it As New Item(_form, uid, type)
            List.Add(it)
            Return it
        End Function
    End Class

    Public Interface IItem
        ReadOnly Property Specific As Object
    End Interface

    Public Class Item
        Implements IItem
        Friend ReadOnly Form As Form
        ''' <summary>The data source the item shows (Alias empty: none, the item keeps its own value).</summary>
        Friend ReadOnly Bind As New DataBind()
        Private _own As String = ""

        Friend Sub New(f As Form, uid As String, type As BoFormItemTypes)
            Form = f
            UniqueID = uid
            Me.Type = type
            Select Case type
                Case BoFormItemTypes.it_EDIT : Specific = New EditText(Me, AddressOf GetValue, AddressOf SetValue, Bind)
                Case BoFormItemTypes.it_STATIC : Specific = New StaticText()
                Case BoFormItemTypes.it_BUTTON : Specific = New Button()
                Case BoFormItemTypes.it_CHECK_BOX : Specific = New CheckBox(Me)
                Case BoFormItemTypes.it_COMBO_BOX : Specific = New ComboBox(Me)
                Case BoFormItemTypes.it_OPTION_BUTTON : Specific = New OptionBtn(Me)
                Case BoFormItemTypes.it_BUTTON_COMBO : Specific = New ButtonCombo()
                Case BoFormItemTypes.it_MATRIX : Specific = New Matrix()
                Case BoFormItemTypes.it_GRID : Specific = New Grid(f, uid)
                Case Else : Throw New COMException("Item - Unknown item type [" & CStr(type) & "]", -1)
            End Select
        End Sub

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public ReadOnly Property Specific As Object Implements IItem.Specific
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property DisplayDesc As Boolean
        ''' <summary>The text colour, as an RGB value.</summary>
        Public Property ForeColor As Integer

        ''' <summary>Clicks the item as the user would (see Application.UserPress).</summary>
        Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular)
            ' ClickType is ignored here, so every click is handled as a regular click; the UI API
            ' treats a double click differently from a regular one.
            Press(-1, BoModifiersEnum.mt_None)
        End Sub

        Friend Function GetValue() As String
            If Bind.Alias = "" Then Return _own
            If Bind.TableName = "" Then Return Form.DataSources.UserDataSources.Item(Bind.Alias).ValueEx
            Return Form.DataSources.DBDataSources.Item(Bind.TableName).GetValue(Bind.Alias)
        End Function

        Friend Sub SetValue(v As String)
            If Bind.Alias = "" Then
                _own = v
            ElseIf Bind.TableName = "" Then
                Form.DataSources.UserDataSources.Item(Bind.Alias).ValueEx = v
            Else
                Form.DataSources.DBDataSources.Item(Bind.TableName).SetValue(Bind.Alias, v)
            End If
        End Sub

        ''' <summary>et_CLICK (a grid row click selects the row), then for buttons, check boxes and option
        ''' buttons et_ITEM_PRESSED and the client's own action.</summary>
        Friend Sub Press(row As Integer, mods As BoModifiersEnum)
            If Not Enabled OrElse Not Visible Then Throw New COMException("Item - Can't click disabled or hidden item [" & UniqueID & "]", -1)
            Dim f = Form
            If Not f.App.Act(f, BoEventTypes.et_CLICK, Sub() Clicked(row, mods), UniqueID, row, mods) OrElse f.Closed Then Return
            Select Case Type
                Case BoFormItemTypes.it_BUTTON, BoFormItemTypes.it_CHECK_BOX, BoFormItemTypes.it_OPTION_BUTTON, BoFormItemTypes.it_BUTTON_COMBO
                    f.App.Act(f, BoEventTypes.et_ITEM_PRESSED, AddressOf Pressed, UniqueID, row, mods)
            End Select
        End Sub

        Private Sub Clicked(row As Integer, mods As BoModifiersEnum)
            If Type <> BoFormItemTypes.it_GRID OrElse row < 0 Then Return
            Dim g As Grid = Specific
            If g.SelectionMode = BoMatrixSelect.ms_Single OrElse mods = BoModifiersEnum.mt_None Then
                g.Rows.SelectedRows.Clear()
                g.Rows.SelectedRows.Add(row)
            ElseIf g.Rows.IsSelected(row) Then
                g.Rows.SelectedRows.Remove(row)
            Else
                g.Rows.SelectedRows.Add(row)
            End If
        End Sub

        ''' <summary>Check boxes toggle, option buttons select; "2" closes the form; "1" closes it in OK
        ''' mode, ends an update (OK mode), and in find mode looks the record up on the client's own forms.</summary>
        Private Sub Pressed()
            Select Case Type
                Case BoFormItemTypes.it_CHECK_BOX
                    Dim c As CheckBox = Specific
                    c.Checked = Not c.Checked
                Case BoFormItemTypes.it_OPTION_BUTTON
                    CType(Specific, OptionBtn).Selected = True
                Case BoFormItemTypes.it_BUTTON
                    If UniqueID = "2" Then
                        Form.App.CloseForm(Form)
                    ElseIf UniqueID = "1" Then
                        Select Case Form.Mode
                            Case BoFormMode.fm_OK_MODE : Form.App.CloseForm(Form)
                            Case BoFormMode.fm_UPDATE_MODE : Form.Mode = BoFormMode.fm_OK_MODE
                            Case BoFormMode.fm_FIND_MODE : Form.App.Find(Form)
                        End Select
                    End If
            End Select
        End Sub
    End Class

    Public Class DataBind
        ''' <summary>The table of a database data source; empty for a user data source.</summary>
        Friend TableName As String = ""
        Public Property [Alias] As String = ""
    End Class

    Public Class EditText
        Private ReadOnly _owner As Item
        Private ReadOnly _get As Func(Of String)
        Private ReadOnly _set As Action(Of String)

        Friend Sub New(owner As Item, getter As Func(Of String), setter As Action(Of String), bind As DataBind)
            _owner = owner
            _get = getter
            _set = setter
            DataBind = bind
        End Sub

        Public ReadOnly Property DataBind As DataBind
        Public Property Active As Boolean

        Public Property Value As String
            Get
                Return _get()
            End Get
            Set(value As String)
                _set(If(value, ""))
            End Set
        End Property

        Public Property [String] As String
            Get
                Return Value
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property

        ''' <summary>The user clicks the item's picker (et_PICKER_CLICKED before and after): the formatted
        ''' search registered for this item (CSHS, query of OUQR) runs with the form's values put in its
        ''' $[$item.col.x] marks, and the user picks a row of the result (Application.UserPickerRow): its
        ''' first column becomes the value, as typed by the user.</summary>
        Public Sub ClickPicker()
            If _owner Is Nothing Then Return
            _owner.Form.App.Act(_owner.Form, BoEventTypes.et_PICKER_CLICKED, AddressOf RunPicker, _owner.UniqueID)
        End Sub

        Private Sub RunPicker()
            Dim f = _owner.Form
            Dim cn = f.App.Company.GetDICompany().StandInConnection
            Dim query As String
            Using c As New MySqlCommand("SELECT q.QString FROM CSHS s JOIN OUQR q ON q.IntrnalKey = s.QueryId WHERE s.FormID = @f AND s.ItemID = @i AND s.ColID = '-1'", cn)
                c.Parameters.AddWithValue("@f", f.TypeEx)
                c.Parameters.AddWithValue("@i", _owner.UniqueID)
                query = Convert.ToString(c.ExecuteScalar())
            End Using
            If query = "" Then Return
            query = Regex.Replace(query, "\$\[\$([^.\]]+)\.[^.\]]+\.([^\]]*)\]",
                Function(m)
                    Dim v = f.Items.Item(m.Groups(1).Value).GetValue()
                    If m.Groups(2).Value.ToUpperInvariant() = "NUMBER" Then Return Val(v).ToString(Globalization.CultureInfo.InvariantCulture)
                    Return "'" & v.Replace("'", "''") & "'"
                End Function)
            Dim rows As New List(Of String)
            Using c As New MySqlCommand(MariaDbBridge.Db.Rewrite(query), cn), r = c.ExecuteReader()
                While r.Read()
                    rows.Add(DataTable.ToText(r.GetValue(0)))
                End While
            End Using
            If f.App.UserPickerRow < rows.Count Then f.App.UserSetValue(f.UniqueID, _owner.UniqueID, rows(f.App.UserPickerRow))
        End Sub
    End Class

    Public Class StaticText
        Public Property Caption As String = ""
    End Class

    Public Class Button
        Public Property Caption As String = ""
    End Class

    Public Class CheckBox
        Private ReadOnly _owner As Item

        Friend Sub New(owner As Item)
            _owner = owner
        End Sub

        Friend ValOn As String = "Y"
        Friend ValOff As String = "N"

        Public Property Checked As Boolean
            Get
                Return _owner.GetValue() = ValOn
            End Get
            Set(value As Boolean)
                _owner.SetValue(If(value, ValOn, ValOff))
            End Set
        End Property
    End Class

    ''' <summary>Option buttons of one group share their data source: the group's value is the ValOn of
    ''' the selected one.</summary>
    Public Class OptionBtn
        Private ReadOnly _owner As Item

        Friend Sub New(owner As Item)
            _owner = owner
        End Sub

        Public Property ValOn As String = "Y"
        Friend ValOff As String = ""

        Public ReadOnly Property DataBind As DataBind
            Get
                Return _owner.Bind
            End Get
        End Property

        Public Property Selected As Boolean
            Get
                Return _owner.GetValue() = ValOn
            End Get
            Set(value As Boolean)
                If value Then
                    _owner.SetValue(ValOn)
                ElseIf Selected Then
                    _owner.SetValue(ValOff)
                End If
            End Set
        End Property
    End Class

    Public Class ComboBox
        Private ReadOnly _owner As Item

        Friend Sub New(owner As Item)
            _owner = owner
        End Sub

        Public ReadOnly Property ValidValues As New ValidValues()

        Public ReadOnly Property DataBind As DataBind
            Get
                Return _owner.Bind
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return _owner.GetValue()
            End Get
        End Property

        ''' <summary>The valid value shown, Nothing when none is.</summary>
        Public ReadOnly Property Selected As ValidValue
            Get
                Return ValidValues.Find(Value)
            End Get
        End Property

        Public Sub [Select](Value As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v = If(SearchKey = BoSearchKey.psk_Index, ValidValues.Item(CInt(Value)), ValidValues.Find(CStr(Value)))
            If v Is Nothing Then Throw New COMException("ValidValue - Value not found [" & CStr(Value) & "]", -1)
            _owner.SetValue(v.Value)
        End Sub
    End Class

    Public Class ButtonCombo
        Public ReadOnly Property ValidValues As New ValidValues()
    End Class

    Public Class ValidValues
        Inherits Named(Of ValidValue)

        Friend Overrides Function KeyOf(x As ValidValue) As String
            Return x.Value
        End Function

        Default Public ReadOnly Property Item(Index As Object) As ValidValue
            Get
                Return Pick(Index, "ValidValue")
            End Get
        End Property

        Public Function Add(Value As String, Description As String) As ValidValue
            If Find(Value) IsNot Nothing Then Throw New COMException("ValidValue - Value already exists [" & Value & "]", -1)
            Dim v As New ValidValue(Value, Description)
            List.Add(v)
            Return v
        End Function

        Public Sub Remove(Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            List.Remove(If(SearchKey = BoSearchKey.psk_Index, Item(CInt(Index)), Item(CStr(Index))))
        End Sub
    End Class

    Public Class ValidValue
        Friend Sub New(value As String, description As String)
            Me.Value = value
            Me.Description = description
        End Sub

        Public ReadOnly Property Value As String
        Public ReadOnly Property Description As String
    End Class

    ''' <summary>A matrix keeps its cells' values; rows count from 1.</summary>
    Public Class Matrix
        Public ReadOnly Property Columns As New MatrixColumns(Me)
        Friend ReadOnly Values As New Dictionary(Of String, String)
    End Class

    Public Class MatrixColumns
        Inherits Named(Of Column)
        Private ReadOnly _matrix As Matrix

        Friend Sub New(m As Matrix)
            _matrix = m
        End Sub

        Friend Overrides Function KeyOf(x As Column) As String
            Return x.UniqueID
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Column
            Get
                Return Pick(Index, "Column")
            End Get
        End Property

        Friend Function Add(uid As String) As Column
            Dim c As New Column(_matrix, uid)
            List.Add(c)
            Return c
        End Function
    End Class

    Public Interface IColumn
        ReadOnly Property Cells As Cells
    End Interface

    Public Class Column
        Implements IColumn

        Friend Sub New(m As Matrix, uid As String)
            UniqueID = uid
            Cells = New Cells(m, uid)
        End Sub

        Friend ReadOnly UniqueID As String
        Public ReadOnly Property Cells As Cells Implements IColumn.Cells
    End Class

    Public Class Cells
        Private ReadOnly _matrix As Matrix
        Private ReadOnly _col As String

        Friend Sub New(m As Matrix, col As String)
            _matrix = m
            _col = col
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As Cell
            Get
                ' Only rows below 1 are refused, and a cell that was never set reads as an empty
                ' string; the UI API's matrix has a row count and throws for a row beyond it.
                If Index < 1 Then Throw New COMException("Cell - Invalid row [" & Index & "]", -1)
                Dim k = _col & "|" & Index
                Return New Cell(New EditText(Nothing,
                    Function() If(_matrix.Values.ContainsKey(k), _matrix.Values(k), ""),
                    Sub(v) _matrix.Values(k) = v, New DataBind()))
            End Get
        End Property
    End Class

    Public Interface ICell
        ReadOnly Property Specific As Object
    End Interface

    Public Class Cell
        Implements ICell

        Friend Sub New(specific As Object)
            Me.Specific = specific
        End Sub

        Public ReadOnly Property Specific As Object Implements ICell.Specific
    End Class

End Namespace
