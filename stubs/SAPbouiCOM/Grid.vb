' STAND-IN for the ERP client's UI API (SAPbouiCOM): the grid, which shows a data table. With a
' CollapseLevel of N, rows are grouped on the first N columns: each change of value opens a group row
' (not a leaf) before the data rows (leaves) under it. Written from its callers in 002_LorriNo.
Imports System.Runtime.InteropServices

Namespace SAPbouiCOM

    Public Class Grid
        Private _collapse As Integer

        Friend Sub New(f As Form, uid As String)
            Dim dt = f.DataSources.DataTables.Find("DT_" & uid)
            If dt Is Nothing Then dt = f.DataSources.DataTables.Add("DT_" & uid)
            Columns = New GridColumns(Me)
            Rows = New GridRows(Me)
            Bind(dt)
        End Sub

        Public ReadOnly Property Columns As GridColumns
        Public ReadOnly Property Rows As GridRows
        Public ReadOnly Property DataTable As DataTable
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto

        Public Property CollapseLevel As Integer
            Get
                Return _collapse
            End Get
            Set(value As Integer)
                _collapse = value
                Rows.Build()
            End Set
        End Property

        ''' <summary>The data table row shown on that grid row (-1 for a group row).</summary>
        Public Function GetDataTableRowIndex(RowIndex As Integer) As Integer
            Return Rows.Entry(RowIndex).DataRow
        End Function

        ''' <summary>Shows another data table (the form definition's DataTable attribute).</summary>
        Friend Sub Bind(dt As DataTable)
            If _DataTable IsNot Nothing Then RemoveHandler _DataTable.Changed, AddressOf Refill
            _DataTable = dt
            AddHandler dt.Changed, AddressOf Refill
            Refill()
        End Sub

        ''' <summary>New data: one edit text column per data table column, rows grouped anew.</summary>
        Private Sub Refill()
            Columns.List.Clear()
            For Each c In DataTable.Columns
                Columns.List.Add(New GridColumn(Me, New GridColumn.State With {.UniqueID = c.Name, .Caption = c.Name}))
            Next
            Rows.Build()
        End Sub
    End Class

    Public Class GridColumns
        Inherits Named(Of GridColumn)
        Friend ReadOnly Grid As Grid

        Friend Sub New(g As Grid)
            Grid = g
        End Sub

        Friend Overrides Function KeyOf(x As GridColumn) As String
            Return x.UniqueID
        End Function

        Default Public ReadOnly Property Item(Index As Object) As GridColumn
            Get
                Return Pick(Index, "Column")
            End Get
        End Property
    End Class

    ''' <summary>A grid column. Changing its Type puts a column of the matching kind (ComboBoxColumn for
    ''' gct_ComboBox) in the grid; the object already held keeps working on the same column.</summary>
    Public Class GridColumn
        Friend Class State
            Friend UniqueID As String
            Friend Caption As String
            Friend Type As BoGridColumnType = BoGridColumnType.gct_EditText
            Friend Editable As Boolean = True
            Friend Visible As Boolean = True
            Friend RightJustified As Boolean
            Friend ReadOnly ValidValues As New ValidValues()
        End Class

        Friend ReadOnly Grid As Grid
        Friend ReadOnly S As State

        Friend Sub New(g As Grid, s As State)
            Grid = g
            Me.S = s
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                Return S.UniqueID
            End Get
        End Property

        Public ReadOnly Property TitleObject As New ColumnTitle(Me)

        Public Property Type As BoGridColumnType
            Get
                Return S.Type
            End Get
            Set(value As BoGridColumnType)
                S.Type = value
                Dim l = Grid.Columns.List
                Dim i = l.FindIndex(Function(c) c.S Is S)
                If i >= 0 Then l(i) = If(value = BoGridColumnType.gct_ComboBox, New ComboBoxColumn(Grid, S), New GridColumn(Grid, S))
            End Set
        End Property

        Public Property Editable As Boolean
            Get
                Return S.Editable
            End Get
            Set(value As Boolean)
                S.Editable = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return S.Visible
            End Get
            Set(value As Boolean)
                S.Visible = value
            End Set
        End Property

        Public Property RightJustified As Boolean
            Get
                Return S.RightJustified
            End Get
            Set(value As Boolean)
                S.RightJustified = value
            End Set
        End Property
    End Class

    Public Class ComboBoxColumn
        Inherits GridColumn

        Friend Sub New(g As Grid, s As State)
            MyBase.New(g, s)
        End Sub

        Public ReadOnly Property ValidValues As ValidValues
            Get
                Return S.ValidValues
            End Get
        End Property
    End Class

    Public Class ColumnTitle
        Private ReadOnly _col As GridColumn

        Friend Sub New(c As GridColumn)
            _col = c
        End Sub

        Public Property Caption As String
            Get
                Return _col.S.Caption
            End Get
            Set(value As String)
                _col.S.Caption = value
            End Set
        End Property
    End Class

    Public Class GridRows
        Friend Class RowEntry
            Friend DataRow As Integer
            Friend Parent As Integer
            Friend Expanded As Boolean
        End Class

        Private ReadOnly _grid As Grid
        Private ReadOnly _rows As New List(Of RowEntry)

        Friend Sub New(g As Grid)
            _grid = g
            SelectedRows = New SelectedRows(Me)
        End Sub

        Public ReadOnly Property SelectedRows As SelectedRows

        Public ReadOnly Property Count As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Friend Function Entry(row As Integer) As RowEntry
            If row < 0 OrElse row >= _rows.Count Then Throw New COMException("Grid - Invalid row [" & row & "]", -1)
            Return _rows(row)
        End Function

        Public Function IsLeaf(RowIndex As Integer) As Boolean
            Return Entry(RowIndex).DataRow >= 0
        End Function

        Public Function IsExpanded(RowIndex As Integer) As Boolean
            Return Entry(RowIndex).Expanded
        End Function

        Public Sub Expand(RowIndex As Integer)
            Entry(RowIndex).Expanded = True
        End Sub

        ''' <summary>The group row above that row, -1 at the top level.</summary>
        Public Function GetParent(RowIndex As Integer) As Integer
            Return Entry(RowIndex).Parent
        End Function

        Public Function IsSelected(RowIndex As Integer) As Boolean
            Entry(RowIndex)
            Return SelectedRows.List.Contains(RowIndex)
        End Function

        Friend Sub Build()
            _rows.Clear()
            SelectedRows.List.Clear()
            Dim dt = _grid.DataTable, level = Math.Min(_grid.CollapseLevel, dt.Columns.Count)
            Dim heads(Math.Max(level - 1, 0)) As Integer
            For r = 0 To dt.Rows.Count - 1
                Dim from = level
                For k = 0 To level - 1
                    If r = 0 OrElse Not Equals(dt.GetValue(k, r), dt.GetValue(k, r - 1)) Then
                        from = k
                        Exit For
                    End If
                Next
                For k = from To level - 1
                    _rows.Add(New RowEntry With {.DataRow = -1, .Parent = If(k = 0, -1, heads(k - 1))})
                    heads(k) = _rows.Count - 1
                Next
                _rows.Add(New RowEntry With {.DataRow = r, .Parent = If(level = 0, -1, heads(level - 1))})
            Next
        End Sub
    End Class

    Public Class SelectedRows
        Private ReadOnly _rows As GridRows
        Friend ReadOnly List As New List(Of Integer)

        Friend Sub New(rows As GridRows)
            _rows = rows
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>The Index-th selected row, in the order the rows were selected.</summary>
        Public Function Item(Index As Integer, OrderType As BoOrderType) As Integer
            ' OrderType is ignored in this stub: rows always come back in the order they were
            ' added to the selection, while the UI API returns them in grid row order when asked
            ' for ot_RowOrder.
            If Index < 0 OrElse Index >= List.Count Then Throw New COMException("Grid - Invalid selected row index [" & Index & "]", -1)
            Return List(Index)
        End Function

        Public Sub Clear()
            List.Clear()
        End Sub

        Public Sub Add(RowIndex As Integer)
            _rows.Entry(RowIndex)
            If Not List.Contains(RowIndex) Then List.Add(RowIndex)
        End Sub

        Public Sub AddRange(RowIndex As Integer, Count As Integer)
            For i = RowIndex To RowIndex + Count - 1
                Add(i)
            Next
        End Sub

        Public Sub Remove(RowIndex As Integer)
            List.Remove(RowIndex)
        End Sub
    End Class

End Namespace
