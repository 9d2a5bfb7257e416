Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml

Partial Public Class SBOTools



    ''' <summary>
    ''' Récupération de la FormID associée à une table utilisateur passée en paramètre
    ''' </summary>
    ''' <param name="pUserTable">Nom de la table utilisateur</param>
    ''' <returns>FormID associée</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUserTableFormID(ByVal pUserTable As String) As String

        Dim oRecordSet As SAPbobsCOM.Recordset ' Recordset servant à intéroger la base et à renvoyer la FormID
        Dim vTableName As String = pUserTable

        ' Callers may pass the name with or without "@", and both reach the same lookup.
        If vTableName.StartsWith("@") Then
            vTableName = vTableName.Substring(1)
        End If

        oRecordSet = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' The form ID of a user table is 11000 plus its TblNum in OUTB, returned as text. For
        ' example, TblNum 5 gives "11005". The lookup compares against the table name without its
        ' "@" prefix.
        oRecordSet.DoQuery("SELECT CAST(11000+""TblNum"" AS VARCHAR(5)) AS ""FormID"" FROM ""OUTB"" WHERE ""TableName""='" & ObsaTix.Objets.StrClean(vTableName) & "'")

        ' No row means the table does not exist. The recordset is released before throwing, as it
        ' is on the normal path.
        If oRecordSet.EoF Then
            Marshal.ReleaseComObject(oRecordSet)
            Throw New Exception("Table utilisateur '" & pUserTable & "' inexistante")
        End If

        ' Only the first field of the first row is read.
        GetUserTableFormID = oRecordSet.Fields.Item(0).Value

        Marshal.ReleaseComObject(oRecordSet)

    End Function

    ''' <summary>
    ''' Permet de recharger la liste associée à un formulaire à partir d'une ligne de la table système
    ''' Fonctionne seulement en mode recherche pour l'instant (à étendre en mode création et à extraire la clé primaire
    ''' de manière automatique - pas facile sur les tables liens)
    ''' </summary>
    ''' <param name="pformUID">Form concerné</param>
    ''' <param name="ItemKey">Elément à sélectionner pour recharger le form</param>
    ''' <remarks></remarks>
    Public Sub ReLoadForm(ByVal pformUID As String, Optional ByVal ItemKey As String = "8")

        ' Only OK and view modes reload. In any other mode the call does nothing.
        If SBOforms.Item(pformUID).Mode = BoFormMode.fm_OK_MODE Or SBOforms.Item(pformUID).Mode = BoFormMode.fm_VIEW_MODE Then

            ' The key is captured before switching to find mode. It is then written back into the
            ' same item, and item "1" is clicked to run the search.
            Dim vCle As String = SBOforms.Item(pformUID).Items.Item(ItemKey).Specific.String
            SBOforms.Item(pformUID).Select()

            SBOforms.Item(pformUID).Mode = BoFormMode.fm_FIND_MODE

            SBOforms.Item(pformUID).Items.Item(ItemKey).Specific.String = vCle
            SBOforms.Item(pformUID).Items.Item("1").Click(BoCellClickType.ct_Regular)

        End If

    End Sub

    ''' <summary>
    ''' Sélection / déselection de la ligne "pRow" d'une grille "pGrid", en prennant en compte toutes les configurations mono et multi-selection.
    ''' </summary>
    ''' <param name="pGrid">Grille à sélectionner</param>
    ''' <param name="pRow">Ligne à (des)selectionner</param>
    ''' <remarks>'SBOTOOLS.SelectGridRow(pGrid, e), ou e est un evenement MouseClick ou MouseDown sur une grille.</remarks>
    Public Shared Sub SelectGridRow(ByRef pGrid As SAPbouiCOM.Grid, ByVal pEvent As SAPbouiCOM.ItemEvent)

        ' Clicking the selected row empties the selection. Clicking any other row replaces the
        ' selection with that row.
        If pGrid.SelectionMode = BoMatrixSelect.ms_Single Then 'Selection unique

            If pGrid.Rows.IsSelected(pEvent.Row) Then 'Ligne déjà sélectionnée
                pGrid.Rows.SelectedRows.Clear()
            Else ' Ligne non sélectionnée
                pGrid.Rows.SelectedRows.Clear()
                pGrid.Rows.SelectedRows.Add(pEvent.Row)
            End If

        ElseIf pGrid.SelectionMode = BoMatrixSelect.ms_Auto Then 'Selection multiple

            ' With no modifier the selection restarts, so the toggle below leaves only the clicked
            ' row selected.
            If pEvent.Modifiers = BoModifiersEnum.mt_None Then
                pGrid.Rows.SelectedRows.Clear()
            End If

            Dim vLastRow As Integer = -1
            ' The anchor is the most recently selected row in selection order, or -1 when nothing
            ' is selected.
            If pGrid.Rows.SelectedRows.Count >= 1 Then vLastRow = pGrid.Rows.SelectedRows.Item(pGrid.Rows.SelectedRows.Count - 1, BoOrderType.ot_SelectionOrder)

            ' A Modifiers value of 512 adds the range from the anchor row to the clicked row, both
            ' included. Any other value toggles only the clicked row. With 512 and no anchor,
            ' nothing changes. For example, anchor 7 and click 3 gives AddRange(3, 5), covering
            ' rows 3 to 7.
            If pEvent.Modifiers <> 512 Then
                If pGrid.Rows.IsSelected(pEvent.Row) Then 'Ligne déjà sélectionnée
                    pGrid.Rows.SelectedRows.Remove(pEvent.Row)
                Else ' Ligne non sélectionnée
                    pGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            ElseIf vLastRow <> -1 Then
                If pEvent.Row < vLastRow Then
                    pGrid.Rows.SelectedRows.AddRange(pEvent.Row, 1 + vLastRow - pEvent.Row)
                Else
                    pGrid.Rows.SelectedRows.AddRange(vLastRow, 1 + pEvent.Row - vLastRow)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sélection / désélection de la ligne d'une grille, en prennant en compte toutes les configurations mono et multi-selection.
    ''' </summary>
    ''' <param name="pGrid">Grille à sélecitonner</param>
    ''' <param name="pRow">Ligne à sélectionner</param>
    ''' <param name="pSelected">Faux si on souhaite déselectionner</param>
    ''' <remarks>'SELECTGRIDROW_RECURS(pGrid, row, [False/True])'</remarks>
    Public Shared Sub SelectGridRow_Recurs(ByRef pGrid As SAPbouiCOM.Grid, ByVal pRow As Integer, ByVal pSelected As Boolean)

        ' In single mode the selection is cleared first, so pRow ends as the only selected row or
        ' nothing is selected.
        If pGrid.SelectionMode = BoMatrixSelect.ms_Single Then
            pGrid.Rows.SelectedRows.Clear()
        End If

        If pSelected Then
            pGrid.Rows.SelectedRows.Add(pRow)
        ElseIf pGrid.Rows.IsSelected(pRow) Then
            pGrid.Rows.SelectedRows.Remove(pRow)
        End If

        ' Child rows are visited only in ms_Auto mode. Otherwise only pRow changes.
        If pGrid.SelectionMode <> BoMatrixSelect.ms_Auto Then Return

        If Not pGrid.Rows.IsLeaf(pRow) Then
            ' The row is expanded before the scan below looks for its children.
            If Not pGrid.Rows.IsExpanded(pRow) Then pGrid.Rows.Expand(pRow)
            ' Only rows from pRow onward are checked for direct children. Each one recurses, so
            ' the whole subtree takes the same pSelected state.
            For i As Integer = pRow To pGrid.Rows.Count - 1
                If pGrid.Rows.GetParent(i) = pRow Then
                    SelectGridRow_Recurs(pGrid, i, pSelected)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Récupération d'un DataTable depuis un Recordset et des infos de structure spécifiques à SBO
    ''' </summary>
    ''' <param name="pTb">Recordset à convertir en DT</param>
    ''' <returns>DataTable correspondant</returns>
    ''' <remarks></remarks>
    Public Shared Function RecordsetToDatatable(ByVal pTb As SAPbobsCOM.Recordset) As System.Data.DataTable

        Dim vRes As New System.Data.DataTable
        Dim oFields As SAPbobsCOM.Fields = pTb.Fields
        Dim vColFin As Integer = oFields.Count - 1
        Dim i As Integer

        For i = 0 To vColFin
            With oFields.Item(i)
                Dim oDtColumn As New System.Data.DataColumn(.Name)
                ' Other field types keep the DataColumn default type, String.
                Select Case .Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                        oDtColumn.DataType = GetType(String)
                    Case SAPbobsCOM.BoFieldTypes.db_Float, SAPbobsCOM.BoFieldTypes.db_Numeric
                        oDtColumn.DataType = GetType(Double)
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        oDtColumn.DataType = GetType(Date)
                End Select
                vRes.Columns.Add(oDtColumn)
            End With
        Next

        Dim oDtRow As DataRow
        ' The recordset is rewound so rows already passed are included. It is left at EoF
        ' afterwards.
        pTb.MoveFirst()

        While pTb.EoF = False
            oDtRow = vRes.NewRow()
            For i = 0 To vColFin
                With oFields.Item(i)
                    oDtRow(.Name) = .Value
                End With
            Next
            vRes.Rows.Add(oDtRow)
            pTb.MoveNext()
        End While

        Return vRes

    End Function

    ''' <summary>
    ''' Création d'un DataTable depuis une grille
    ''' </summary>
    ''' <param name="pGrid">Grille de départ</param>
    ''' <returns>DT correspondant à la grille de départ</returns>
    ''' <remarks></remarks>
    Public Shared Function GridToDataTable(ByRef pGrid As SAPbouiCOM.Grid) As System.Data.DataTable

        Dim vRes As New System.Data.DataTable

        With pGrid.DataTable
            Dim vColCours As Integer
            Dim vColFin As Integer = .Columns.Count - 1
            Dim vRowCours As Integer
            Dim vRowFin As Integer = .Rows.Count - 1

            Dim oDtRow As DataRow

            For vColCours = 0 To vColFin
                Dim oDtColumn As New System.Data.DataColumn(.Columns.Item(vColCours).Name)
                Select Case .Columns.Item(vColCours).Type
                    ' Types not listed keep the DataColumn default type, String.
                    Case BoFieldsType.ft_NotDefined, BoFieldsType.ft_AlphaNumeric, BoFieldsType.ft_Text
                        oDtColumn.DataType = GetType(String)
                    Case BoFieldsType.ft_Integer, BoFieldsType.ft_Float, BoFieldsType.ft_Quantity, BoFieldsType.ft_Price,
                         BoFieldsType.ft_Rate, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent, BoFieldsType.ft_Measure
                        oDtColumn.DataType = GetType(Double)
                    Case BoFieldsType.ft_Date
                        oDtColumn.DataType = GetType(Date)
                End Select
                vRes.Columns.Add(oDtColumn)
            Next

            For vRowCours = 0 To vRowFin
                oDtRow = vRes.NewRow()
                For vColCours = 0 To vColFin
                    ' GetValue takes the column index first, then the row index.
                    oDtRow(.Columns.Item(vColCours).Name) = .GetValue(vColCours, vRowCours)
                Next
                vRes.Rows.Add(oDtRow)
            Next

        End With

        Return vRes

    End Function

    Public Shared Function CheckInstall(ByVal pFichierO1UMD As String, Optional ByVal pAskUserConfirmation As Boolean = True,
                                        Optional ByVal pWaitForB1Notif As Boolean = True, Optional ByVal pUseB1ProgressBar As Boolean = True,
                                        Optional ByVal pUseB1StatusBar As Boolean = True, Optional ByVal pWinFormProgressBar As System.Windows.Forms.ProgressBar = _
                                        Nothing, Optional ByVal pWinFormLabel As System.Windows.Forms.Label = Nothing) As Boolean
        Dim oUDMDM As New SBOTools.DI.UserMetaDataDefinitionsManager
        Return oUDMDM.DoCheckInstall(pFichierO1UMD, pAskUserConfirmation, pWaitForB1Notif, pUseB1ProgressBar, pUseB1StatusBar, pWinFormProgressBar, pWinFormLabel)
    End Function

    ''' <summary>
    ''' Permet de supprimer d'une des structures XML utilisées pour alimenter les objets via DI les attributs de type
    ''' ReadOnly qui n'ont que faire de se retrouver dans l'objet DI et ne servent qu'à alléger la tâche du développeur
    ''' </summary>
    ''' <param name="pXMLDoc">Document XML à créer. Doit être instancié à la racine correcte avant l'appel</param>
    ''' <param name="pTypeObjSBO">Type de l'objet à importer. Assez smart pour gérer comme il faut les attributs de classes complexes comme SAPbobsCOM.Items</param>
    ''' <param name="pRacineXML">Racine du fichier xml de départ (en move les exemples fournis sont suffisants et la valeur par défaut convient)</param>
    ''' <param name="exclusions">Liste de propriétés en lecture seule à conserver (typiquement la clé de l'objet), sinon !</param>
    ''' <remarks></remarks>
    Public Shared Sub XMLRemoveReadOnly(ByRef pXMLDoc As Xml.XmlDocument, ByVal pTypeObjSBO As String, Optional ByVal pRacineXML As String = "/BOM/BO", _
                                       Optional ByRef exclusions As ArrayList = Nothing)

        Dim vAdresseAValider As String ' Adresse actuellement en traitement dans le fichier XML

        Try

            ' The object's fields are expected under pRacineXML/pTypeObjSBO/row, for example
            ' "/BOM/BO/Items/row".
            vAdresseAValider = pRacineXML & "/" & pTypeObjSBO & "/row"

            ' On commence par chercher la définition de l'objet demandé
            Dim oTypeObjet As Type = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)

            ' On passe en revue les propriétés de l'interface "I"&pTypeObjSBO
            For Each oInfoProp As Reflection.PropertyInfo In oTypeObjet.GetInterface("I" & pTypeObjSBO).GetProperties()

                ' Properties typed as other SAPbobsCOM objects (not Bo* and not *Enum) are
                ' sub-objects. They are handled by recursing with the type name minus
                ' "SAPbobsCOM.".
                If oInfoProp.PropertyType.ToString().StartsWith("SAPbobsCOM") AndAlso Not oInfoProp.PropertyType.ToString().StartsWith("SAPbobsCOM.Bo") AndAlso Not oInfoProp.PropertyType.ToString().EndsWith("Enum") Then
                    ' On rentre dans un autre objet du DI
                    XMLRemoveReadOnly(pXMLDoc, oInfoProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length), pRacineXML, exclusions)
                    ' A failed nested call leaves LastErrorNum at -1. Returning here keeps that
                    ' value instead of resetting it to 0 at the end.
                    If LastErrorNum <> 0 Then Return

                ElseIf Not oInfoProp.CanWrite AndAlso (exclusions Is Nothing OrElse Not exclusions.Contains(oInfoProp.Name)) Then
                    ' On rentre dans une propriété en lecture seule...
                    Try

                        ' The lookup is relative to the row, so only the row's own element of
                        ' that name is removed.
                        If Not pXMLDoc.SelectSingleNode(vAdresseAValider).SelectSingleNode(oInfoProp.Name) Is Nothing Then
                            pXMLDoc.SelectSingleNode(vAdresseAValider).RemoveChild(pXMLDoc.SelectSingleNode(vAdresseAValider & "/" & oInfoProp.Name))
                        End If

                    Catch ex As Exception
                        ' Place pour catch sans erreur lorsque la propriété en lecture seule est absente
                    End Try
                End If

            Next

            ' Outcome is reported through LastErrorNum and LastErrorString rather than by
            ' throwing.
            LastErrorNum = 0

        Catch ex As Exception

            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors du nettoyage du XML pour l'objet " & pTypeObjSBO & " cherché à la racine " & _
                              pRacineXML & " : " & ex.Message
        End Try
    End Sub

End Class
