' Opens a grid selection dialog from an embedded form definition, each under its own form UID, and
' reports the user's choice to whoever listens to the shared SelectCompleted event. A caller
' creates an instance for a parent form, sets KeyColumn and assigns SQL_Select to fill the grid.
' The shared ItemEvents handler then finds the instance through colForms by form UID. When the
' dialog is confirmed or cancelled, it closes the form, drops the instance from colForms and
' raises SelectCompleted with the parent form UID and the chosen key values.
Option Strict On
Option Explicit On

Imports SAPbouiCOM
Imports ObsaTix

Public Class frmSelect
    ''' <summary>
    ''' It is incremented before use, so the first UID is IXVINOR_Sel1.
    ''' </summary>
    Private Shared IXVINOR_Select As Integer
    ''' <summary>
    ''' Maps each open dialog's form UID to its instance; entries are removed in ItemEvents when the
    ''' dialog ends through "bSelect" or "2".
    ''' </summary>
    Private Shared colForms As New Hashtable
    ''' <summary>
    ''' Shared, so every subscriber hears every dialog's result and must use ParentFormUid to tell
    ''' them apart; a cancel delivers an empty collection.
    ''' </summary>
    Public Shared Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection)
    Private sboform As Form
    Private ZeGrid As Grid
    Private formUID As String
    Private parentformUID As String
    ''' <summary>
    ''' Must name a column of the query result, since its value is read from every chosen row.
    ''' </summary>
    Public KeyColumn As String


    Public Property title() As String
        Get
            Return sboform.Title
        End Get
        Set(ByVal Value As String)
            sboform.Title = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning runs the query. In multi mode a "Sélectionné" column becomes an editable checkbox
    ''' and every other column becomes read-only.
    ''' </summary>
    Public WriteOnly Property SQL_Select(Optional ByVal multiSelect As Boolean = False) As String
        Set(ByVal Value As String)
            ZeGrid.DataTable.ExecuteQuery(Value)
            If multiSelect Then
                ZeGrid.SelectionMode = BoMatrixSelect.ms_Multi
            Else
                ZeGrid.SelectionMode = BoMatrixSelect.ms_Single
            End If
            Dim c As GridColumn
            Dim exist As Boolean = False
            For Each c In ZeGrid.Columns
                If c.UniqueID = "Sélectionné" Then
                    c.Editable = True
                    c.Type = BoGridColumnType.gct_CheckBox
                    exist = True
                    c.Visible = multiSelect
                Else
                    c.Editable = False
                End If
            Next
            ' For a multi query without the checkbox column, the setter calls itself on the query
            ' wrapped with 'N' as Sélectionné. On that second pass the column exists, so the
            ' recursion stops after one level.
            If exist = False Then
                If multiSelect = True Then
                    SQL_Select(True) = "Select *, 'N' as Sélectionné from(" & Value & ")V"
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property visible() As Boolean
        Get
            ' Returns False once the form no longer exists, for example after ItemEvents has
            ' closed it.
            If FormExists(formUID) Then
                If sboform.Visible Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Public Sub FormClose()
        sboform.Close()
    End Sub

    Public Sub New(ByVal pformUID As String)
        Dim oXmlDoc As New Xml.XmlDocument
        parentformUID = pformUID
        IXVINOR_Select += 1
        formUID = "IXVINOR_Sel" & IXVINOR_Select.ToString
        oXmlDoc.Load(GetEmbeddedFile("frmSelect.srf"))
        oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = formUID
        SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

        sboform = SBOforms.Item(formUID)
        ZeGrid = CType(sboform.Items.Item("ZeGrid").Specific, Grid)
        ' Only an initial value; assigning SQL_Select sets the real selection mode.
        ZeGrid.SelectionMode = BoMatrixSelect.ms_Multi

        colForms.Add(formUID, Me)
    End Sub

    Public Shared Sub ItemEvents(ByRef pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)
        Try
            If pevent.FormTypeEx = "IXVINOR_Select" Then

                If pevent.BeforeAction = True AndAlso pevent.EventType = BoEventTypes.et_ITEM_PRESSED Then
                    If pevent.ItemUID = "bSelect" Then
                        Dim item As frmSelect = CType(colForms(pformUID), frmSelect)
                        If Not item Is Nothing Then
                            Dim Cols As New Collection
                            Dim I As Integer
                            If item.ZeGrid.SelectionMode = BoMatrixSelect.ms_Multi Then
                                ' Multi mode reads the checkbox value of every data table row, so
                                ' rows checked but not highlighted are returned too.
                                For I = 0 To item.ZeGrid.DataTable.Rows.Count - 1
                                    If item.ZeGrid.DataTable.GetValue("Sélectionné", I).ToString = "Y" Then
                                        Cols.Add(item.ZeGrid.DataTable.GetValue(item.KeyColumn, I))
                                    End If
                                Next
                            Else
                                If item.ZeGrid.Rows.SelectedRows.Count = 1 Then
                                    ' Maps the selected grid row to its data table row, which can
                                    ' differ from the grid row index.
                                    I = item.ZeGrid.GetDataTableRowIndex(item.ZeGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_SelectionOrder))
                                    Cols.Add(item.ZeGrid.DataTable.GetValue(item.KeyColumn, I))
                                Else
                                    SBOapp.SetStatusBarMessage("Veuillez sélectionner un enregistrement", BoMessageTime.bmt_Medium)
                                    ' Stops the press so the dialog stays open until exactly one
                                    ' row is selected.
                                    pbubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                            ' The form is closed and unregistered before the event is raised, so
                            ' handlers see the dialog already gone.
                            item.sboform.Close()
                            colForms.Remove(pformUID)
                            RaiseEvent SelectCompleted(item.parentformUID, Cols)
                        End If
                    End If

                    If pevent.ItemUID = "2" Then
                        Dim item As frmSelect = CType(colForms(pformUID), frmSelect)
                        If Not item Is Nothing Then
                            Dim Cols As New Collection
                            item.sboform.Close()
                            colForms.Remove(pformUID)
                            RaiseEvent SelectCompleted(item.parentformUID, Cols)
                            ' The form is already closed here, so the default handling of the
                            ' cancel button is stopped.
                            pbubbleEvent = False
                        End If
                    End If
                End If

                If pevent.BeforeAction = True AndAlso pevent.ItemUID = "ZeGrid" AndAlso pevent.EventType = BoEventTypes.et_CLICK Then
                    Dim item As frmSelect = CType(colForms(pformUID), frmSelect)
                    If Not item Is Nothing Then
                        ' Only in single mode is the click replaced by selecting the whole clicked
                        ' row. In multi mode the click passes through so the checkboxes can be
                        ' toggled.
                        If item.ZeGrid.SelectionMode = BoMatrixSelect.ms_Single Then
                            Dim Cols As New Collection
                            If pevent.Row >= 0 Then
                                item.ZeGrid.Rows.SelectedRows.Clear()
                                item.ZeGrid.Rows.SelectedRows.Add(pevent.Row)
                            End If
                            pbubbleEvent = False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are shown on the status bar instead of propagating to the caller of the event
            ' handler.
            SBOapp.SetStatusBarMessage("Selection : " & ex.Message)
        End Try
    End Sub


End Class
