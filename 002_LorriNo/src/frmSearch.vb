Option Strict On
Option Explicit On

Imports SAPbouiCOM
Imports ObsaTix

''' <summary>
''' Dialog for searching a grid: it lists the parent grid's visible text and combo columns so the
''' user can pick one.
''' </summary>
Public Class frmSearch
    Private Shared FormCount As Integer = 0
    Private Form As Form
    Private FormUid As String
    Private parentForm As Form
    Private parentGrid As Grid
    Private ParentMatrix As Matrix
    Private LastColUid As String = ""
    Private LastPosition As Integer = 0
    Private ColUids As New Hashtable

    Enum en_TypeGrid
        Grid
        Matrix
    End Enum

    ''' <summary>
    ''' Every instance created by NewSearch is added here.
    ''' </summary>
    Private Shared Forms As New Collection
    Public Shared Sub NewSearch(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pType As en_TypeGrid)
        Forms.Add(New frmSearch(pFormUID, pItemUID, pType))
    End Sub
    Private Sub New(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pType As en_TypeGrid)
        ' If the parent form is not open, the constructor does nothing and no dialog is loaded.
        If FormExists(pFormUID) Then
            parentForm = SBOforms.Item(pFormUID)
            If pType = en_TypeGrid.Grid Then
                parentGrid = CType(parentForm.Items.Item(pItemUID).Specific, Grid)
                Load()
            Else
                ' This exception leaves NewSearch before Forms.Add, so no instance is stored.
                Throw New Exception("La recherche dans les matrix n'est actuellement pas géré")
            End If
        End If
    End Sub

    Private Sub Load()
        Dim oXmlDoc As New System.Xml.XmlDocument
        oXmlDoc.Load(GetEmbeddedFile("frmSearch.srf"))

        'set the form UID
        FormUid = "IXVINOR_Search" & FormCount.ToString
        ' The UID is built before the increment, so the first dialog is IXVINOR_Search0; the
        ' shared counter keeps later UIDs distinct.
        FormCount += 1
        oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUid
        SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

        'get a reference to the form object
        Form = SBOforms.Item(FormUid)
        Form.Items.Item("cColUid").DisplayDesc = True
        Form.Items.Item("cVal").DisplayDesc = True
        Form.Items.Item("tVal").Visible = True
        Form.Items.Item("cMethode").DisplayDesc = True
        With CType(Form.Items.Item("cMethode").Specific, ComboBox).ValidValues
            .Add("Egale", "Egale")
            .Add("Like", "Contient")
        End With
        ' The value must match a ValidValue added just above, so the Add calls have to come first;
        ' the default is "Egale".
        CType(Form.Items.Item("cMethode").Specific, ComboBox).Select(LocalGetSetting(My.Application.Info.ProductName, "Search", "LastMet", "Egale"), BoSearchKey.psk_ByValue)
        Dim Col As String = LocalGetSetting(My.Application.Info.ProductName, "Search", "LastCol", "")

        ' Only visible EditText and ComboBox columns are offered; ColUids maps each UniqueID to
        ' its column type.
        For I = 0 To parentGrid.Columns.Count - 1
            If parentGrid.Columns.Item(I).Visible Then
                If parentGrid.Columns.Item(I).Type = BoGridColumnType.gct_EditText OrElse parentGrid.Columns.Item(I).Type = BoGridColumnType.gct_ComboBox Then
                    ColUids.Add(parentGrid.Columns.Item(I).UniqueID, parentGrid.Columns.Item(I).Type)
                    CType(Form.Items.Item("cColUid").Specific, ComboBox).ValidValues.Add(parentGrid.Columns.Item(I).UniqueID, parentGrid.Columns.Item(I).TitleObject.Caption)
                    ' The last used column is reselected only if it is still offered; otherwise
                    ' nothing is selected.
                    If Col = parentGrid.Columns.Item(I).UniqueID Then
                        CType(Form.Items.Item("cColUid").Specific, ComboBox).Select(parentGrid.Columns.Item(I).UniqueID, BoSearchKey.psk_ByValue)
                    End If
                End If
            End If
        Next
        ShowVal()
    End Sub

    ''' <summary>
    ''' Handles the events of every search dialog; the instance is found in Forms by its form UID.
    ''' </summary>
    Public Shared Sub ItemEvents(ByRef pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)
        Try
            If pevent.FormTypeEx = "IXVINOR_Search" Then
                For Each item As frmSearch In Forms
                    If item.FormUid = pformUID Then
                        If pevent.BeforeAction = False AndAlso pevent.EventType = BoEventTypes.et_COMBO_SELECT AndAlso pevent.ItemUID = "cColUid" Then
                            item.ShowVal()
                        End If
                        ' "1" searches and the dialog stays open.
                        If pevent.BeforeAction = True AndAlso pevent.EventType = BoEventTypes.et_ITEM_PRESSED AndAlso pevent.ItemUID = "1" Then
                            item.Search()
                            pbubbleEvent = False
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors are only shown in the status bar and are not rethrown.
            SBOapp.SetStatusBarMessage("Recherche : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A combo column is searched by one of its valid values, shown in cVal; any other column by the
    ''' text typed in tVal.
    ''' </summary>
    Private Sub ShowVal()
        Dim Col As String = CType(Form.Items.Item("cColUid").Specific, ComboBox).Value
        Dim IsCombo As Boolean = CType(ColUids(Col), BoGridColumnType) = BoGridColumnType.gct_ComboBox
        Dim cVal As ComboBox = CType(Form.Items.Item("cVal").Specific, ComboBox)
        ClearComboBox(cVal)
        If IsCombo Then
            Dim VV As ValidValues = CType(parentGrid.Columns.Item(Col), ComboBoxColumn).ValidValues
            For I = 0 To VV.Count - 1
                cVal.ValidValues.Add(VV.Item(I).Value, VV.Item(I).Description)
            Next
        End If
        Form.Items.Item("cVal").Visible = IsCombo
        Form.Items.Item("tVal").Visible = Not IsCombo
    End Sub

    ''' <summary>
    ''' Looks in the chosen column of the parent grid for the value, from the row after the last one
    ''' found when the column is the same, else from the first row, and selects the row found.
    ''' </summary>
    Private Sub Search()
        Dim Col As String = CType(Form.Items.Item("cColUid").Specific, ComboBox).Value
        Dim Met As String = CType(Form.Items.Item("cMethode").Specific, ComboBox).Value
        Dim Val As String = CType(Form.Items.Item("tVal").Specific, EditText).Value
        If Form.Items.Item("cVal").Visible Then Val = CType(Form.Items.Item("cVal").Specific, ComboBox).Value
        LocalSaveSetting(My.Application.Info.ProductName, "Search", "LastCol", Col)
        LocalSaveSetting(My.Application.Info.ProductName, "Search", "LastMet", Met)
        If Col <> LastColUid Then LastPosition = -1
        LastColUid = ""
        For I = LastPosition + 1 To parentGrid.Rows.Count - 1
            ' Group rows have no data table row.
            Dim R As Integer = parentGrid.GetDataTableRowIndex(I)
            Dim V As String = If(R < 0, "", Convert.ToString(parentGrid.DataTable.GetValue(Col, R)))
            If R >= 0 AndAlso If(Met = "Like", V.Contains(Val), V = Val) Then
                parentGrid.Rows.SelectedRows.Clear()
                parentGrid.Rows.SelectedRows.Add(I)
                LastColUid = Col
                LastPosition = I
                Exit Sub
            End If
        Next
        ' Nothing found: LastColUid is cleared, so the next press starts again from the first row.
        SBOapp.SetStatusBarMessage("Valeur non trouvée", BoMessageTime.bmt_Short)
    End Sub

End Class
