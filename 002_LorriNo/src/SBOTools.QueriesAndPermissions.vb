Imports ObsaTix.Objets

Partial Public Class SBOTools

#Region "Price tools"
    ''' <summary>
    ''' Runs the DI bridge price lookup for the item, customer, quantity and date, and returns
    ''' column 0 of the first row. A Nothing date reaches the call as the minimum Date value.
    ''' </summary>
    Public Shared Function GetItemPrice(ByVal pItemCode As String, Optional ByVal pCardCode As String = "", Optional ByVal pQte As Double = 0, Optional ByVal pDateTransaction As Date = Nothing) As Object

        Dim Rs As SAPbobsCOM.Recordset
        Dim SBOBob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' This reassignment replaces the recordset created just above, so only the bridge's result
        ' is read and released below.
        Rs = SBOBob.GetItemPrice(pCardCode, pItemCode, pQte, pDateTransaction)

        GetItemPrice = Rs.Fields.Item(0).Value

        Marshal.ReleaseComObject(SBOBob)
        Marshal.ReleaseComObject(Rs)
    End Function
    ''' <summary>
    ''' Runs the same bridge lookup as GetItemPrice but returns column 1 of that result, so asking
    ''' for both values runs the query twice.
    ''' </summary>
    Public Shared Function GetItemDevise(ByVal pItemCode As String, Optional ByVal pCardCode As String = "", Optional ByVal pQte As Double = 0, Optional ByVal pDateTransaction As Date = Nothing) As Object

        Dim Rs As SAPbobsCOM.Recordset
        Dim SBOBob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Rs = SBOBob.GetItemPrice(pCardCode, pItemCode, pQte, pDateTransaction)

        GetItemDevise = Rs.Fields.Item(1).Value

        Marshal.ReleaseComObject(SBOBob)
        Marshal.ReleaseComObject(Rs)
    End Function
#End Region

#Region "SAV Tools"
    ''' <summary>
    ''' Declared without Shared, unlike most members here, so it is called on an instance. The
    ''' contract ID is an Integer, so it is joined into the SQL unquoted, and only the first row's
    ''' location is returned.
    ''' </summary>
    Public Function GetInstallLocationContrat(ByVal pContractID As Integer) As String
        Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Rs.DoQuery("SELECT ""instLction"" FROM ""CTR1"" INNER JOIN ""OINS"" ON OINS.""insID""=CTR1.""InsID"" WHERE ""CTR1"".""ContractID""=" + pContractID.ToString)
        ' A contract with no row in the joined tables gives an empty string, not an exception.
        If Rs.EoF Then
            GetInstallLocationContrat = ""
        Else
            GetInstallLocationContrat = Rs.Fields.Item(0).Value
        End If
        Marshal.ReleaseComObject(Rs)
    End Function

    Public Function GetCardName(ByVal pCardCode As String) As String
        Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The card code goes through StrClean before it is wrapped in quotes. A code with no match
        ' returns "".
        Rs.DoQuery("SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode""='" + StrClean(pCardCode) + "'")
        If Rs.EoF Then
            GetCardName = ""
        Else
            GetCardName = Rs.Fields.Item(0).Value
        End If
        Marshal.ReleaseComObject(Rs)
    End Function

#End Region

#Region "Requetage"
    ''' <summary>
    ''' Every argument is joined into the SQL as-is, so a string key must arrive already quoted. For
    ''' example ("CardName", "OCRD", "CardCode", "'C1'") runs SELECT CardName FROM OCRD WHERE
    ''' CardCode='C1'.
    ''' </summary>
    Public Shared Function GetSelectFromWhere(ByVal pRequestField As String, ByVal pTable As String, ByVal pKeyField As String, ByVal pValueKey As String) As String
        Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Rs.DoQuery("SELECT " + pRequestField + " FROM " + pTable + " WHERE " + pKeyField + "=" + pValueKey)

        ' Only the first column of the first row is used. No row gives "".
        If Rs.EoF Then
            GetSelectFromWhere = ""
        Else
            GetSelectFromWhere = Rs.Fields.Item(0).Value.ToString
        End If
        Marshal.ReleaseComObject(Rs)
    End Function
    ''' <summary>
    ''' Same read pattern as GetSelectFromWhere, but the caller supplies the whole statement.
    ''' </summary>
    Public Shared Function GetSelect(ByVal pReqSql As String) As String
        Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Rs.DoQuery(pReqSql)

        If Rs.EoF Then
            GetSelect = ""
        Else
            GetSelect = Rs.Fields.Item(0).Value.ToString
        End If
        Marshal.ReleaseComObject(Rs)
    End Function
    ''' <summary>
    ''' For statements whose result is not needed. Errors from DoQuery go straight to the caller.
    ''' </summary>
    Public Shared Sub SQLExec(ByVal pReqSql As String)
        Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Rs.DoQuery(pReqSql)
        Marshal.ReleaseComObject(Rs)
    End Sub

#End Region

#Region "Dates"
    Public Shared Function DStr2Date(ByVal pStr As String) As Date
        ' Expects yyyyMMdd. Characters 0–3 are the year, 4–5 the month, and everything from 6 on
        ' the day. Strings of six characters or fewer return Nothing, which for Date is its
        ' minimum value. Non-digits make CInt throw.
        If pStr.Length > 6 Then
            Return New DateTime(CInt(pStr.Substring(0, 4)), CInt(pStr.Substring(4, 2)), CInt(pStr.Substring(6)))
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function TStr2Time(ByVal pStr As String) As Date
        ' CDate parses with the current culture's date and time rules.
        TStr2Time = CDate(pStr)
    End Function

    Public Shared Function Date2Str(ByVal pDate As Date) As String
        ' Gives the same yyyyMMdd shape that DStr2Date reads, so the two round-trip for
        ' eight-character strings.
        Date2Str = Format(pDate, "yyyyMMdd")
    End Function
#End Region

#Region "Transformation du texte vers requete SQL"
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String, ByVal pAutoStrClean As Boolean, ByVal pAutoStartWith As Boolean) As String
        ' Turns a user search into a LIKE pattern. Literal % and _ are bracketed first, and only
        ' then does * become %, so the wildcards it produces are not escaped. Example: "a_b*c"
        ' becomes "a[_]b%c".
        Recherche2SQL = pStrRecherche.Replace("%", "[%]").Replace("_", "[_]").Replace("*", "%")
        ' With pAutoStartWith a trailing % is added, so "abc" becomes "abc%" (starts-with). A
        ' literal % turned into "[%]" does not count as a trailing wildcard.
        If pAutoStartWith Then
            If Not Recherche2SQL.EndsWith("%") Then Recherche2SQL += "%"
        Else
            ' Without pAutoStartWith a trailing % is added only when the pattern already starts
            ' with one. "*abc" becomes "%abc%", a contains search, while "abc" stays an exact
            ' match.
            If Recherche2SQL.StartsWith("%") Then
                If Not Recherche2SQL.EndsWith("%") Then Recherche2SQL += "%"
            End If
        End If
        ' StrClean runs last, on the finished pattern, so the added brackets and % are cleaned as
        ' well.
        If pAutoStrClean Then
            Recherche2SQL = StrClean(Recherche2SQL)
        End If
    End Function

    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String, ByVal pAutoStrClean As Boolean) As String
        ' Uses the class default for pAutoStartWith.
        Recherche2SQL = Recherche2SQL(pStrRecherche, pAutoStrClean, Recherche2SQL_DefaultAutoStartWith)
    End Function
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String) As String
        ' Uses both class defaults.
        Recherche2SQL = Recherche2SQL(pStrRecherche, Recherche2SQL_DefaultAutoStrClean, Recherche2SQL_DefaultAutoStartWith)
    End Function

#End Region

#Region "Tools for SBO"

    ''' <summary>
    ''' Right-justifies every grid column whose data-table column has one of the seven numeric field
    ''' types. It relies on each grid column having the same name as its data column.
    ''' </summary>
    Public Shared Sub SetRightJustifiedColumns(ByRef ZeGrid As SAPbouiCOM.Grid)
        Dim Col As SAPbouiCOM.DataColumn
        Dim i As Integer
        With ZeGrid.DataTable.Columns
            For i = 0 To .Count - 1
                Col = .Item(i)
                If Col.Type = SAPbouiCOM.BoFieldsType.ft_Float OrElse _
                Col.Type = SAPbouiCOM.BoFieldsType.ft_Quantity OrElse _
                Col.Type = SAPbouiCOM.BoFieldsType.ft_Measure OrElse _
                Col.Type = SAPbouiCOM.BoFieldsType.ft_Percent OrElse _
                Col.Type = SAPbouiCOM.BoFieldsType.ft_Price OrElse _
                Col.Type = SAPbouiCOM.BoFieldsType.ft_Rate OrElse _
                Col.Type = SAPbouiCOM.BoFieldsType.ft_Sum Then
                    ZeGrid.Columns.Item(Col.Name).RightJustified = True
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Creates the permission node when PermKey is missing and returns Add's DI code (0 on
    ''' success). Parent, form type and options are set only on creation, so an existing node keeps
    ''' its own.
    ''' </summary>
    Public Shared Function CheckAuth(ByVal PermKey As String, ByVal PermName As String, ByVal permType As SAPbobsCOM.BoUPTOptions, Optional ByVal ParentPermKey As String = Nothing, Optional ByVal FormType As String = Nothing, Optional ByVal RenamePermIfDiff As Boolean = False) As Integer
        Dim SBOupt As SAPbobsCOM.UserPermissionTree
        SBOupt = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
        If Not SBOupt.GetByKey(PermKey) Then
            SBOupt.PermissionID = PermKey
            SBOupt.Name = PermName
            If Not ParentPermKey Is Nothing Then
                SBOupt.ParentID = ParentPermKey
            End If
            If Not FormType Is Nothing Then
                SBOupt.UserPermissionForms.FormType = FormType
            End If
            SBOupt.Options = permType
            CheckAuth = SBOupt.Add
        ElseIf RenamePermIfDiff And Not SBOupt.Name = PermName Then
            SBOupt.Name = PermName
            CheckAuth = SBOupt.Update
        Else
            CheckAuth = 0
        End If
        Marshal.ReleaseComObject(SBOupt)
    End Function

    ''' <summary>
    ''' Makes sure a query category, a user query and, when Form and Item are given, a formatted
    ''' search all exist. It returns 0 on success and -1 on any DI failure, and throws when an
    ''' existing query cannot be loaded or a user table is unknown. Existing objects are rewritten
    ''' only with OverwriteQuery.
    ''' </summary>
    Public Shared Function CheckFormatedSearch(ByVal CatName As String, ByVal QueryName As String, ByVal Query As String, Optional ByVal Form As String = Nothing, Optional ByVal Item As String = Nothing, Optional ByVal Col As String = "-1", Optional ByVal OnUpdatedItem As String = Nothing, Optional ByVal OverwriteQuery As Boolean = False) As Integer
        Dim SBOfs As SAPbobsCOM.FormattedSearches
        Dim SBOq As SAPbobsCOM.UserQueries
        Dim Rs As SAPbobsCOM.Recordset
        Dim PN As Long
        Dim ErrCode As Integer
        Dim QueryIndex As Integer
        Dim CurrentPN As SAPbobsCOM.QueryCategories
        Dim TmpRs As SAPbobsCOM.Recordset
        Rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Rs.DoQuery("SELECT ""CategoryId"" FROM ""OQCN"" WHERE ""CatName""='" + StrClean(CatName) + "'")
        ' No category with that name is created, then read back, because its CategoryId is needed
        ' below.
        If Rs.EoF Then
            'Creation de la CatName:
            CurrentPN = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories)
            CurrentPN.Name = CatName
            If CurrentPN.Add <> 0 Then
                Marshal.ReleaseComObject(Rs)
                Marshal.ReleaseComObject(CurrentPN)
                Return -1
            End If
            Rs.DoQuery("SELECT ""CategoryId"" FROM ""OQCN"" WHERE ""CatName""='" + StrClean(CatName) + "'")
            If Rs.EoF Then
                Marshal.ReleaseComObject(Rs)
                Marshal.ReleaseComObject(CurrentPN)
                Return -1
            End If
            Marshal.ReleaseComObject(CurrentPN)
        End If
        PN = Rs.Fields.Item("CategoryId").Value
        SBOq = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
        ' TmpRs is the same object as Rs, so each TmpRs.DoQuery replaces what Rs holds. That is
        ' why the checks that follow read Rs.EoF.
        TmpRs = Rs
        TmpRs.DoQuery("SELECT ""IntrnalKey"" FROM ""OUQR"" WHERE ""QCategory""=" & PN.ToString & " AND ""QName""='" + StrClean(QueryName) + "'")
        If Not Rs.EoF Then
            ' GetByKey needs both the query key and its category.
            If Not SBOq.GetByKey(Rs.Fields.Item(0).Value, PN) Then
                'On a trouve une requette avec le bon nom mais on a pas su la lire!
                Marshal.ReleaseComObject(SBOq)
                Marshal.ReleaseComObject(Rs)
                Throw New Exception("La requête '" + QueryName + "' existe bien dans la base mais son accès est impossible.")
            End If
        End If
        ' These values are set whether the query was loaded or is new. A loaded query keeps its
        ' stored text unless it is updated.
        SBOq.Query = Query
        SBOq.QueryCategory = PN
        SBOq.QueryDescription = QueryName
        ' Rs still holds the OUQR lookup, because GetByKey above does not touch it.
        If Not Rs.EoF Then
            If OverwriteQuery Then
                ErrCode = SBOq.Update
            Else
                ErrCode = 0
            End If
        Else
            ErrCode = SBOq.Add
        End If

        If ErrCode <> 0 Then
            Marshal.ReleaseComObject(SBOq)
            Marshal.ReleaseComObject(Rs)
            Return -1
        End If

        'Recuperation de l'ID:
        TmpRs = Rs
        ' The key is read again so a new query's IntrnalKey is known. A found row also confirms
        ' that the save is visible.
        TmpRs.DoQuery("SELECT ""IntrnalKey"" FROM ""OUQR"" WHERE ""QCategory""=" & PN.ToString & " AND ""QName""='" + StrClean(QueryName) + "'")
        If Rs.EoF Then
            Marshal.ReleaseComObject(SBOq)
            Marshal.ReleaseComObject(Rs)
            Return -1
        End If
        QueryIndex = Rs.Fields.Item("IntrnalKey").Value

        ' Plain And evaluates both sides. A formatted search is attached only when both Form and
        ' Item are given.
        If Not Form Is Nothing And Not Item Is Nothing Then
            ' "@" marks a user table. Its form ID is 11000 plus TblNum, so TblNum 12 gives
            ' "11012". The caller's Item then becomes the column, and the item is fixed to "3".
            If Form.StartsWith("@") Then
                TmpRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                TmpRs.DoQuery("SELECT CAST(11000+""TblNum"" AS VARCHAR(5)) AS ""FormID"" FROM ""OUTB"" WHERE ""TableName""='" + StrClean(Form.Substring(1)) + "'")
                If TmpRs.EoF Then
                    Marshal.ReleaseComObject(TmpRs)
                    Marshal.ReleaseComObject(SBOq)
                    Marshal.ReleaseComObject(Rs)
                    Throw New Exception("Impossible d'affecter la requête " & QueryName & " à la table " & Form & " : Table utilisateur inexistante")
                Else
                    Form = TmpRs.Fields.Item(0).Value
                    Col = Item
                    Item = "3"
                End If
                Marshal.ReleaseComObject(TmpRs)
            End If
            SBOfs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oFormattedSearches)
            ' Col "-1" means no column, so the lookup matches on form and item only.
            If Col <> "-1" Then
                TmpRs = Rs
                TmpRs.DoQuery("SELECT ""IndexID"" FROM ""CSHS"" WHERE ""FormID""='" + StrClean(Form) + "' AND ""ItemID""='" + StrClean(Item) + "' AND ""ColID""='" + StrClean(Col) + "'")
            Else
                TmpRs = Rs
                TmpRs.DoQuery("SELECT ""IndexID"" FROM ""CSHS"" WHERE ""FormID""='" + StrClean(Form) + "' AND ""ItemID""='" + StrClean(Item) + "'")
            End If
            If Not Rs.EoF Then
                ' The return value of GetByKey is ignored. With no match, SBOfs stays a new
                ' object.
                SBOfs.GetByKey(Rs.Fields.Item("IndexID").Value)
            End If
            SBOfs.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsaQuery
            SBOfs.FormID = Form
            SBOfs.ItemID = Item
            If Col <> "-1" Then
                '23/04/2013 La syntaxe originelle est à nouveau d'actualité pour MAJ 8.82 PL02
                SBOfs.ColumnID = Col
            End If
            SBOfs.QueryID = QueryIndex
            If Not OnUpdatedItem Is Nothing Then
                ' With OnUpdatedItem, the search refreshes when that field changes. ByField is
                ' tYES when no column is given and tNO for a column.
                SBOfs.ByField = IIf(Col = "-1", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                SBOfs.Refresh = SAPbobsCOM.BoYesNoEnum.tYES
                SBOfs.FieldID = OnUpdatedItem
            End If
            ' Rs now holds the CSHS lookup. No row means Add. A found row is updated only with
            ' OverwriteQuery.
            If Rs.EoF Then
                ErrCode = SBOfs.Add
            Else
                If OverwriteQuery Then
                    ErrCode = SBOfs.Update
                Else
                    ErrCode = 0
                End If
            End If
            If ErrCode <> 0 Then
                Marshal.ReleaseComObject(SBOq)
                Marshal.ReleaseComObject(SBOfs)
                Marshal.ReleaseComObject(Rs)
                Return -1
            Else
                Marshal.ReleaseComObject(SBOfs)
            End If
        End If
        Marshal.ReleaseComObject(SBOq)
        Marshal.ReleaseComObject(Rs)
        Return 0
    End Function

    ''' <summary>
    ''' The static table keeps the menu UID for each "Cat-&gt;Query" across calls, so later calls
    ''' skip the menu walk. Matching is case-insensitive, but the cache key uses the exact casing
    ''' passed in.
    ''' </summary>
    Public Shared Sub ExecuteUserQuery(ByVal CatName As String, ByVal QueryName As String)
        Static htMenuExecuteUserQuery As New Hashtable
        If htMenuExecuteUserQuery.ContainsKey(CatName & "->" & QueryName) Then
            SBOapp.ActivateMenuItem(htMenuExecuteUserQuery(CatName & "->" & QueryName))
        Else
            ' Only direct children of this menu are searched as categories, and each category's
            ' direct children as queries.
            Dim RootItems = SBOapp.Menus.Item("53248").SubMenus
            Dim TmpItems As SAPbouiCOM.Menus
            Dim i As Integer
            Dim j As Integer
            For i = 0 To RootItems.Count - 1
                If RootItems.Item(i).String.ToUpper = CatName.ToUpper Then
                    TmpItems = RootItems.Item(i).SubMenus
                    For j = 0 To TmpItems.Count - 1
                        If TmpItems.Item(j).String.ToUpper = QueryName.ToUpper Then
                            htMenuExecuteUserQuery.Add(CatName & "->" & QueryName, TmpItems.Item(j).UID)
                            TmpItems.Item(j).Activate()
                            Exit Sub
                        End If
                    Next
                    ' Only the first category with a matching name is searched. A query that is
                    ' not under it throws here.
                    Throw New Exception("Le menu n'existe pas")
                End If
            Next
            Throw New Exception("Le menu n'existe pas")
        End If
    End Sub

    ''' <summary>
    ''' Looks up the user table's TblNum. The permission ID is "IXVINOR_UDT" plus TblNum and the
    ''' form type is "110" plus TblNum, so TblNum 12 gives "11012". It returns Add's code when the
    ''' node is created, 0 when it exists, and -1 for an unknown table.
    ''' </summary>
    Public Shared Function CheckAuth(ByVal TableName As String, ByVal ParentPermKey As String) As Integer
        Dim SBOupt As SAPbobsCOM.UserPermissionTree
        Dim tmpRs As SAPbobsCOM.Recordset

        tmpRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        tmpRs.DoQuery("Select * from ""OUTB"" where ""TableName""='" & TableName.Replace("'", "''") & "'")
        If Not tmpRs.EoF Then
            SBOupt = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
            If Not SBOupt.GetByKey("IXVINOR_UDT" & tmpRs.Fields.Item("TblNum").Value.ToString) Then
                SBOupt.PermissionID = "IXVINOR_UDT" & tmpRs.Fields.Item("TblNum").Value.ToString
                SBOupt.Name = "Table " & TableName
                SBOupt.ParentID = ParentPermKey
                SBOupt.UserPermissionForms.FormType = "110" & tmpRs.Fields.Item("TblNum").Value.ToString
                ' A new node offers full, read-only and none.
                SBOupt.Options = SAPbobsCOM.BoUPTOptions.bou_FullReadNone
                ' TblNum has already been read, so the recordset can be released before Add.
                Marshal.ReleaseComObject(tmpRs)
                CheckAuth = SBOupt.Add
                Marshal.ReleaseComObject(SBOupt)
                Exit Function
            End If
            Marshal.ReleaseComObject(tmpRs)
            Marshal.ReleaseComObject(SBOupt)
            Return 0
        Else
            Marshal.ReleaseComObject(tmpRs)
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Reads the current DI user's permission on PermKey and converts the enum to its valid-value
    ''' string.
    ''' </summary>
    Public Shared Function HasAuth(ByVal PermKey As String) As String
        Dim SBObob As SAPbobsCOM.SBObob
        Dim Rs As SAPbobsCOM.Recordset
        SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Rs = SBObob.GetSystemPermission(SBOcomp.UserName, PermKey)
        HasAuth = SBObob.ConvertEnumValueToValidValue("BoPermission", Rs.Fields.Item(0).Value)
        Marshal.ReleaseComObject(Rs)
    End Function

    ''' <summary>
    ''' Same lookup as HasAuth, returning the raw enum instead.
    ''' </summary>
    Public Shared Function GetAuth(ByVal PermKey As String) As SAPbobsCOM.BoPermission
        Dim SBObob As SAPbobsCOM.SBObob
        Dim Rs As SAPbobsCOM.Recordset
        SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Rs = SBObob.GetSystemPermission(SBOcomp.UserName, PermKey)
        GetAuth = Rs.Fields.Item(0).Value
        Marshal.ReleaseComObject(Rs)
    End Function
    ''' <summary>
    ''' Uses the same "IXVINOR_UDT" + TblNum key that the table overload of CheckAuth creates. An
    ''' unknown table returns "N".
    ''' </summary>
    Public Shared Function HasAuthOnUDT(ByVal TableName As String) As String
        Dim SBObob As SAPbobsCOM.SBObob
        Dim TmpRs As SAPbobsCOM.Recordset

        TmpRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        TmpRs.DoQuery("Select * from ""OUTB"" where ""TableName""='" & TableName.Replace("'", "''") & "'")
        If Not TmpRs.EoF Then
            SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            ' TmpRs is reassigned to the permission result, so the release below acts on that
            ' recordset.
            TmpRs = SBObob.GetSystemPermission(SBOcomp.UserName, "IXVINOR_UDT" & TmpRs.Fields.Item("TblNum").Value.ToString)
            HasAuthOnUDT = SBObob.ConvertEnumValueToValidValue("BoPermission", TmpRs.Fields.Item(0).Value)
        Else
            HasAuthOnUDT = "N"
        End If
        Marshal.ReleaseComObject(TmpRs)
    End Function

#End Region

End Class
