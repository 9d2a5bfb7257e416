' Fills a SAP Business One UI DataTable from an ADO DataTable or from another UI DataTable, links
' saved user queries to form items as formatted searches, and copies user-defined field values
' between DI business objects. Both CopyFrom overloads build one serialized DataTable XML string,
' a Columns header followed by Rows of Cells, and load it into oDataTable with a single
' LoadSerializedXML call. SpecificColFormat, keyed by column name, overrides the column type
' either overload would otherwise write. The query helpers read OUQR, OUTB and CSHS through DI
' Recordsets, and AssignFormatedSearch releases the COM objects it creates before each Return and
' before its Throw.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Text
Imports ObsaTix

Partial Public Class SBOTools
    Partial Public Class UI
        Partial Public Class DataTable


#Region "Intéroperabilité avec une datatable .Net (ADO)"
            ''' <summary>
            ''' Replaces the whole content of oDataTable with pSrc in two passes. The first pass
            ''' picks a BoFieldsType for each column, writes the Columns header and records each
            ''' choice in _bofieldsType. The second pass writes every row's cells and formats each
            ''' value by that recorded type, not by the .NET value type, so a column forced through
            ''' SpecificColFormat is written in its forced format.
            ''' </summary>
            Public Sub CopyFrom(ByVal pSrc As System.Data.DataTable)

                Dim _dataTableXml As New System.Text.StringBuilder
                ' Entete DataTable
                _dataTableXml.Append("<?xml version=""1.0"" encoding=""UTF-16"" ?>")
                _dataTableXml.Append("<DataTable Uid=""" & oDataTable.UniqueID & """>")

                ' Keyed by ADO column name. A DataColumnCollection does not allow duplicate names,
                ' so Add does not meet the same key twice.
                Dim _bofieldsType As Dictionary(Of String, BoFieldsType) 'BoFieldsTipe de chaque colonne
                'Construction du header
                _dataTableXml.Append("<Columns>")
                _bofieldsType = New Dictionary(Of String, BoFieldsType)
                Dim col As Integer = 0
                For col = 0 To pSrc.Columns.Count - 1
                    Dim dc As System.Data.DataColumn = pSrc.Columns.Item(col)
                    ' A column named in SpecificColFormat skips type inference and takes the
                    ' mapped type as it is.
                    If SpecificColFormat.ContainsKey(dc.ColumnName) = False Then
                        'Définition du format des colonnes non spécifiées
                        Select Case dc.DataType.ToString
                            ' Types are compared by their full names, for example
                            ' "System.DateTime", so only exact matches take these branches.
                            Case GetType(DateTime).ToString
                                _bofieldsType.Add(dc.ColumnName, BoFieldsType.ft_Date)
                                _dataTableXml.Append("<Column Uid=""" & Objets.StrCleanXML(dc.ColumnName) & """ Type=""" & CType(BoFieldsType.ft_Date, Integer).ToString & """ MaxLength=""0""/>")
                            Case GetType(Decimal).ToString, GetType(Double).ToString, GetType(Single).ToString
                                _bofieldsType.Add(dc.ColumnName, BoFieldsType.ft_Float)
                                _dataTableXml.Append("<Column Uid=""" & Objets.StrCleanXML(dc.ColumnName) & """ Type=""" & CType(BoFieldsType.ft_Float, Integer).ToString & """ MaxLength=""0""/>")
                            Case GetType(Integer).ToString, GetType(Int16).ToString, GetType(Int32).ToString, GetType(Int64).ToString, GetType(UInt16).ToString, GetType(UInteger).ToString, GetType(UInt32).ToString, GetType(UInt32).ToString
                                _bofieldsType.Add(dc.ColumnName, BoFieldsType.ft_Integer)
                                _dataTableXml.Append("<Column Uid=""" & Objets.StrCleanXML(dc.ColumnName) & """ Type=""" & CType(BoFieldsType.ft_Integer, Integer).ToString & """ MaxLength=""0""/>")
                            Case Else
                                ' Strings, and any type not matched above, land here. ADO reports
                                ' MaxLength -1 when no limit is set, so an unlimited column
                                ' becomes ft_Text with MaxLength 0. For example, MaxLength 50
                                ' gives ft_AlphaNumeric with MaxLength 50, while 300 or -1 gives
                                ' ft_Text.
                                If dc.MaxLength < 0 OrElse dc.MaxLength > 254 Then
                                    _bofieldsType.Add(dc.ColumnName, BoFieldsType.ft_Text)
                                    _dataTableXml.Append("<Column Uid=""" & Objets.StrCleanXML(dc.ColumnName) & """ Type=""" & CType(BoFieldsType.ft_Text, Integer).ToString & """ MaxLength=""0""/>")
                                Else
                                    _bofieldsType.Add(dc.ColumnName, BoFieldsType.ft_AlphaNumeric)
                                    _dataTableXml.Append("<Column Uid=""" & Objets.StrCleanXML(dc.ColumnName) & """ Type=""" & CType(BoFieldsType.ft_AlphaNumeric, Integer).ToString & """ MaxLength=""" & dc.MaxLength.ToString & """/>")
                                End If
                        End Select
                    Else
                        'Définition du format des colonnes spécifiées
                        _bofieldsType.Add(dc.ColumnName, Me.SpecificColFormat.Item(dc.ColumnName))
                        ' A forced column gets MaxLength 254 when it is forced to ft_AlphaNumeric
                        ' and 0 for any other type, whatever the ADO column's own MaxLength is.
                        _dataTableXml.Append("<Column Uid=""" + Objets.StrCleanXML(dc.ColumnName) + """ Type=""" + CType(Me.SpecificColFormat.Item(dc.ColumnName), Integer).ToString + """ MaxLength=""" _
                        + IIf(Me.SpecificColFormat.Item(dc.ColumnName) = BoFieldsType.ft_AlphaNumeric, "254", "0") _
                        + """/>")
                    End If
                    dc = Nothing
                Next
                _dataTableXml.Append("</Columns>")

                '-- Copy des lignes
                _dataTableXml.Append("<Rows>")
                ' Every column is written for every row, nulls included, so each Row carries the
                ' same number of Cells as the header has Columns.
                For Each drAdo As System.Data.DataRow In pSrc.Rows
                    '--
                    _dataTableXml.Append("<Row><Cells>")
                    For pColIndex As Integer = 0 To pSrc.Columns.Count - 1
                        Dim _colName As String = pSrc.Columns.Item(pColIndex).ColumnName
                        ' The cell is read by index. Its column name is used only to look up the
                        ' recorded type and as the ColumnUid.
                        Dim _value As Object = drAdo.Item(pColIndex)
                        If _value IsNot System.DBNull.Value Then
                            Select Case _bofieldsType.Item(_colName)
                                Case BoFieldsType.ft_Date
                                    ' Dates are written as yyyyMMdd, so a value on 5 March of year
                                    ' 2021 becomes 20210305. Any time part is dropped.
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value>" & Format(CType(_value, Date), "yyyyMMdd") & "</Value></Cell>")
                                Case BoFieldsType.ft_Price, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent, BoFieldsType.ft_Measure, BoFieldsType.ft_Quantity, BoFieldsType.ft_Rate, BoFieldsType.ft_Float
                                    ' Each numeric subtype, whether inferred as ft_Float or
                                    ' forced, goes through a string, is parsed by xVal, formatted
                                    ' with six fixed decimals and passed to ValClean.
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value>" & Objets.ValClean(Format(Objets.xVal(CType(_value, String)), "0.000000"), False, True) & "</Value></Cell>")
                                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                                    ' The value is converted to Integer, so it must fit the 32-bit
                                    ' range, even for columns inferred from Int64 or unsigned
                                    ' types.
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value>" & Objets.ValClean(CType(_value, Integer), False, True) & "</Value></Cell>")
                                Case Else
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value>" & Objets.StrCleanXML(CType(_value, String)) & "</Value></Cell>")
                            End Select
                        Else
                            ' A DBNull cell still gets a typed placeholder: 18991231 for dates,
                            ' 0.000000 for the decimal family, 0 for integers and an empty value
                            ' otherwise.
                            Select Case _bofieldsType.Item(_colName)
                                Case BoFieldsType.ft_Date
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value>18991231</Value></Cell>")
                                Case BoFieldsType.ft_Price, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent, BoFieldsType.ft_Measure, BoFieldsType.ft_Quantity, BoFieldsType.ft_Rate, BoFieldsType.ft_Float
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value>0.000000</Value></Cell>")
                                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value>0</Value></Cell>")
                                Case Else
                                    _dataTableXml.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(_colName) & "</ColumnUid><Value></Value></Cell>")
                            End Select
                        End If
                    Next
                    _dataTableXml.Append("</Cells></Row>")
                Next
                _dataTableXml.Append("</Rows></DataTable>")

                ' The "&apos;" entities are turned back into plain apostrophes before loading.
                ' Columns and rows are loaded together, so every ColumnUid in the cells must match
                ' a Uid declared in the header.
                oDataTable.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, _dataTableXml.ToString.Replace("&apos;", "'"))
            End Sub
            ''' <summary>
            ''' Copies another UI DataTable through its own serialized XML. The Rows are always
            ''' reused verbatim. Only the header is rebuilt when SpecificColFormat has entries, and
            ''' then only a column's Type changes while its MaxLength stays the source's. Cell
            ''' values are not reformatted, so an override must accept the values as the source
            ''' serialized them.
            ''' </summary>
            Public Sub CopyFrom(ByVal pSrc As SAPbouiCOM.DataTable)

                Dim _dataTableXml As New System.Text.StringBuilder
                Dim Xdoc As New System.Xml.XmlDocument()
                ' With no resolver, parsing the serialized XML resolves no external resources.
                Xdoc.XmlResolver = Nothing

                ' Entete DataTable
                _dataTableXml.Append("<?xml version=""1.0"" encoding=""UTF-16"" ?>")
                _dataTableXml.Append("<DataTable Uid=""" & oDataTable.UniqueID & """>")

                Xdoc.InnerXml = pSrc.SerializeAsXML(BoDataTableXmlSelect.dxs_All)


                ' With no overrides, the header is copied as serialized, so the target gets the
                ' source's exact column definitions.
                If SpecificColFormat.Count = 0 Then
                    '-- Copy des colonnes
                    _dataTableXml.Append("<Columns>")
                    _dataTableXml.Append(Xdoc.SelectSingleNode("//DataTable/Columns").InnerXml)
                    _dataTableXml.Append("</Columns>")
                    '-- Copy des lignes
                    _dataTableXml.Append("<Rows>")
                    _dataTableXml.Append(Xdoc.SelectSingleNode("//DataTable/Rows").InnerXml)
                    _dataTableXml.Append("</Rows></DataTable>")
                Else
                    '-- Copy des colonnes
                    _dataTableXml.Append("<Columns>")
                    For colIndex As Integer = 0 To pSrc.Columns.Count - 1
                        Dim dc As SAPbouiCOM.DataColumn
                        dc = pSrc.Columns.Item(colIndex)
                        If SpecificColFormat.ContainsKey(dc.Name) = False Then
                            ' A column without an override keeps the source type, cast to its
                            ' numeric enum value as the XML schema expects.
                            _dataTableXml.Append("<Column Uid=""" & Objets.StrCleanXML(dc.Name) & """ Type=""" & CType(dc.Type, Integer).ToString & """ MaxLength=""" & dc.MaxLength.ToString & """/>")
                        Else
                            _dataTableXml.Append("<Column Uid=""" & Objets.StrCleanXML(dc.Name) & """ Type=""" & CType(Me.SpecificColFormat.Item(dc.Name), Integer).ToString & """ MaxLength=""" & dc.MaxLength.ToString & """/>")
                        End If
                        dc = Nothing
                    Next
                    _dataTableXml.Append("</Columns>")
                    '-- Copy des lignes
                    _dataTableXml.Append("<Rows>")
                    _dataTableXml.Append(Xdoc.SelectSingleNode("//DataTable/Rows").InnerXml)
                    _dataTableXml.Append("</Rows></DataTable>")
                End If

                ' As in the ADO overload, "&apos;" entities are turned back into apostrophes
                ' before loading.
                oDataTable.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, _dataTableXml.ToString.Replace("&apos;", "'"))
            End Sub
#End Region

        End Class

#Region "Requetes Utilisateur"

        Public Class UserQueries

            ''' <summary>
            ''' Passes every argument through to SBOTools.CheckFormatedSearch. Col defaults to "-1",
            ''' the same value the other helpers here use for "no column".
            ''' </summary>
            Public Shared Function CheckFormatedSearch(ByVal CatName As String, ByVal QueryName As String, ByVal Query As String, Optional ByVal Form As String = Nothing, Optional ByVal Item As String = Nothing, Optional ByVal Col As String = "-1", Optional ByVal OnUpdatedItem As String = Nothing, Optional ByVal OverwriteQuery As Boolean = False) As Integer
                Return SBOTools.CheckFormatedSearch(CatName, QueryName, Query, Form, Item, Col, OnUpdatedItem, OverwriteQuery)
            End Function

            ''' <summary>
            ''' Returns -1 when no user query has that name or when the DI Add or Update fails, and
            ''' 0 otherwise. It also returns 0 when Form or Item is Nothing, because then it only
            ''' checks that the query exists. It throws when Form names a user table that OUTB does
            ''' not list.
            ''' </summary>
            Public Shared Function AssignFormatedSearch(ByVal QueryName As String, ByVal Form As String, ByVal Item As String, Optional ByVal Col As String = "-1", Optional ByVal OnUpdatedItem As String = Nothing) As Integer
                Dim FrmtSrch As SAPbobsCOM.FormattedSearches
                Dim res As Integer
                Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                'Vérification de la présence de la requete utilisateur 
                rs.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QName='" & Objets.StrClean(QueryName) & "'")
                ' The first matching query name wins. Its IntrnalKey becomes the QueryID of the
                ' search.
                If rs.EoF = True Then
                    Marshal.ReleaseComObject(rs)
                    Return -1
                End If
                Dim QueryKey As Integer = rs.Fields.Item("IntrnalKey").Value

                ' Both Form and Item are needed. Without them, no search is created or changed.
                If Not (Form Is Nothing) And Not (Item Is Nothing) Then
                    'Vérification de l'existance de la recherche associée
                    If Form.StartsWith("@") Then
                        'Cas d'un UDT -> tableau de liste
                        Dim rsTable As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' For a user table given as "@NAME", the form ID is 11000 plus the table
                        ' number, so TblNum 5 gives "11005". The Item argument then becomes the
                        ' column ID and the item is fixed to "3".
                        rsTable.DoQuery("SELECT CAST(11000+TblNum AS VARCHAR(5)) AS FormID FROM OUTB WHERE TableName='" & Objets.StrClean(Form.Substring(1)) & "'")
                        If rsTable.EoF Then
                            Marshal.ReleaseComObject(rsTable)
                            Marshal.ReleaseComObject(rs)
                            Throw New Exception("Impossible d'affecter la requête " & QueryName & " à la table " & Form & " : Table utilisateur inexistante")
                        End If
                        Form = rsTable.Fields.Item(0).Value
                        Marshal.ReleaseComObject(rsTable)
                        Col = Item
                        Item = "3"
                    End If
                    'Récupération de la recherche associée
                    FrmtSrch = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oFormattedSearches)
                    ' rs is reused here. Its EoF state after this query is read again below to
                    ' choose Add for a new search or Update for the one loaded by GetByKey, so no
                    ' other query may run on rs in between.
                    rs.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='" & Objets.StrClean(Form) & "' AND ItemID='" & Objets.StrClean(Item) & "' AND Colid='" & Objets.StrClean(Col) & "'")
                    If Not rs.EoF Then
                        'Chargement de la recherche trouvée
                        FrmtSrch.GetByKey(rs.Fields.Item("IndexID").Value)
                    End If

                    'Mise à jour de la recherche
                    FrmtSrch.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsaQuery
                    FrmtSrch.FormID = Form
                    FrmtSrch.ItemID = Item
                    ' When Col is Nothing no ColumnID is set. ByField below is then tYES, and it
                    ' is tNO whenever a column is given.
                    If Col IsNot Nothing Then FrmtSrch.ColumnID = Col
                    FrmtSrch.QueryID = QueryKey
                    ' Refresh, FieldID and ByField are set only when OnUpdatedItem is passed, so
                    ' without it the search is not tied to another field's update.
                    If OnUpdatedItem IsNot Nothing Then
                        FrmtSrch.ByField = IIf(Col Is Nothing, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                        FrmtSrch.Refresh = SAPbobsCOM.BoYesNoEnum.tYES
                        FrmtSrch.FieldID = OnUpdatedItem
                    End If

                    'Ajout/Mise à jour de la recherche
                    If rs.EoF Then
                        res = FrmtSrch.Add()
                    Else
                        res = FrmtSrch.Update()
                    End If
                    ' Any nonzero DI return code maps to -1. The DI error text is not read here.
                    If res <> 0 Then
                        Marshal.ReleaseComObject(FrmtSrch)
                        Marshal.ReleaseComObject(rs)
                        Return -1
                    End If
                    Marshal.ReleaseComObject(FrmtSrch)
                End If

                Marshal.ReleaseComObject(rs)
                Return 0
            End Function

            ''' <summary>
            ''' Finds the name of the user query linked to a form item or column in CSHS. The LEFT
            ''' JOIN keeps a CSHS row even when its QueryId has no OUQR match, which leaves QName
            ''' null. The result is whatever SBOTools.GetSelect returns for that statement.
            ''' </summary>
            Public Shared Function GetAssignedFormatedSearchName(ByVal Form As String, ByVal Item As String, Optional ByVal Col As String = "-1") As String
                Dim strSql As String = "SELECT QName FROM CSHS LEFT JOIN OUQR ON OUQR.IntrnalKey=CSHS.QueryId" _
                & " WHERE FormID='" & Objets.StrClean(Form) & "' AND ItemID='" & Objets.StrClean(Item) & "' AND Colid='" & Objets.StrClean(Col) & "'"
                Return SBOTools.GetSelect(strSql)
            End Function
        End Class

#End Region

    End Class

    Partial Public Class DI
        ''' <summary>
        ''' Both objects are late-bound, so any DI object exposing UserFields works. By default only
        ''' mandatory fields are copied. With pOnlyMandatory False, every field is a candidate. A
        ''' field that is null in the source is skipped, so the destination keeps its current value
        ''' for it.
        ''' </summary>
        Public Shared Sub UserFieldsCopy(ByRef pSrcObject As Object, ByRef pDstObject As Object, Optional pOnlyMandatory As Boolean = True)
            For i As Integer = 0 To pSrcObject.UserFields.Fields.Count - 1
                If CType(pSrcObject.UserFields.Fields.Item(i), SAPbobsCOM.Field).Mandatory = SAPbobsCOM.BoYesNoEnum.tYES OrElse pOnlyMandatory = False Then
                    If CType(pSrcObject.UserFields.Fields.Item(i), SAPbobsCOM.Field).IsNull = SAPbobsCOM.BoYesNoEnum.tNO Then
                        ' The destination field is looked up by the source field's name, not its
                        ' index. Field order may therefore differ, but every copied name must
                        ' exist on the destination.
                        pDstObject.UserFields.Fields.Item(pSrcObject.UserFields.Fields.Item(i).Name).Value = pSrcObject.UserFields.Fields.Item(i).Value
                    End If
                End If
            Next
        End Sub
    End Class

End Class
