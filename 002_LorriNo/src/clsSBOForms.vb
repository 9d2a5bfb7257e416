' Binds an SAP Business One UI form to a user table through the DI API. A subclass of clsSBOForms
' handles the form's events and can create a clsAutoManage for it. That helper copies every user
' data source on the form to and from the table's Code, Name and U_ fields. It adds and updates
' records inside a transaction and steps through records with the browse menus. It also builds and
' attaches a formatted search to the key item. Every data source UID is matched to the column of
' the same name, with "U_" added except for Code and Name.
Imports System.Xml
Imports SAPbobsCOM
Imports SAPbouiCOM
Public MustInherit Class clsSBOForms
    Friend Shared cptForm As Integer
    ''' <summary>
    ''' The live UI form; clsAutoManage reads its data sources, items and mode through this field,
    ''' so it must be set before a clsAutoManage is created.
    ''' </summary>
    Public SBOForm As SAPbouiCOM.Form
    ''' <summary>
    ''' Key under which this object is held in SBOTools.UI.Forms.htForms; Remove uses it to drop the
    ''' entry.
    ''' </summary>
    Public FormUID As String

    Public CFLAutoManaged As Boolean = False
    Public AutoManaged As Boolean = False


    Public PickerClicked As Boolean = False
    Public PickerClicked_ItemUID As String = ""
    Public PickerClicked_ColUID As String = ""
    Public PickerClicked_Row As Integer = 0

    ''' <summary>
    ''' Stays Nothing until a subclass creates a clsAutoManage for its form.
    ''' </summary>
    Public AutoManage As clsAutoManage = Nothing


    ''' <summary>
    ''' Event entry points each subclass must supply; the ByRef bubble flags let a handler change
    ''' the value its caller sees.
    ''' </summary>
    Public MustOverride Sub ItemEvent(ByRef pEvent As Object, ByRef pBubbleEvent As Boolean)
    Public MustOverride Sub FormDataEvent(ByRef BusinessObjectInfo As Object, ByRef BubbleEvent As Boolean)
    Public MustOverride Sub MenuEvent(ByRef pVal As Object, ByRef BubbleEvent As Boolean)
    Public MustOverride Sub PickerEvent(ByVal pItemUID As String, ByVal pColUID As String, ByVal pRowUID As String)

    ''' <summary>
    ''' Subclasses load their form and return a string, optionally for a given form UID.
    ''' </summary>
    Public MustOverride Function Load(Optional ByVal pFormUID As String = "") As String


    ''' <summary>
    ''' Drops only the registry entry; the UI form itself is left open.
    ''' </summary>
    Public Sub Remove()
        SBOTools.UI.Forms.htForms.Remove(FormUID)
    End Sub

    ''' <summary>
    ''' Closes the UI form, then unregisters it. A failure in either step is logged at level 1 and
    ''' not rethrown. If Close throws, Remove is skipped and the entry stays in htForms.
    ''' </summary>
    Public Sub Close()
        Try
            Me.SBOForm.Close()
            Me.Remove()
        Catch ex As Exception
            Call SBOTools.AddLog(My.Application.Info.ProductName & " : Une exception non critique s'est produite lors du SBOForm.Close de la form " & FormUID & " : " & ex.Message & ex.StackTrace, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the form's user data sources in step with one user table. Data source UIDs must match
    ''' table columns: "Code", "Name", or a user field name without its "U_" prefix.
    ''' </summary>
    Public Class clsAutoManage
        Public MyForm As clsSBOForms
        Public UserTable As String
        ''' <summary>
        ''' Data source UID that identifies a record. With "Code" it is the table key itself;
        ''' otherwise it names a user field U_&lt;KeyField&gt; that is looked up to find the Code.
        ''' </summary>
        Public KeyField As String = "Code"
        ''' <summary>
        ''' UniqueID of the edit or combo item bound to KeyField; empty until CheckKeyField_ItemName
        ''' resolves it, then reused.
        ''' </summary>
        Public KeyField_ItemName As String = ""
        ''' <summary>
        ''' Read by Save only when KeyField is "Code": an empty Code is then filled with the next
        ''' number instead of failing.
        ''' </summary>
        Public CodeAuto As Boolean = True
        ''' <summary>
        ''' When set, Save copies Code into an empty Name.
        ''' </summary>
        Public NameAuto As Boolean = True
        Public AutoSave As Boolean = True
        Public AutoNew As Boolean = True
        Public AutoSearch As Boolean = True
        Public AutoBrowse As Boolean = True
        ''' <summary>
        ''' The form's TypeEx, taken in New; it names the formatted search and tags log and status
        ''' messages.
        ''' </summary>
        Public FormType As String = ""

        ''' <summary>
        ''' Set of the table's user field names (with "U_"), used to skip data sources that have no
        ''' matching column.
        ''' </summary>
        Private htChampsTable As Hashtable
        ''' <summary>
        ''' Builds the field set on first use and reuses it afterwards, so fields added to the table
        ''' later are not seen by this instance.
        ''' </summary>
        Private Sub CheckhtChampsTable()
            Dim oUsrTable As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)
            Dim oSPFields As SAPbobsCOM.Fields = oUsrTable.UserFields.Fields
            If htChampsTable Is Nothing Then
                htChampsTable = New Hashtable
                For CptField As Integer = 0 To oSPFields.Count - 1
                    htChampsTable.Add(oSPFields.Item(CptField).Name, oSPFields.Item(CptField).Name)
                Next
            End If
        End Sub

        ''' <summary>
        ''' pMyForm.SBOForm must already be set. The constructor throws if no edit or combo item on
        ''' the form is bound to the key data source.
        ''' </summary>
        Public Sub New(ByVal pMyForm As clsSBOForms, ByVal pUserTable As String, Optional ByVal pKeyField As String = "Code")
            MyForm = pMyForm
            FormType = MyForm.SBOForm.TypeEx

            UserTable = pUserTable
            KeyField = pKeyField
            ' Resolving the key item here makes a missing binding fail at creation rather than at
            ' the first Load or Search.
            CheckKeyField_ItemName()

            ' Turns on the first, previous, next and last menus, which the Move methods serve.
            EnableBrowseMenus()
        End Sub

        ''' <summary>
        ''' Writes the form's data sources into the table and returns the DI API code of Add or
        ''' Update, or -1 when the key is empty. It opens and closes its own transaction only when
        ''' none is already open; inside a caller's transaction, commit or rollback is left to the
        ''' caller.
        ''' </summary>
        Public Function Save() As Integer
            Dim DSs As SAPbouiCOM.UserDataSources = MyForm.SBOForm.DataSources.UserDataSources
            Dim ReturnCode As Integer
            Dim oTable As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)
            Dim oSPFields As SAPbobsCOM.Fields = oTable.UserFields.Fields
            ' Sampled before any work so the three exit paths end only a transaction this call
            ' began.
            Dim bInTransaction As Boolean = SBOTools.SBOcomp.InTransaction
            If Not bInTransaction Then
                SBOTools.StartTransaction()
            End If
            Try
                SBOTools.LastErrorString = ""

                Dim bFound As Boolean = False
                ' Code key: an existing Code means update. An unknown or empty Code means add, and
                ' an empty Code needs CodeAuto.
                If KeyField = "Code" Then
                    bFound = oTable.GetByKey(DSs.Item(KeyField).ValueEx)
                    If Not bFound Then
                        oTable.Code = DSs.Item("Code").ValueEx
                        If oTable.Code = "" Then
                            If CodeAuto Then
                                ' Next code is the highest numeric Code plus one, padded to eight
                                ' digits: with max 41 it becomes "00000042", and with an empty
                                ' table it is "00000001". The padding makes text order match
                                ' numeric order, which the Move methods rely on.
                                oTable.Code = Format(CInt(SBOTools.GetSelect("SELECT ISNULL(MAX(CAST(Code AS INT)),0)+1  FROM [@" & UserTable & "]")), "00000000")
                                DSs.Item("Code").ValueEx = oTable.Code
                            Else
                                If Not bInTransaction Then
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                End If
                                SBOTools.LastErrorString = KeyField & " non renseigné."
                                ' -1 is returned when the key is empty: Code with CodeAuto off, or
                                ' a custom key. Callers read the reason from LastErrorString.
                                Return -1
                            End If
                        End If
                    End If
                Else
                    ' A custom key must have a value; unlike the Code path, CodeAuto plays no part
                    ' here.
                    If DSs.Item(KeyField).ValueEx = "" Then
                        If Not bInTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.LastErrorString = KeyField & " non renseigné."
                        Return -1
                    End If
                    ' Finds the record by U_<KeyField>. No match means a new record, with a
                    ' generated Code as in the Code path.
                    Dim NewCode As String = SBOTools.GetSelect("SELECT Code FROM [@" & UserTable & "] WHERE [U_" & KeyField & "]='" & ObsaTix.Objets.StrClean(DSs.Item(KeyField).ValueEx) & "'")
                    If NewCode <> "" Then
                        bFound = oTable.GetByKey(NewCode)
                    Else
                        bFound = False
                    End If
                    If Not bFound Then
                        NewCode = Format(CInt(SBOTools.GetSelect("SELECT ISNULL(MAX(CAST(Code AS INT)),0)+1  FROM [@" & UserTable & "]")), "00000000")
                        oTable.Code = NewCode
                    End If
                End If
                ' Needed before the loop below, which tests every data source against the field
                ' set.
                CheckhtChampsTable()

                Dim sKey As String, sVal As String
                ' Each data source whose UID is Name or a known user field is copied; Code and
                ' unknown UIDs are skipped, because the key was set above.
                For CptField As Integer = 0 To DSs.Count - 1

                    sKey = DSs.Item(CptField).UID
                    sVal = DSs.Item(CptField).ValueEx

                    If sKey = "Name" Then
                        oTable.Name = sVal
                    Else
                        sKey = "U_" & sKey
                        If htChampsTable.ContainsKey(sKey) Then
                            ' Date sources hold display strings, so they are converted with
                            ' SBOTools.DStr2Date before being stored.
                            If DSs.Item(CptField).DataType = SAPbouiCOM.BoDataType.dt_DATE Then
                                oSPFields.Item(sKey).Value = SBOtools.DStr2Date(sVal)
                            Else
                                oSPFields.Item(sKey).Value = sVal
                            End If
                        End If
                    End If
                Next
                ' Runs after the loop, so Name is filled from Code only when the form gave no
                ' Name.
                If oTable.Name = "" AndAlso NameAuto Then
                    oTable.Name = oTable.Code
                End If
                ' bFound comes from the key lookup above, so an existing row is updated and a
                ' missing one added.
                If bFound Then
                    ReturnCode = oTable.Update()
                Else
                    ReturnCode = oTable.Add()
                End If
            Catch ex As Exception
                ' Save's own transaction is rolled back before the exception goes on to the caller.
                If Not bInTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw
            End Try

            ' Committed whatever ReturnCode holds, so the caller has to check the returned value
            ' itself.
            If Not bInTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            End If

            Return ReturnCode
        End Function

        ''' <summary>
        ''' Resets every user data source: numeric types to "0", all others to empty. An error on
        ''' one source is ignored, so the rest are still reset.
        ''' </summary>
        Public Sub Clear()
            Dim DSs As SAPbouiCOM.UserDataSources = Me.MyForm.SBOForm.DataSources.UserDataSources
            For CptField As Integer = 0 To DSs.Count - 1
                Try
                    Dim DS As SAPbouiCOM.UserDataSource = DSs.Item(CptField)
                    Select Case DS.DataType
                        Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_RATE, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_PERCENT
                            DS.ValueEx = "0"
                        Case Else
                            DS.ValueEx = ""
                    End Select
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Fills the form from one record and returns False if any field failed to convert. A
        ''' missing record throws.
        ''' </summary>
        Public Function Load(Optional ByVal pKeyVal As String = "") As Boolean
            Dim frm As SAPbouiCOM.Form = MyForm.SBOForm
            Dim DSs As SAPbouiCOM.UserDataSources = frm.DataSources.UserDataSources

            Dim sKeyValue As String

            Dim oTable As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)
            Dim oSPFields As SAPbobsCOM.Fields = oTable.UserFields.Fields
            Dim returnCode As Boolean = True
            sKeyValue = pKeyVal
            ' With no argument, the key currently shown on the form is reloaded.
            If sKeyValue = "" Then sKeyValue = DSs.Item(KeyField).ValueEx
            ' A custom key is turned into the table Code first, because GetByKey only accepts
            ' Code.
            If Me.KeyField <> "Code" Then
                sKeyValue = SBOTools.GetSelect("SELECT Code FROM [@" & UserTable & "] WHERE [U_" & KeyField & "]='" & ObsaTix.Objets.StrClean(sKeyValue) & "'")
            End If
            ' The message shows pKeyVal as passed, which is empty when the form's own key was
            ' used.
            If Not oTable.GetByKey(sKeyValue) Then
                Throw New Exception("Impossible d'accéder à l'enregistrement " & pKeyVal & " : " & SBOTools.SBOcomp.GetLastErrorDescription())
            End If
            CheckhtChampsTable()

            ' Freezing keeps the form from redrawing for each field set in the loop.
            frm.Freeze(True)
            Dim sKey As String, sVal As String
            For CptField As Integer = 0 To DSs.Count - 1
                Dim DS As SAPbouiCOM.UserDataSource = DSs.Item(CptField)
                sKey = DS.UID

                If sKey = "Code" Then
                    DS.ValueEx = oTable.Code
                ElseIf sKey = "Name" Then
                    DS.ValueEx = oTable.Name
                Else
                    sKey = "U_" & sKey
                    If htChampsTable.ContainsKey(sKey) Then
                        sVal = ""
                        Try
                            sVal = CStr(oSPFields.Item(sKey).Value)

                            Select Case DS.DataType
                                Case SAPbouiCOM.BoDataType.dt_DATE
                                    ' An empty date field comes back as the text "00:00:00"; it is
                                    ' shown as an empty date instead of being parsed.
                                    If sVal = "00:00:00" Then
                                        DS.ValueEx = ""
                                    Else
                                        DS.ValueEx = SBOtools.Date2Str(CDate(sVal))
                                    End If
                                Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_RATE, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_PERCENT
                                    ' Str puts a leading space before non-negative numbers, so
                                    ' Trim is needed before the value goes into the data source.
                                    sVal = Trim(Str(ObsaTix.Objets.xVal(sVal)))
                                    DS.ValueEx = sVal
                                Case Else
                                    DS.ValueEx = sVal
                            End Select
                        Catch ex As Exception
                            ' A bad field is reported in the status bar and marks the load as
                            ' partial; the loop goes on with the remaining fields.
                            SBOTools.LastErrorString = ex.Message
                            SBOTools.LastErrorSource = ex.StackTrace
                            SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : " & Me.FormType & "." & sKey & "='" & sVal & "' : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            returnCode = False
                        End Try
                    End If
                End If
            Next
            ' Setting the values puts the form into update mode; OK mode marks the loaded record
            ' as unchanged.
            If frm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then frm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

            ' The subclass hook runs while the form is still frozen, with False if any field
            ' failed.
            MyForm.OnAutoManageLoad(returnCode)

            ' Unfreezing comes before the key item is changed, and failures there are only logged
            ' at level 2.
            frm.Freeze(False)
            Try
                Me.CheckKeyField_ItemName()

                Dim oitem As SAPbouiCOM.Item = frm.Items.Item(Me.KeyField_ItemName)
                ' The item is made inactive before Enabled is set to False, so the key of a loaded
                ' record cannot be edited.
                oitem.Specific.Active = False
                oitem.Enabled = False
                oitem = Nothing
            Catch ex As Exception
                Call SBOTools.AddLog(My.Application.Info.ProductName & " : " & MyForm.SBOForm.TypeEx & ".AutoManage.Load : " & ex.Message & ex.StackTrace, 2)
            End Try
            Return returnCode
        End Function

        ''' <summary>
        ''' Query-by-example over the table: each filled data source becomes a LIKE filter, and the
        ''' matches decide what happens next.
        ''' </summary>
        Private Sub oldSearchAndLoad()
            Dim DSs As SAPbouiCOM.UserDataSources = MyForm.SBOForm.DataSources.UserDataSources
            Dim oTable As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)
            Dim oSPFields As SAPbobsCOM.Fields = oTable.UserFields.Fields


            Dim htChampsTable As New Hashtable
            For CptField As Integer = 0 To oSPFields.Count - 1
                htChampsTable.Add(oSPFields.Item(CptField).Name, oSPFields.Item(CptField).Name)
            Next
            Dim jListeChamps As String = "SELECT Code, "
            Dim jFrom As String = " FROM [@" & UserTable & "] WHERE 1=1 "
            Dim sKey As String
            Dim sVal As String
            For CptField As Integer = 0 To DSs.Count - 1
                sKey = DSs.Item(CptField).UID
                sVal = DSs.Item(CptField).ValueEx
                ' The entered value is turned into a LIKE pattern by SBOTools.Recherche2SQL before
                ' it goes into the WHERE clause.
                sVal = SBOTools.Recherche2SQL(sVal)
                If sKey = "Code" Then
                    If sVal <> "" Then
                        jFrom &= " AND Code LIKE '" & sVal & "'"
                    End If

                ElseIf sKey = "Name" Then
                    jListeChamps &= "Name, "
                    If sVal <> "" Then
                        jFrom &= " AND Name LIKE '" & sVal & "'"
                    End If

                Else
                    sKey = "U_" & sKey
                    ' Only real user fields are selected. A "%" or empty value adds no filter for
                    ' them, though the column is still selected.
                    If htChampsTable.Contains(sKey) Then
                        jListeChamps &= "[" & sKey & "], "
                        If sVal <> "%" AndAlso sVal <> "" Then
                            jFrom &= " AND [" & sKey & "] LIKE '" & sVal & "'"
                        End If
                    End If
                End If
            Next
            ' Removes the trailing ", " left by the last column added to the select list.
            Dim sQuery As String = jListeChamps.Substring(0, jListeChamps.Length - 2) & jFrom
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(sQuery)
            ' One match loads at once. Several matches open frmSelect and fill its grid "ZeGrid"
            ' with the same query. No match gives a status bar message.
            If oRecordSet.RecordCount = 1 Then
                Dim sFoundKey As String
                If KeyField = "Code" Then
                    sFoundKey = CStr(oRecordSet.Fields.Item("Code").Value)
                Else
                    sFoundKey = CStr(oRecordSet.Fields.Item("U_" & KeyField).Value)
                End If
                Marshal.ReleaseComObject(oRecordSet)
                Load(sFoundKey)
            ElseIf oRecordSet.RecordCount > 1 Then
                Marshal.ReleaseComObject(oRecordSet)
                Dim FormUID As String = SBOTools.UI.Forms.LoadFromXML("frmSelect.srf", "")
                Dim frmS As SAPbouiCOM.Form = SBOTools.SBOforms.Item(FormUID)
                frmS.Title = "Recherche " & MyForm.SBOForm.Title
                CType(frmS.Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(sQuery)
            Else
                SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : " & MyForm.SBOForm.Title & " : Aucun enregistrement trouvé.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            End If
        End Sub

        ''' <summary>
        ''' Makes sure the key item and its formatted search exist, then opens the search through
        ''' the key item's picker.
        ''' </summary>
        Public Sub Search()
            Dim nFT As String = "Search " & Me.FormType
            Me.CheckKeyField_ItemName()
            Me.CheckSearchQuery()
            Call CType(Me.MyForm.SBOForm.Items.Item(Me.KeyField_ItemName).Specific, SAPbouiCOM.EditText).ClickPicker()
        End Sub

        ''' <summary>
        ''' Builds the formatted search "Search &lt;FormType&gt;" unless it is already in OUQR;
        ''' pForceRebuild rebuilds it anyway.
        ''' </summary>
        Public Sub CheckSearchQuery(Optional ByVal pForceRebuild As Boolean = False)
            Dim nFT As String = ObsaTix.Objets.StrClean("Search " & Me.FormType)
            ' GetSelect must return "1" for an existing query; any other value leads to a build.
            If pForceRebuild OrElse SBOTools.GetSelect("SELECT 1 FROM OUQR WHERE QName='" & nFT & "'") <> "1" Then
                CheckhtChampsTable()

                Dim itId As String
                Dim sTableField As String
                ' The key column comes first in the select list; every other bound field is added
                ' after it.
                Dim jListeChamps As String = "SELECT " & Me.KeyField
                Dim jFrom As String = " FROM [@" & Me.UserTable & "] WHERE 1=1"
                Dim it As SAPbouiCOM.Item
                Dim itms As SAPbouiCOM.Items = MyForm.SBOForm.Items
                For scpt As Integer = 0 To itms.Count - 1
                    it = itms.Item(scpt)

                    itId = ""
                    Try
                        Select Case it.Type
                            Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                                itId = CType(it.Specific, SAPbouiCOM.EditText).DataBind.Alias
                            Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                                itId = CType(it.Specific, SAPbouiCOM.ComboBox).DataBind.Alias
                        End Select
                    Catch ex As Exception
                    End Try
                    ' Only edit and combo items give an alias; others keep itId empty and are
                    ' skipped. Code and Name are used as they are, and other aliases need "U_".
                    If itId = "Code" OrElse itId = "Name" Then
                        sTableField = itId
                    Else
                        sTableField = "U_" & itId
                    End If
                    If itId <> "" AndAlso (itId = "Code" OrElse itId = "Name" OrElse Me.htChampsTable.ContainsKey(sTableField)) Then
                        ' The key column was put in the select list first, so it is not added
                        ' again.
                        If itId <> Me.KeyField Then
                            jListeChamps &= ", " & sTableField
                        End If

                        ' The alias must also name a user data source on the form; its type
                        ' chooses the numeric or text filter.
                        Select Case MyForm.SBOForm.DataSources.UserDataSources.Item(itId).DataType
                            Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_RATE, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_PERCENT
                                ' $[$<item>.0.NUMBER] is the formatted-search reference to the
                                ' item's number on the calling form. Zero means no filter;
                                ' otherwise asterisks are removed and the value is wrapped in %,
                                ' so "*12*" matches "%12%".
                                itId = "$[$" & it.UniqueID & ".0.NUMBER]"
                                jFrom &= " AND ((" & itId & "=0) OR ([" & sTableField & "] LIKE '%'+REPLACE(" & itId & ", '*','')+'%'))"
                            Case Else
                                ' Text version of the same filter: an empty item adds no
                                ' condition, and "*Par" becomes LIKE '%Par%'.
                                itId = "$[$" & it.UniqueID & ".0.0]"
                                jFrom &= " AND ((ISNULL(" & itId & ",'')='') OR ([" & sTableField & "] LIKE '%'+REPLACE(" & itId & ", '*','')+'%'))"
                        End Select
                    End If
                Next
                itms = Nothing
                Dim jQuery As String = jListeChamps & jFrom
                SBOTools.AddLog(My.Application.Info.ProductName & " : (re)Build " & nFT & " = " & jQuery, SBOTools.BoLogsSeverity.logMidinf)

                ' Stores the query and attaches it to the key item of this form type, so
                ' ClickPicker in Search opens it.
                SBOTools.CheckFormatedSearch("IXVINOR_SBOTools", nFT, jQuery, Me.FormType, Me.KeyField_ItemName, "-1", Nothing, pForceRebuild)
            End If
        End Sub

        ''' <summary>
        ''' Finds the first edit or combo item whose DataBind.Alias equals KeyField and keeps its
        ''' UniqueID. Later calls return at once while the name is set.
        ''' </summary>
        Public Sub CheckKeyField_ItemName()
            If Me.KeyField_ItemName = "" Then
                Dim itms As SAPbouiCOM.Items = Me.MyForm.SBOForm.Items
                Dim it As SAPbouiCOM.Item
                Dim sR As String
                Dim CptItem As Integer = 0
                Dim bOK As Boolean = False
                it = Nothing
                ' The loop stops on the first match, so `it` still holds the matching item when
                ' the loop ends.
                Do While CptItem <= itms.Count - 1 AndAlso Not bOK
                    it = itms.Item(CptItem)
                    Select Case it.Type
                        Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                            sR = CType(it.Specific, SAPbouiCOM.EditText).DataBind.Alias
                            bOK = (sR = Me.KeyField)
                        Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                            sR = CType(it.Specific, SAPbouiCOM.ComboBox).DataBind.Alias
                            bOK = (sR = Me.KeyField)
                    End Select
                    CptItem += 1
                Loop
                If bOK Then
                    Me.KeyField_ItemName = it.UniqueID
                Else
                    ' Having no item bound to the key is fatal for New, Search and
                    ' CheckSearchQuery; Load only logs it.
                    Throw New Exception("Impossible de trouver un item associé à la datasource " & Me.KeyField)
                End If
                itms = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Enables or disables, all together, the four navigation menus that the Move methods
        ''' serve.
        ''' </summary>
        Public Sub EnableBrowseMenus(Optional ByVal pEnable As Boolean = True)
            MyForm.SBOForm.EnableMenu(SBOTools.MenuStrings.MenuPremier, pEnable)
            MyForm.SBOForm.EnableMenu(SBOTools.MenuStrings.MenuPrecedent, pEnable)
            MyForm.SBOForm.EnableMenu(SBOTools.MenuStrings.MenuSuivant, pEnable)
            MyForm.SBOForm.EnableMenu(SBOTools.MenuStrings.MenuDernier, pEnable)
        End Sub

        ''' <summary>
        ''' Loads the lowest non-empty key. The comparison is on text, which matches numeric order
        ''' for eight-digit Codes.
        ''' </summary>
        Public Sub MoveFirst()
            Dim KF As String = Me.KeyField
            ' Code and Name are real columns; any other key is the user field U_<KeyField>.
            If Me.KeyField <> "Code" And Me.KeyField <> "Name" Then
                KF = "U_" & Me.KeyField
            End If
            ' When the table is empty GetSelect gives no key, and Load then falls back to the
            ' form's current key or throws.
            Me.Load(SBOTools.GetSelect("SELECT MIN([" & KF & "]) FROM [@" & Me.UserTable & "] WHERE ISNULL([" & KF & "],'')<>''"))
        End Sub

        ''' <summary>
        ''' Loads the highest key below the one on the form, wrapping to the last record when there
        ''' is none; with "00000042" shown it loads "00000041".
        ''' </summary>
        Public Sub MovePrevious()
            Dim KF As String = Me.KeyField
            If Me.KeyField <> "Code" And Me.KeyField <> "Name" Then
                KF = "U_" & Me.KeyField
            End If
            ' The current key comes from the data source, not the table, so unsaved edits to it
            ' change where the step starts.
            Dim Q As String = "SELECT MAX([" & KF & "]) FROM [@" & Me.UserTable & "] WHERE [" & KF & "]<'" & ObsaTix.Objets.StrClean(MyForm.SBOForm.DataSources.UserDataSources.Item(Me.KeyField).ValueEx) & "'"
            Dim RC As String = SBOTools.GetSelect(Q)
            If RC <> "" Then
                Me.Load(RC)
            Else
                ' Wraps around: from the first record, Previous goes to the last.
                Me.MoveLast()
            End If
        End Sub

        Public Sub MoveNext()
            Dim KF As String = Me.KeyField
            If Me.KeyField <> "Code" And Me.KeyField <> "Name" Then
                KF = "U_" & Me.KeyField
            End If
            ' Mirror of MovePrevious: the lowest key above the current one.
            Dim Q As String = "SELECT MIN([" & KF & "]) FROM [@" & Me.UserTable & "] WHERE [" & KF & "]>'" & ObsaTix.Objets.StrClean(MyForm.SBOForm.DataSources.UserDataSources.Item(Me.KeyField).ValueEx) & "'"
            Dim RC As String = SBOTools.GetSelect(Q)
            If RC <> "" Then
                Me.Load(RC)
            Else
                ' Wraps around: from the last record, Next goes to the first.
                Me.MoveFirst()
            End If
        End Sub

        ''' <summary>
        ''' Loads the highest key. Unlike MoveFirst there is no empty-value filter here; MAX ignores
        ''' NULLs.
        ''' </summary>
        Public Sub MoveLast()
            Dim KF As String = Me.KeyField
            If Me.KeyField <> "Code" And Me.KeyField <> "Name" Then
                KF = "U_" & Me.KeyField
            End If
            ' The value found is passed to Load, which turns a custom key into its Code.
            Me.Load(SBOTools.GetSelect("SELECT MAX([" & KF & "]) FROM [@" & Me.UserTable & "]"))
        End Sub

    End Class
    ''' <summary>
    ''' Hook called by clsAutoManage.Load once the fields are filled, while the form is still
    ''' frozen; pLoadOk is False if any field failed. The base version does nothing.
    ''' </summary>
    Public Overridable Sub OnAutoManageLoad(ByVal pLoadOk As Boolean)

    End Sub

End Class
