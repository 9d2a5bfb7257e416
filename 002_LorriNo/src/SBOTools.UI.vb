' Routes SAP Business One UI events (menu, item and form data) to form wrappers kept in a shared
' hashtable keyed by form UID, and runs optional auto-management steps for new, find, browse, save
' and search. Forms.Add fills that table, binds the application form, attaches auto-management on
' a user table and widens the event filter once per form type, so a form must be registered there
' before any handler acts on it. LoadFromXML builds a form from an XML file with a generated or
' given UID. The ComboBox and Grid helpers fill valid values from SQL query results, and the Grid
' helpers also read collapse levels and leaf rows. DataTable wraps a form data table and runs
' queries into it either through the data table or through an ADO connection.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Runtime.InteropServices
Imports ObsaTix

Partial Public Class SBOTools

    ''' <summary>
    ''' Menu events raised by the application object are forwarded unchanged; BubbleEvent is ByRef,
    ''' so a cancellation set in the UI handler reaches the application.
    ''' </summary>
    Private Shared Sub SBOapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
        UI.SBOApp_MenuEvent(pVal, BubbleEvent)
    End Sub

    ''' <summary>
    ''' Same forwarding for form data events; the UI handler only acts when the event's form UID is
    ''' registered.
    ''' </summary>
    Private Shared Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        UI.SBOApp_FormDataEvent(BusinessObjectInfo, BubbleEvent)
    End Sub

    Partial Public Class UI

#Region "SBOApp Events Handlers"

        ''' <summary>
        ''' Menu events carry no form UID, so the active form's UID is looked up in Forms.htForms.
        ''' The form's own MenuEvent runs first, and auto-management steps run only before the
        ''' action and only if that handler left BubbleEvent True. Example: pressing Next on a
        ''' registered auto-managed form with AutoBrowse calls MoveNext before the application's own
        ''' navigation.
        ''' </summary>
        Friend Shared Sub SBOApp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

            ' The outer Try catches a failure of the status-bar report itself and falls back to a
            ' message box.
            Try
                Try
                    ' With no active form there is nothing to route, so the event passes through
                    ' untouched.
                    If SBOforms.ActiveForm Is Nothing Then Exit Sub

                    Dim UID As String = SBOforms.ActiveForm.UniqueID

                    With Forms.htForms
                        If .ContainsKey(UID) Then

                            Dim TmpForm As clsSBOForms = .Item(UID)
                            TmpForm.MenuEvent(pVal, BubbleEvent)

                            ' AutoManaged is only set by Forms.Add when a user table name is
                            ' given.
                            If TmpForm.AutoManaged Then

                                If pVal.BeforeAction Then
                                    If BubbleEvent = True Then

                                        Select Case pVal.MenuUID

                                            ' New and Find both clear the form through AutoManage
                                            ' and re-enable the key field item, so a key can be
                                            ' typed for the new record or the search.
                                            Case MenuStrings.MenuNouveau, MenuStrings.MenuCherche
                                                If TmpForm.AutoManage.AutoNew Then
                                                    TmpForm.AutoManage.Clear()
                                                    TmpForm.SBOForm.Items.Item(TmpForm.AutoManage.KeyField_ItemName).Enabled = True
                                                End If
                                            ' Each of the four navigation menus moves the
                                            ' auto-managed record pointer, only when AutoBrowse is
                                            ' on.
                                            Case MenuStrings.MenuPremier
                                                If TmpForm.AutoManage.AutoBrowse Then
                                                    TmpForm.AutoManage.MoveFirst()
                                                End If
                                            Case MenuStrings.MenuPrecedent
                                                If TmpForm.AutoManage.AutoBrowse Then
                                                    TmpForm.AutoManage.MovePrevious()
                                                End If
                                            Case MenuStrings.MenuSuivant
                                                If TmpForm.AutoManage.AutoBrowse Then
                                                    TmpForm.AutoManage.MoveNext()
                                                End If
                                            Case MenuStrings.MenuDernier
                                                If TmpForm.AutoManage.AutoBrowse Then
                                                    TmpForm.AutoManage.MoveLast()
                                                End If
                                        End Select

                                    End If

                                End If

                            End If

                        End If
                    End With
                Catch ex As Exception
                    ' The exception is reported with message and stack trace but not rethrown, so
                    ' BubbleEvent keeps whatever value it had.
                    SetStatusBarMessage(My.Application.Info.ProductName & " : SBOApp_MenuEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
            End Try


        End Sub

        ''' <summary>
        ''' Here the form UID arrives with the event, so no active-form lookup is needed.
        ''' </summary>
        Friend Shared Sub SBOApp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

            Try
                ' Item events go to the registered form of that UID, as menu events do.
                If Not Forms.htForms.ContainsKey(FormUID) Then Exit Sub
                Dim TmpForm As clsSBOForms = Forms.htForms.Item(FormUID)
                TmpForm.ItemEvent(pVal, BubbleEvent)

                ' A picker click is kept on the form, then handed to its PickerEvent.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_PICKER_CLICKED AndAlso pVal.BeforeAction Then
                    ' The item, column and row are kept on the wrapper so later code can tell
                    ' which cell opened the picker.
                    TmpForm.PickerClicked = True
                    TmpForm.PickerClicked_ItemUID = pVal.ItemUID
                    TmpForm.PickerClicked_ColUID = pVal.ColUID
                    TmpForm.PickerClicked_Row = pVal.Row
                    TmpForm.PickerEvent(pVal.ItemUID, pVal.ColUID, pVal.Row)
                End If

                ' Before the press of "1", unless a handler cancelled it, auto-management saves in
                ' add or update mode and searches in find mode. A failed save stops the press.
                If TmpForm.AutoManaged AndAlso pVal.BeforeAction AndAlso BubbleEvent AndAlso pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pVal.ItemUID = "1" Then
                    Select Case TmpForm.SBOForm.Mode
                        Case SAPbouiCOM.BoFormMode.fm_ADD_MODE, SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            ' AndAlso short-circuits, so Save is only called when AutoSave is on;
                            ' a nonzero result counts as failure.
                            If TmpForm.AutoManage.AutoSave AndAlso TmpForm.AutoManage.Save() <> 0 Then
                                BubbleEvent = False
                                ' The message joins product name, form title, LastErrorString and
                                ' the company object's last error description.
                                SetStatusBarMessage(My.Application.Info.ProductName & " : " & TmpForm.SBOForm.Title & " : " & LastErrorString & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End If
                        Case SAPbouiCOM.BoFormMode.fm_FIND_MODE
                            ' Search's result is not checked, so in find mode the press always
                            ' goes on.
                            If TmpForm.AutoManage.AutoSearch Then TmpForm.AutoManage.Search()
                    End Select
                End If
            Catch ex As Exception
                ' Exceptions from the form's handlers are shown on the status bar, not rethrown.
                SetStatusBarMessage(My.Application.Info.ProductName & " : SBOApp_ItemEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End Try

        End Sub

        ''' <summary>
        ''' The form's FormDataEvent may cancel through BubbleEvent; unregistered UIDs are skipped.
        ''' </summary>
        Friend Shared Sub SBOApp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

            Try
                If Forms.htForms.ContainsKey(BusinessObjectInfo.FormUID) Then
                    CType(Forms.htForms.Item(BusinessObjectInfo.FormUID), clsSBOForms).FormDataEvent(BusinessObjectInfo, BubbleEvent)
                End If
            Catch ex As Exception
                SetStatusBarMessage(My.Application.Info.ProductName & " : SBOApp_FormDataEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End Try

        End Sub

#End Region


#Region "Formulaire"

        ''' <summary>
        ''' Registry of form wrappers shared by every event handler above.
        ''' </summary>
        Public Class Forms

#Region "Déclarations"

            ''' <summary>
            ''' Keys are the values returned by clsSBOForms.Load; Hashtable.Add throws on a
            ''' duplicate key, so one UID cannot be registered twice.
            ''' </summary>
            Public Shared htForms As New Hashtable

#End Region

            Public Shared Sub Add(ByVal pForm As clsSBOForms, Optional ByVal pAutoAddEvents As Boolean = True, Optional ByVal pCFLAutoManaged As Boolean = False _
                                , Optional ByVal pAutoManageUserTable As String = "", Optional ByVal pAutoManageUserTableKeyField As String = "Code")

                ' Load gets an empty string; its return value serves both as the table key and to
                ' fetch the form from SBOApp.Forms.
                Dim Tmp_Key As Object = pForm.Load("")
                pForm.SBOForm = SBOApp.Forms.Item(Tmp_Key)
                pForm.CFLAutoManaged = pCFLAutoManaged
                If pAutoManageUserTable <> "" Then
                    ' The table name is stripped of "@", "[" and "]", so "[@MYTAB]" becomes
                    ' "MYTAB".
                    pForm.AutoManage = New clsSBOForms.clsAutoManage(pForm, pAutoManageUserTable.Replace("@", "").Replace("[", "").Replace("]", ""), pAutoManageUserTableKeyField)
                    pForm.AutoManaged = True
                End If

                ' Registration comes after SBOForm and AutoManage are set, so handlers reading the
                ' wrapper find both already in place.
                htForms.Add(Tmp_Key, pForm)

                If pAutoAddEvents Then
                    ' Static, so it persists across calls and records each form type once; a
                    ' second form of the same type does not add its filter again.
                    Static htEvents As New Hashtable
                    Dim Tmp_htKey As Object = pForm.SBOForm.TypeEx
                    If Not htEvents.ContainsKey(Tmp_htKey) Then
                        Dim oFilters As SAPbouiCOM.EventFilters
                        oFilters = SBOApp.GetFilter
                        ' Once the add-on has set a filter, only the events it names come through:
                        ' the form's type is added for all events. With no filter set, every event
                        ' already comes. The form type is recorded below either way.
                        If oFilters.Count > 0 Then
                            Dim oFilter As SAPbouiCOM.EventFilter
                            oFilter = oFilters.Add(BoEventTypes.et_ALL_EVENTS)
                            oFilter.AddEx(Tmp_htKey)
                            SBOApp.SetFilter(oFilters)
                        End If
                        htEvents.Add(Tmp_htKey, Tmp_htKey)
                    End If
                End If

            End Sub


            ''' <summary>
            ''' Charge automatiquement un fichier XML
            ''' </summary>
            ''' <param name="pFormUID">Permet de spécifier un nouveau Formulaire à creer</param>
            Public Shared Function LoadFromXML(ByVal pXMLFile As String, Optional ByVal pFormUID As String = "") As String

                Dim oXmlDoc As New System.Xml.XmlDocument
                ' With no resolver, the document loader does not fetch external resources such as
                ' DTDs.
                oXmlDoc.XmlResolver = Nothing
                ' The counter is static and incremented before use, even when the caller gives a
                ' UID, so the first generated UID ends in 2. Example: FormType "FTX" gives "FTX2",
                ' then "FTX3".
                Static iFormNb As Int32 = 1
                Dim sPath As String
                Dim Str As String
                Dim StrFormUID As String = pFormUID

                Str = pXMLFile
                ' A name without a backslash is taken as relative to the application path; any
                ' value with a backslash is used as is.
                If Not Str.Contains("\") Then
                    sPath = Objets.AppPath(True)
                    Str = sPath & Str
                End If

                oXmlDoc.Load(Str)
                ' A fixed image folder prefix is replaced throughout the XML text by the
                ' application path, so image references point beside the application.
                oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", Objets.AppPath(True))


                iFormNb = iFormNb + 1

                If StrFormUID = "" Then
                    ' FormType is read from the first form node; if the attribute is absent,
                    ' SelectSingleNode returns Nothing and reading Value throws.
                    Dim FormType As String = oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value
                    StrFormUID = FormType & iFormNb.ToString
                End If

                ' The uid attribute must exist in the XML, since its value is overwritten rather
                ' than created.
                oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = StrFormUID
                FormXMLLoadSettings(My.Application.Info.ProductName, oXmlDoc, True, False)

                ' The form is created from the edited XML text, not from the file on disk.
                SBOApp.LoadBatchActions(oXmlDoc.InnerXml)
                Return StrFormUID

            End Function


        End Class

#End Region

#Region "Combobox"

        ''' <summary>
        ''' Combo box helpers: the first query column gives each value, and the second, if present,
        ''' its description.
        ''' </summary>
        Public Class ComboBox

            ''' <summary>
            ''' One ADO connection, opened on first use and kept for all later calls of
            ''' LoadValidValuesByXML.
            ''' </summary>
            Private Shared rsCompos As ADODB.Connection

            ''' <summary>
            ''' Runs the SQL over ADO, builds one batch XML update adding every row as a ValidValue,
            ''' loads it in a single call and checks the batch result. Example: row ("A","Alpha")
            ''' becomes value A with description Alpha; a one-column row "A" gets description A too.
            ''' </summary>
            Public Shared Sub LoadValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pReqSql As String, Optional ByVal pAppend As Boolean = False)

                Dim TmpVal As String
                Dim result As String
                Dim ErrorMsg As String
                Dim sXML As System.Text.StringBuilder
                Dim Rs As ADODB.Recordset
                Dim TmpDesc As String
                Dim Two_Fields As Boolean = False

                If rsCompos Is Nothing Then rsCompos = GetADOcnx()

                ' rapide
                Rs = rsCompos.Execute(pReqSql)
                Two_Fields = (Rs.Fields.Count > 1)

                ' Without pAppend the existing values are cleared first; with it, new values are
                ' added after the existing ones.
                If Not pAppend Then Clear(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific)

                sXML = New System.Text.StringBuilder(String.Format("<?xml version=""1.0"" encoding=""UTF-16"" ?><Application>"))
                sXML.Append(String.Format("<forms><action type=""update"">"))
                sXML.Append(String.Format("<form uid=""{0}"">", pFormUID))
                sXML.Append(String.Format("<items><action type=""update"">"))
                sXML.Append(String.Format("<item uid=""{0}"">", pItemUID))
                sXML.Append(String.Format("<specific><ValidValues><action type=""add"">"))

                While Not Rs.EOF
                    TmpVal = Rs.Fields(0).Value
                    If Two_Fields Then
                        TmpDesc = Rs.Fields(1).Value
                    Else
                        TmpDesc = Rs.Fields(0).Value
                    End If
                    ' Both texts go into XML attributes, so they pass through StrCleanXML first.
                    sXML.Append(String.Format("<ValidValue value=""{0}"" description=""{1}"" />", Objets.StrCleanXML(TmpVal), Objets.StrCleanXML(TmpDesc)))
                    Rs.MoveNext()
                End While
                ' Only the recordset is closed; the shared connection stays open for reuse.
                Rs.Close()

                sXML.Append(String.Format("</action></ValidValues></specific>"))
                sXML.Append(String.Format("</item>"))
                sXML.Append(String.Format("</action></items>"))
                sXML.Append(String.Format("</form>"))
                sXML.Append(String.Format("</action></forms>"))
                sXML.Append(String.Format("</Application>"))


                SBOApp.LoadBatchActions(sXML.ToString)
                result = SBOApp.GetLastBatchResults

                ' Spaces are removed so the check matches an empty errors element whatever its
                ' spacing; any other result counts as failure. On failure the generated XML is
                ' written to a debug file named after the cleaned item UID, and an exception
                ' carrying the batch result is thrown.
                If Not result.Replace(" ", "").Contains("<result><errors/></result>") Then
                    ErrorMsg = "Une erreur s'est produite lors du chargement des valeurs de la combobox " & pItemUID & vbCrLf & vbCrLf & "Détails : " & vbCrLf & result
                    Objets.FileWrite("c:\dbg_LoadValidValues_" & Objets.CleanNomChamp(pItemUID) & ".xml", sXML.ToString, False, False, Nothing)
                    Throw New Exception(ErrorMsg)
                End If


            End Sub

            ''' <summary>
            ''' Same value and description mapping, but through a DI recordset and one
            ''' ValidValues.Add call per row.
            ''' </summary>
            Public Shared Sub LoadValidValuesByInLine(ByVal pCB As SAPbouiCOM.ComboBox, ByVal pReqSql As String, Optional ByVal pAppend As Boolean = False)

                Dim TmpVal As String
                Dim rs As Recordset
                Dim Two_Fields As Boolean = False
                Dim TmpDesc As String

                '' rapide
                rs = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
                Two_Fields = False
                rs.DoQuery(pReqSql)
                Two_Fields = (rs.Fields.Count > 1)

                If Not pAppend Then Clear(pCB)
                While Not rs.EoF
                    TmpVal = rs.Fields.Item(0).Value
                    If Two_Fields Then
                        TmpDesc = rs.Fields.Item(1).Value
                    Else
                        TmpDesc = rs.Fields.Item(0).Value
                    End If
                    pCB.ValidValues.Add(TmpVal, TmpDesc)
                    rs.MoveNext()
                End While
                ' The DI recordset is released as a COM object once the loop ends.
                Marshal.ReleaseComObject(rs)

            End Sub

            ''' <summary>
            ''' Clearing is delegated to _ClearCombo.
            ''' </summary>
            Public Shared Sub Clear(ByVal pCB As SAPbouiCOM.ComboBox)
                _ClearCombo(pCB)
            End Sub

        End Class

#End Region
#Region "Grid"

        Public Class Grid

            ''' <summary>
            ''' Same mapping as the combo box version, for a grid combo column cleared with
            ''' ClearComboBoxColumn.
            ''' </summary>
            Public Shared Sub LoadValidValuesByInLine(ByVal pCB As SAPbouiCOM.ComboBoxColumn, ByVal pReqSql As String, Optional ByVal pAppend As Boolean = False)

                Dim TmpVal As String
                Dim rs As Recordset
                Dim Two_Fields As Boolean = False
                Dim TmpDesc As String

                '' rapide
                rs = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
                Two_Fields = False
                rs.DoQuery(pReqSql)
                Two_Fields = (rs.Fields.Count > 1)

                If Not pAppend Then ClearComboBoxColumn(pCB)
                While Not rs.EoF
                    TmpVal = rs.Fields.Item(0).Value
                    If Two_Fields Then
                        TmpDesc = rs.Fields.Item(1).Value
                    Else
                        TmpDesc = rs.Fields.Item(0).Value
                    End If
                    pCB.ValidValues.Add(TmpVal, TmpDesc)
                    rs.MoveNext()
                End While

            End Sub

            ''' <summary>
            ''' Counts consecutive non-leaf rows from the start row until the first leaf and
            ''' subtracts that from the grid's CollapseLevel. Example: CollapseLevel 3, start row a
            ''' group header with one more header below it and then a leaf: count 2, result 1. With
            ''' pRow -1 and nothing selected it returns -1.
            ''' </summary>
            Public Shared Function GetRowCollapseLevel(ByRef pGrid As SAPbouiCOM.Grid, Optional ByVal pRow As Integer = -1) As Integer
                '--- This function returns the collapse level of the specified grid row ---'
                '------------------------------------- Parameters -------------------------------------'
                ' pGrid    : Object of the grid, which is transfered ByRef
                ' pRow     : The row, for which the collapse level should be returned, not transfered
                '           the default value is -1, the selected row is taken.
                '--------------------------------------------------------------------------------------' 

                Dim CollapseCount As Integer
                Dim Index As Integer

                Try
                    CollapseCount = 0
                    If pRow = -1 Then
                        If pGrid.Rows.SelectedRows.Count = 0 Then
                            GetRowCollapseLevel = -1
                            Exit Function

                        End If
                        '-------------------------
                        For Index = pGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder) To pGrid.Rows.Count
                            If pGrid.Rows.IsLeaf(Index) Then Exit For
                            CollapseCount += 1
                        Next
                        GetRowCollapseLevel = pGrid.CollapseLevel - CollapseCount
                    Else
                        '-------------------------
                        For Index = pRow To pGrid.Rows.Count
                            If pGrid.Rows.IsLeaf(Index) Then Exit For
                            CollapseCount += 1
                        Next
                        GetRowCollapseLevel = pGrid.CollapseLevel - CollapseCount
                    End If  '* If pRow = -1 *'

                Catch ex As Exception
                    ' Only the original message is carried, prefixed with the function's path.
                    Throw New Exception("SBOTools.UI.Grid.GetRowCollapseLevel : " & ex.Message)
                End Try
            End Function

            ''' <summary>
            ''' Scans from iGridRow itself, so a leaf row passed in is returned as is; if no leaf is
            ''' found, the function returns its default value 0.
            ''' </summary>
            Public Shared Function GetLeafOfRow(ByRef pGrid As SAPbouiCOM.Grid, ByVal iGridRow As Integer) As Integer
                '--- This function returns the first leaf line of a parent row ---'
                '------------------------------------- Parameters -------------------------------------'
                ' pGrid            : Object of the grid, which is transfered ByRef
                ' iGridRow      : The first leaf row will be returned, which is coming after this row, not transfered
                '--------------------------------------------------------------------------------------' 

                '-- Variable 
                Dim lcount As Integer

                Try

                    For lcount = iGridRow To pGrid.Rows.Count - 1
                        If pGrid.Rows.IsLeaf(lcount) Then
                            GetLeafOfRow = lcount
                            Exit Function
                        End If
                    Next

                Catch ex As Exception
                    Throw New Exception("SBOTools.UI.Grid.GetLeafOfRow : " & ex.Message)
                End Try

            End Function

            ''' <summary>
            ''' Sets Editable on every column to pVal, in index order.
            ''' </summary>
            Public Shared Sub EditableAllColumns(ByRef pGrid As SAPbouiCOM.Grid, ByVal pVal As Boolean)
                '--- Edit all columns by Grid ---'
                '------------------------------------- Parameters -------------------------------------'
                ' pGrid       : Object of the grid, which is transfered ByRef
                ' pVal        : True/False
                '--------------------------------------------------------------------------------------' 

                '-- Variable 
                Dim Index As Integer

                Try
                    For Index = 0 To pGrid.Columns.Count - 1
                        pGrid.Columns.Item(Index).Editable = pVal
                    Next

                Catch ex As Exception
                    Throw New Exception("SBOTools.UI.Grid.EnabledAllColumns : " & ex.Message)
                End Try

            End Sub

        End Class

#End Region


        Partial Public Class DataTable
            ''' <summary>
            ''' The wrapped form data table, set by either constructor.
            ''' </summary>
            Private oDataTable As SAPbouiCOM.DataTable
            ''' <summary>
            ''' When this dictionary has entries, ExecuteQuery passes the data table's result
            ''' through CopyFrom.
            ''' </summary>
            Public Property SpecificColFormat As New Dictionary(Of String, SAPbouiCOM.BoFieldsType)

            Public Sub New(ByRef pDataTable As SAPbouiCOM.DataTable)
                Me.oDataTable = pDataTable
            End Sub
            ''' <summary>
            ''' Looks the table up on the form by form UID and data table UID.
            ''' </summary>
            Public Sub New(ByVal pformUID As String, ByVal pDataTableUID As String)
                Me.oDataTable = SBOforms.Item(pformUID).DataSources.DataTables.Item(pDataTableUID)
            End Sub
            ''' <summary>
            ''' With no ADO connection, the query runs in the form data table itself and is copied
            ''' again only if SpecificColFormat has entries. With a connection, the query runs over
            ''' ADO into a System.Data.DataTable, which is then copied with CopyFrom.
            ''' </summary>
            Public Sub ExecuteQuery(pQuery As String, Optional pADOCN As ADODB.Connection = Nothing)
                Dim oDIObjects As SBOTools.DI.BusinessObjectManager
                Dim oCompany As SAPbobsCOM.Company = Nothing
                oDIObjects = New SBOTools.DI.BusinessObjectManager(oCompany)

                Try
                    Dim chrono As New clsChrono(True, True)
                    Dim ADODT As System.Data.DataTable
                    If pADOCN Is Nothing Then
                        Me.oDataTable.ExecuteQuery(pQuery)
                        If SpecificColFormat.Count <> 0 Then
                            Me.CopyFrom(Me.oDataTable)
                        End If
                    Else
                        ADODT = ADOTools.QueryToDataTable(pQuery, pADOCN, "")
                        Me.CopyFrom(ADODT)
                    End If

                Finally
                    ' The business object manager is disposed in the Finally block whether the
                    ' query succeeds or throws.
                    If oDIObjects IsNot Nothing Then
                        oDIObjects.Dispose()
                    End If
                End Try
            End Sub


        End Class
    End Class
End Class
