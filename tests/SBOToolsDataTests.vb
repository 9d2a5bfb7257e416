Imports LorriNo
Imports SAPbobsCOM

''' <summary>The company the data tests work on (i12_main, and i12_dest for the copy between two
''' companies), made afresh once per run, and the rows each test makes for itself.</summary>
Friend Module DataRows
    ''' <summary>
    ''' Shared by every test class in the run. It is set only after both databases were dropped and
    ''' the seed rows went in, so later calls of Use only reconnect and keep the rows earlier tests
    ''' made.
    ''' </summary>
    Private _made As Boolean

    ''' <summary>Connects SBOTools to i12_main (made afresh on the first call of the run).</summary>
    Sub Use()
        ' Set on every call and before Connect, not only on the first one, so each test class
        ' starts with the variable pointing at i12_main.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "i12_main")
        If Not _made Then
            ' This runs only while _made is False. A run therefore drops i12_main and i12_dest
            ' once, and a failure before _made is set makes the next call drop them again.
            For Each db In {"i12_main", "i12_dest"}
                ' Each drop has its own connection, which the Using block closes before the next
                ' database is handled.
                Using cn = MariaDbBridge.Db.Open("", db)
                    MariaDbBridge.Db.Execute(cn, "DROP DATABASE " & db)
                End Using
            Next
        End If
        ' Connect runs on every call. When it fails, LastErrorString becomes the assertion
        ' message.
        Assert.True(SBOTools.Connect("i12"), SBOTools.LastErrorString)
        If Not _made Then
            ' These are seed rows that later tests rely on. AddContract writes U_I12Note on each
            ' CTR1 line and ContractState reads it. Series 2 of object '23' is the series that
            ' pNewSouche:=2 and DuplicateClosedQuotations(…, 2) ask for.
            Exec("ALTER TABLE CTR1 ADD U_I12Note VARCHAR(20)")
            Exec("INSERT INTO NNM1 VALUES ('23', 2, 'Export', 1, 500)")
            ' Set last, so a failing seed statement leaves the flag False.
            _made = True
        End If
    End Sub

    ''' <summary>
    ''' Sends raw SQL to the company database and discards any result. Tests use it for rows the
    ''' business objects cannot make, and several statements separated by semicolons go in one call.
    ''' </summary>
    Sub Exec(sql As String)
        MariaDbBridge.Db.Execute(SBOTools.SBOcomp.StandInConnection, sql)
    End Sub

    ''' <summary>
    ''' Returns Object, so callers assign it straight to a typed variable such as BusinessPartners
    ''' through late-bound conversion.
    ''' </summary>
    Function Bo(type As BoObjectTypes) As Object
        Return SBOTools.SBOcomp.GetBusinessObject(type)
    End Function

    ''' <summary>A business partner added with those contacts, loaded afresh.</summary>
    Function AddBP(code As String, name As String, ParamArray contacts() As String) As BusinessPartners
        Dim bp As BusinessPartners = Bo(BoObjectTypes.oBusinessPartners)
        bp.CardCode = code : bp.CardName = name
        For i = 0 To contacts.Length - 1
            ' The first contact goes into the line the object already has, so Add runs only before
            ' the second and later names. For example, "Bob", "Al" gives two contact lines, not
            ' three.
            If i > 0 Then bp.ContactEmployees.Add()
            bp.ContactEmployees.Name = contacts(i)
        Next
        ' Add must return 0. GetByKey then reloads the partner, so the returned object holds what
        ' was stored and tests can change it and call Update.
        Assert.Equal(0, bp.Add())
        Assert.True(bp.GetByKey(code))
        Return bp
    End Function

    ''' <summary>The names of a business partner's contacts, in order.</summary>
    Function Contacts(code As String) As String
        ' Names are joined with commas in CntctCode order, so "Bob,Al" means Bob was stored first.
        Return SBOTools.GetSelect("SELECT GROUP_CONCAT(Name ORDER BY CntctCode) FROM OCPR WHERE CardCode='" & code & "'")
    End Function

    ''' <summary>A serial-number contract with one line per serial, each linked to an equipment card
    ''' of item LNK made for it; gives the ContractID.</summary>
    Function AddContract(ParamArray serials() As String) As String
        Dim sc As ServiceContracts = Bo(BoObjectTypes.oServiceContracts)
        ' The description reads serials(0), so at least one serial is needed.
        sc.Description = "Contrat " & serials(0)
        sc.ContractType = BoContractTypes.ct_SerialNumber
        sc.EndDate = #12/31/2030#
        For i = 0 To serials.Length - 1
            ' Each serial gets its own equipment card for customer CLNK and item LNK. The card is
            ' added before the contract line names the same serial, which is what ContractState
            ' later reports as "linked".
            Dim card As CustomerEquipmentCards = Bo(BoObjectTypes.oCustomerEquipmentCards)
            card.CustomerCode = "CLNK" : card.ItemCode = "LNK" : card.InternalSerialNum = serials(i)
            Assert.Equal(0, card.Add())
            ' Same first-line pattern as AddBP: Add runs only from the second serial on.
            If i > 0 Then sc.Lines.Add()
            ' The line end date is earlier than the header's end date.
            sc.Lines.ItemCode = "LNK" : sc.Lines.InternalSerialNum = serials(i) : sc.Lines.EndDate = #6/30/2030#
            ' A note that differs per line lets ContractState tell lines apart after unlinking and
            ' relinking.
            sc.Lines.UserFields.Fields.Item("U_I12Note").Value = "note " & serials(i)
        Next
        Assert.Equal(0, sc.Add())
        ' The new ContractID comes back as a string. Callers use CInt before GetByKey.
        Return SBOTools.SBOcomp.GetNewObjectKey()
    End Function

    ''' <summary>Type of the contract, then serial/linked card/note of each line.</summary>
    Function ContractState(id As String) As String
        ' MAX(CntrcType) reads the single header value across the joined rows. Lines follow Line
        ' order, a NULL serial or note becomes empty and a NULL InsID becomes '-'. Two linked
        ' lines give "S:UL1/linked/note UL1,UL2/linked/note UL2". One unlinked line gives
        ' "I:/-/note UL1".
        Return SBOTools.GetSelect("SELECT CONCAT(MAX(o.CntrcType), ':', GROUP_CONCAT(CONCAT(COALESCE(l.InternalSN, ''), '/', " &
                                  "IF(l.InsID IS NULL, '-', 'linked'), '/', COALESCE(l.U_I12Note, '')) ORDER BY l.Line)) " &
                                  "FROM OCTR o JOIN CTR1 l ON l.ContractID = o.ContractID WHERE o.ContractID=" & id)
    End Function

    ''' <summary>A quotation of that customer with one line per item (quantity 2, price 10); gives its DocEntry.</summary>
    Function AddQuote(card As String, ParamArray items() As String) As Integer
        Dim q As Documents = Bo(BoObjectTypes.oQuotations)
        ' These header values (ship-to LIV1, old Address2, sales person 3, payment method CHQ) are
        ' what the QuotationSuperUpdate and DuplicateClosedQuotations tests check as kept or
        ' replaced.
        q.CardCode = card : q.CardName = "Client " & card : q.DocDate = #1/2/2024# : q.ShipToCode = "LIV1"
        q.Address2 = "ancienne adresse" : q.SalesPersonCode = 3 : q.PaymentMethod = "CHQ"
        For i = 0 To items.Length - 1
            If i > 0 Then q.Lines.Add()
            ' Every line has quantity 2 and price 10, so items "A", "B" read back through
            ' QuoteLines as "A:2:10,B:2:10".
            q.Lines.ItemCode = items(i) : q.Lines.Quantity = 2 : q.Lines.UnitPrice = 10 : q.Lines.ShipToCode = "LIV1"
        Next
        Assert.Equal(0, q.Add())
        Return CInt(SBOTools.SBOcomp.GetNewObjectKey())
    End Function

    ''' <summary>One column of a quotation's header.</summary>
    Function Quote(entry As Object, column As String) As String
        ' The column text is placed into the SQL as given, so callers can pass expressions such as
        ' CONCAT(...). COALESCE turns a NULL into "". The entry is Object, so both Integer entries
        ' and String keys work.
        Return SBOTools.GetSelect("SELECT COALESCE(" & column & ", '') FROM OQUT WHERE DocEntry=" & entry)
    End Function

    ''' <summary>Item:quantity:unit price of each line of a quotation.</summary>
    Function QuoteLines(entry As Object) As String
        ' Multiplying by 1e0 turns the decimal columns into doubles, so 9.5 prints as 9.5 and 2 as
        ' 2 instead of with the column's decimal places. Lines follow VisOrder.
        Return SBOTools.GetSelect("SELECT GROUP_CONCAT(CONCAT(ItemCode, ':', Quantity * 1e0, ':', PriceBefDi * 1e0) ORDER BY VisOrder) FROM QUT1 WHERE DocEntry=" & entry)
    End Function
End Module

''' <summary>Lookups and helpers of SBOTools on the data API.</summary>
Public Class SBOToolsDataLookupsTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so Use runs before every test. Only the first call
    ''' of the run rebuilds the databases.
    ''' </summary>
    Public Sub New()
        DataRows.Use()
    End Sub

    <Fact>
    Public Sub SqlHelpers_RunTheQueryAndGiveTheFirstValue()
        ' GetSelect gives the first column of the first row as text.
        SBOTools.SQLExec("INSERT INTO OWGT VALUES (71, 'sq71')")
        Assert.Equal("sq71", SBOTools.GetSelect("SELECT UnitDisply FROM OWGT WHERE UnitCode=71"))
        ' The argument order is column, table, filter column, value. The value is passed with its
        ' SQL quotes already on it.
        Assert.Equal("71", SBOTools.GetSelectFromWhere("UnitCode", "OWGT", "UnitDisply", "'sq71'"))
        ' No matching row gives "" rather than an error.
        Assert.Equal("", SBOTools.GetSelect("SELECT UnitDisply FROM OWGT WHERE UnitCode=-71"))
    End Sub

    <Fact>
    Public Sub ItemPrice_IsReadFromThePartnersPriceList()
        ' The item has price 12.5 EUR in list 1 and 10 USD in list 2, and partner CIP uses list 2.
        ' With the partner, price and currency come from list 2. Without a partner, the price is
        ' 12.5.
        Exec("INSERT INTO OPLN VALUES (2, 'Revendeurs'); INSERT INTO ITM1 VALUES ('IP1', 1, 12.5, 'EUR'), ('IP1', 2, 10, 'USD');" &
             "INSERT INTO OCRD (CardCode, CardName, ListNum) VALUES ('CIP', 'Revendeur', 2)")
        Assert.Equal(10.0, SBOTools.GetItemPrice("IP1", "CIP"))
        Assert.Equal("USD", SBOTools.GetItemDevise("IP1", "CIP"))
        Assert.Equal(12.5, SBOTools.GetItemPrice("IP1"))
        Assert.Equal(1, SBOTools.GetListNum("Revendeurs"))
        Assert.Equal(1, SBOTools.GetListNum("Rev%", True))
        ' Without the second argument the name must match exactly, so "Rev" finds nothing and
        ' gives -1.
        Assert.Equal(-1, SBOTools.GetListNum("Rev"))
    End Sub

    <Fact>
    Public Sub CardNameAndInstallLocation_AreReadByKey()
        Dim id = AddContract("LOC1")
        ' The doubled quotes store the code C'N and the name L'Atelier, so GetCardName must cope
        ' with a quote inside the key.
        Exec("UPDATE OINS SET instLction='Hall B' WHERE internalSN='LOC1'; INSERT INTO OCRD (CardCode, CardName) VALUES ('C''N', 'L''Atelier')")
        ' These two lookups are instance methods, unlike the shared helpers used elsewhere.
        Dim tools As New SBOTools
        Assert.Equal("Hall B", tools.GetInstallLocationContrat(CInt(id)))
        ' An unknown contract gives "".
        Assert.Equal("", tools.GetInstallLocationContrat(-1))
        Assert.Equal("L'Atelier", tools.GetCardName("C'N"))
        Assert.Equal("", tools.GetCardName("none"))
    End Sub

    <Fact>
    Public Sub Series_DefaultAndNameAreRead()
        ' Adds series 3 named 'Contrats' to object '190' and makes it that object's default.
        Exec("INSERT INTO NNM1 VALUES ('190', 3, 'Contrats', 1, 1); UPDATE ONNM SET DfltSeries=3 WHERE ObjectCode='190'")
        Assert.Equal(3, SBOTools.GetDefaultSerie(BoObjectTypes.oServiceContracts))
        Assert.Equal("Contrats", SBOTools.GetIntituleSerie(3, BoObjectTypes.oServiceContracts))
        Assert.Equal("Contrats", SBOTools.GetIntituleSerie(3))
        ' Series 3 belongs to object '190', so asking for it under quotations gives "N/A".
        Assert.Equal("N/A", SBOTools.GetIntituleSerie(3, BoObjectTypes.oQuotations))
    End Sub

    <Fact>
    Public Sub UnitCode_IsFoundExactOrLike()
        Exec("INSERT INTO OWGT VALUES (81, 'kg'), (82, 'kilo')")
        Assert.Equal(81, SBOTools.GetUnitCode("kg"))
        ' With True the text is a LIKE pattern: 'kil%' matches kilo (82) but not kg. Without True,
        ' "kil" matches nothing and gives -1.
        Assert.Equal(82, SBOTools.GetUnitCode("kil%", True))
        Assert.Equal(-1, SBOTools.GetUnitCode("kil"))
    End Sub

    <Fact>
    Public Sub IsSuperUser_ReadsTheConnectedUser()
        Assert.True(SBOTools.IsSuperUser())
        ' The Finally restores SUPERUSER even when the assertion fails. Later tests such as
        ' Auth_IsTheUsersPermission expect manager to start as a superuser.
        Exec("UPDATE OUSR SET SUPERUSER='N' WHERE USER_CODE='manager'")
        Try
            Assert.False(SBOTools.IsSuperUser())
        Finally
            Exec("UPDATE OUSR SET SUPERUSER='Y' WHERE USER_CODE='manager'")
        End Try
    End Sub

    <Fact>
    Public Sub FieldIndex_IsFoundByNameOrTableAndName()
        Dim rs As Recordset = Bo(BoObjectTypes.BoRecordset)
        ' WHERE 1=0 returns no rows but still gives the three columns.
        rs.DoQuery("SELECT o.CardCode, c.Name, o.CardName FROM OCRD o LEFT JOIN OCPR c ON c.CardCode = o.CardCode WHERE 1=0")
        Assert.Equal(2, SBOTools.GetFieldIndex("CardName", rs))
        ' A table-qualified name is matched by the table the column comes from, not by the o/c
        ' aliases. OCPR.Name is index 1, while OCRD.Name gives -1 because the Name column is from
        ' OCPR.
        Assert.Equal(1, SBOTools.GetFieldIndex("OCPR.Name", rs))
        Assert.Equal(2, SBOTools.GetFieldIndex("OCRD.CardName", rs))
        Assert.Equal(-1, SBOTools.GetFieldIndex("OCRD.Name", rs))
    End Sub

    <Fact>
    Public Sub SboValAndStr_UseTheCompanySeparators()
        ' The space is read as the thousands separator and the comma as the decimal one. Writing
        ' uses the comma with no thousands separator.
        Assert.Equal(1234.5, SBOTools.SBOVal("1 234,5"))
        Assert.Equal("1234,5", SBOTools.SBOStr(1234.5))
    End Sub

    <Fact>
    Public Sub DateTexts_AreReadAndWritten()
        Assert.Equal(#3/15/2024#, SBOTools.DStr2Date("20240315"))
        ' Text that is not eight digits gives Nothing, that is, the default Date.
        Assert.Equal(Nothing, SBOTools.DStr2Date("202403"))
        ' The time part is dropped.
        Assert.Equal("20240315", SBOTools.Date2Str(#3/15/2024 10:00:00 AM#))
        Assert.Equal(New TimeSpan(13, 45, 0), SBOTools.TStr2Time("13:45").TimeOfDay)
    End Sub

    <Fact>
    Public Sub Recherche2SQL_TurnsASearchIntoALikePattern()
        ' Traced: the quote is doubled, _ becomes [_], * becomes %, a literal % becomes [%], and a
        ' % is added at the end.
        Assert.Equal("l''e[_]a%u[%]%", SBOTools.Recherche2SQL("l'e_a*u%", True, True))
        ' With both flags False, a plain text comes back unchanged, quote included.
        Assert.Equal("l'eau", SBOTools.Recherche2SQL("l'eau", False, False))
        ' A leading * still becomes %, and a % is added at the end too.
        Assert.Equal("%eau%", SBOTools.Recherche2SQL("*eau", False, False))
    End Sub

    <Fact>
    Public Sub ObjectKey_IsTheDocEntryOfADocNumberOrTheKeyItself()
        ' A bare OQUT row: DocEntry 9001 with DocNum 8001.
        Exec("INSERT INTO OQUT (DocEntry, DocNum) VALUES (9001, 8001)")
        ' For object "23" the DocNum 8001 is turned into DocEntry "9001". For object "2" the key
        ' comes back unchanged, and "-5" throws.
        Assert.Equal("9001", SBOTools.GetObjectKeyFromStrings("23", "8001"))
        Assert.Equal("C1", SBOTools.GetObjectKeyFromStrings("2", "C1"))
        Assert.Throws(Of Exception)(Function() SBOTools.GetObjectKeyFromStrings("-5", "1"))
    End Sub
End Class

''' <summary>Permissions, user queries and formatted searches.</summary>
Public Class SBOToolsDataPermissionsTests
    Public Sub New()
        DataRows.Use()
    End Sub

    Private Shared Function Perm(id As String) As String
        ' Gives name|parent|form type of a permission, with "" for a NULL parent or a missing UPT1
        ' row. The LEFT JOIN keeps a permission that has no form.
        Return SBOTools.GetSelect("SELECT CONCAT(p.Name, '|', COALESCE(p.ParentId, ''), '|', COALESCE(f.FormType, '')) FROM OUPT p " &
                                  "LEFT JOIN UPT1 f ON f.PermId = p.PermId WHERE p.PermId='" & id & "'")
    End Function

    <Fact>
    Public Sub CheckAuth_AddsThePermissionAndRenamesItOnlyWhenAsked()
        ' The first call creates the permission with form i12frm and no parent.
        Assert.Equal(0, SBOTools.CheckAuth("I12_P1", "Droit un", BoUPTOptions.bou_FullReadNone, Nothing, "i12frm"))
        Assert.Equal("Droit un||i12frm", Perm("I12_P1"))
        ' A different name without RenamePermIfDiff leaves the stored name as it is.
        Assert.Equal(0, SBOTools.CheckAuth("I12_P1", "Droit 1", BoUPTOptions.bou_FullReadNone))
        Assert.Equal("Droit un||i12frm", Perm("I12_P1"))
        ' With RenamePermIfDiff only the name changes. The form row stays.
        Assert.Equal(0, SBOTools.CheckAuth("I12_P1", "Droit 1", BoUPTOptions.bou_FullReadNone, RenamePermIfDiff:=True))
        Assert.Equal("Droit 1||i12frm", Perm("I12_P1"))
    End Sub

    <Fact>
    Public Sub CheckAuth_OfAUserTableAddsItsPermissionUnderTheParent()
        Exec("INSERT INTO OUTB (TableName, Descr, TblNum) VALUES ('I12_TA', 't', 41)")
        ' Given a user table name and a parent, CheckAuth makes the table's permission from TblNum
        ' 41. In this test and in the form search test (43 → "11043"), the form type is 11000 plus
        ' the table number.
        Assert.Equal(0, SBOTools.CheckAuth("I12_TA", "I12_P0"))
        Assert.Equal("Table I12_TA|I12_P0|11041", Perm("IXVINOR_UDT41"))
        ' A table missing from OUTB gives -1.
        Assert.Equal(-1, SBOTools.CheckAuth("I12_NONE", "I12_P0"))
    End Sub

    <Fact>
    Public Sub Auth_IsTheUsersPermission()
        ' USR3 gives user 1 read rights on I12_P2 and on the permission of table I12_TH (TblNum
        ' 42).
        Exec("INSERT INTO OUTB (TableName, Descr, TblNum) VALUES ('I12_TH', 't', 42); " &
             "INSERT INTO USR3 VALUES (1, 'I12_P2', 'R'), (1, 'IXVINOR_UDT42', 'R')")
        ' While manager is a superuser, HasAuth gives "F" whatever USR3 holds.
        Assert.Equal("F", SBOTools.HasAuth("I12_P2"))
        Exec("UPDATE OUSR SET SUPERUSER='N' WHERE USER_CODE='manager'")
        Try
            Assert.Equal("R", SBOTools.HasAuth("I12_P2"))
            ' The "R" right maps to boper_ReadOnly.
            Assert.Equal(BoPermission.boper_ReadOnly, SBOTools.GetAuth("I12_P2"))
            ' A permission with no USR3 row gives "N".
            Assert.Equal("N", SBOTools.HasAuth("I12_P3"))
            ' HasAuthOnUDT goes from the table name to that table's permission. An unknown table
            ' gives "N".
            Assert.Equal("R", SBOTools.HasAuthOnUDT("I12_TH"))
            Assert.Equal("N", SBOTools.HasAuthOnUDT("I12_NONE"))
        Finally
            Exec("UPDATE OUSR SET SUPERUSER='Y' WHERE USER_CODE='manager'")
        End Try
    End Sub

    Private Shared Function Search(form As String, item As String) As String
        ' Gives count|query|column|ByField+Refresh+FieldID for one form item. For example,
        ' "1|SELECT 1|-1|NN" is one search, column -1, both flags N and no field.
        Return SBOTools.GetSelect("SELECT CONCAT(COUNT(*), '|', MAX(q.QString), '|', MAX(s.ColID), '|', MAX(s.ByField), MAX(s.Refresh), MAX(COALESCE(s.FieldID, ''))) " &
                                  "FROM CSHS s JOIN OUQR q ON q.IntrnalKey = s.QueryId WHERE s.FormID='" & form & "' AND s.ItemID='" & item & "'")
    End Function

    <Fact>
    Public Sub CheckFormatedSearch_AddsThenKeepsThenOverwrites()
        Assert.Equal(0, SBOTools.CheckFormatedSearch("I12 Cat", "I12 Q1", "SELECT 1", "139", "16"))
        Assert.Equal("1|SELECT 1|-1|NN", Search("139", "16"))
        ' OnUpdatedItem is given here, but without OverwriteQuery the stored search is kept as it
        ' was.
        Assert.Equal(0, SBOTools.CheckFormatedSearch("I12 Cat", "I12 Q1", "SELECT 2", "139", "16", OnUpdatedItem:="4"))
        Assert.Equal("1|SELECT 1|-1|NN", Search("139", "16"))
        ' With OverwriteQuery the query text is replaced, both flags become Y and the field is
        ' item 4.
        Assert.Equal(0, SBOTools.CheckFormatedSearch("I12 Cat", "I12 Q1", "SELECT 2", "139", "16", OnUpdatedItem:="4", OverwriteQuery:=True))
        Assert.Equal("1|SELECT 2|-1|YY4", Search("139", "16"))
        ' Three calls with the same category leave exactly one category row.
        Assert.Equal("1", SBOTools.GetSelect("SELECT COUNT(*) FROM OQCN WHERE CatName='I12 Cat'"))
    End Sub

    <Fact>
    Public Sub UserQueries_CheckFormatedSearch_OnAUserTableTakesItsForm()
        Exec("INSERT INTO OUTB (TableName, Descr, TblNum) VALUES ('I12_TF', 't', 43)")
        ' For a user table "@I12_TF" (TblNum 43), the search goes on form "11043", item "3", with
        ' the field name as column id.
        Assert.Equal(0, SBOTools.UI.UserQueries.CheckFormatedSearch("I12 Cat", "I12 QT", "SELECT 3", "@I12_TF", "U_Col"))
        Assert.Equal("1|SELECT 3|U_Col|NN", Search("11043", "3"))
        ' A user table missing from OUTB throws instead of returning a code.
        Assert.Throws(Of Exception)(Function() SBOTools.UI.UserQueries.CheckFormatedSearch("I12 Cat", "I12 QT", "SELECT 3", "@I12_NONE", "U_Col"))
    End Sub

    <Fact>
    Public Sub AssignFormatedSearch_AddsOrReplacesTheSearchOfAnItem()
        ' Called with only category, name and query, this makes the two queries without tying them
        ' to any form.
        Assert.Equal(0, SBOTools.CheckFormatedSearch("I12 Cat", "I12 QA", "SELECT 'a'"))
        Assert.Equal(0, SBOTools.CheckFormatedSearch("I12 Cat", "I12 QB", "SELECT 'b'"))
        Assert.Equal(0, SBOTools.UI.UserQueries.AssignFormatedSearch("I12 QA", "140", "38", "1"))
        Assert.Equal("I12 QA", SBOTools.UI.UserQueries.GetAssignedFormatedSearchName("140", "38", "1"))
        ' Assigning a second query to the same form, item and column replaces the first: the count
        ' stays 1 and the query is QB's.
        Assert.Equal(0, SBOTools.UI.UserQueries.AssignFormatedSearch("I12 QB", "140", "38", "1"))
        Assert.Equal("1|SELECT 'b'|1|NN", Search("140", "38"))
        ' An unknown query name gives -1.
        Assert.Equal(-1, SBOTools.UI.UserQueries.AssignFormatedSearch("I12 none", "140", "38"))
    End Sub

    <Fact>
    Public Sub ExecuteUserQuery_OpensTheQueryFromTheClientsMenu()
        Assert.Equal(0, SBOTools.CheckFormatedSearch("I12 Exec", "I12 QE", "SELECT 'x42' AS V"))
        ' The category is given in lower case but was made as "I12 Exec", so the category lookup
        ' here does not depend on case.
        SBOTools.ExecuteUserQuery("i12 exec", "I12 QE")
        Dim f = SBOTools.SBOapp.Forms.ActiveForm
        Try
            Assert.Equal("I12 QE", f.Title)
            ' The opened form shows the query's result in its "grid" item: row 0, column 0 holds
            ' x42.
            Assert.Equal("x42", f.Items.Item("grid").Specific.DataTable.GetValue(0, 0))
        Finally
            ' Closing in Finally keeps the form from staying active for later tests.
            f.Close()
        End Try
        ' An unknown query name throws.
        Assert.Throws(Of Exception)(Sub() SBOTools.ExecuteUserQuery("I12 Exec", "none"))
    End Sub
End Class

''' <summary>Copy and compare of data API objects by reflection.</summary>
Public Class SBOToolsDataCopyTests
    Public Sub New()
        DataRows.Use()
    End Sub

    <Fact>
    Public Sub UpdateSboObjectFromAnother_CopiesButExclusionsThroughTheConcordanceWithALog()
        Dim src = AddBP("UPS", "Source", "Bob", "Al")
        ' These values are set in memory only. They are not saved to the source partner.
        src.PeymentMethodCode = "CHQ" : src.ContactPerson = "Bob"
        Dim dst = AddBP("UPD", "Dest", "Zed")
        Dim log = IO.Path.GetTempFileName()
        Using w As New IO.StreamWriter(log)
            ' CardCode and CardName are excluded, so the destination keeps its own.
            ' PeymentMethodCode passes through both tables: CHQ → K in the source table, then K →
            ' VIR in the destination table. That is why OCRD reads "Dest|VIR|Bob".
            SBOTools.UpdateSboObjectFromAnother(src, dst, "BusinessPartners", New ArrayList From {"CardCode", "CardName"}, w, False,
                New Hashtable From {{"PeymentMethodCode", New Hashtable From {{"CHQ", "K"}}}},
                New Hashtable From {{"PeymentMethodCode", New Hashtable From {{"K", "VIR"}}}})
        End Using
        Assert.Equal(0, dst.Update())
        Assert.Equal("Dest|VIR|Bob", SBOTools.GetSelect("SELECT CONCAT(CardName, '|', PymCode, '|', CntctPrsn) FROM OCRD WHERE CardCode='UPD'"))
        ' The source's contact lines replace the destination's single "Zed".
        Assert.Equal("Bob,Al", Contacts("UPD"))
        Assert.Contains("Copie du membre PeymentMethodCode de l'objet BusinessPartners", IO.File.ReadAllText(log))
        IO.File.Delete(log)
        ' Reset so the -1 below can only come from this second call.
        SBOTools.LastErrorNum = 0
        ' The destination table for PeymentMethodCode is empty, so K has no target. The call sets
        ' -1 and a message naming the member. With no writer, no log is written.
        SBOTools.UpdateSboObjectFromAnother(src, dst, "BusinessPartners", New ArrayList From {"CardCode"}, Nothing, False,
            New Hashtable From {{"PeymentMethodCode", New Hashtable From {{"CHQ", "K"}}}}, New Hashtable From {{"PeymentMethodCode", New Hashtable}})
        Assert.Equal(-1, SBOTools.LastErrorNum)
        Assert.Contains("La valeur n'existe pas (PeymentMethodCode)", SBOTools.LastErrorString)
    End Sub

    <Fact>
    Public Sub UpdateSboObjectFromAnother_OneOnlyStopsAfterTheFirstChangedLine()
        Dim src = AddBP("OOS", "Source", "Bob", "Al")
        Dim dst = AddBP("OOD", "Dest", "Zed")
        ' With the last argument True, only the first source line is copied: the destination keeps
        ' one contact, now named "Bob".
        SBOTools.UpdateSboObjectFromAnother(src.ContactEmployees, dst.ContactEmployees, "ContactEmployees", Nothing, Nothing, True)
        Assert.Equal(1, dst.ContactEmployees.Count)
        Assert.Equal("Bob", dst.ContactEmployees.Name)
    End Sub

    <Fact>
    Public Sub CompareSboObjectFromAnother_FindsTheDifferencesButExclusions()
        Dim a = AddBP("CMA", "Un", "Bob", "Al")
        Dim b = AddBP("CMB", "Deux", "Al", "Bob")
        Dim exclusions As New ArrayList From {"CardCode", "CardName"}
        ' The two contact lists hold the same names in reverse order and still compare equal once
        ' the code and name are excluded. Lines are matched by content, not by position.
        Assert.True(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", exclusions))
        ' Renaming b's "Al" to "Zed" leaves a's "Al" with no match.
        b.ContactEmployees.SetCurrentLine(0) : b.ContactEmployees.Name = "Zed"
        Assert.False(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", exclusions))
        Dim file = IO.Path.GetTempFileName()
        Using fw As New IO.StreamWriter(file)
            ' With only CardCode excluded and a writer given, each difference is written as
            ' "member;'source';'destination'". Lines are numbered from 1, so "Ligne 2" is index 1.
            Assert.False(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", New ArrayList From {"CardCode"}, fw))
        End Using
        Dim text = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        Assert.Contains("CardName;'Un';'Deux'", text)
        Assert.Contains("Name (Ligne 2);'Al';'Bob'", text)
    End Sub

    <Fact>
    Public Sub CompareSboObjectFromAnother_MapsThroughTheConcordanceTables()
        Dim a = AddBP("CCA", "Un", "Bob")
        Dim b = AddBP("CCB", "Un", "Robert")
        a.PeymentMethodCode = "CHQ" : b.PeymentMethodCode = "VIR"
        Dim exclusions As New ArrayList From {"CardCode"}
        ' Destination tables (code → destination value) and reverse tables (destination value →
        ' code) for both the contact name and the payment method.
        Dim dst As New Hashtable From {{"Name", New Hashtable From {{"K", "Robert"}}}, {"PeymentMethodCode", New Hashtable From {{"P", "VIR"}}}}
        Dim rev As New Hashtable From {{"Name", New Hashtable From {{"Robert", "K"}}}, {"PeymentMethodCode", New Hashtable From {{"VIR", "P"}}}}
        ' The contact lines are mapped too.
        Assert.True(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", exclusions, Nothing,
            New Hashtable From {{"Name", New Hashtable From {{"Bob", "K"}}}, {"PeymentMethodCode", New Hashtable From {{"CHQ", "P"}}}}, dst, rev))
        ' A source value missing from the source table is a difference, in the header and in a line.
        Assert.False(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", exclusions, Nothing,
            New Hashtable From {{"Name", New Hashtable From {{"Bob", "K"}}}, {"PeymentMethodCode", New Hashtable}}, dst, rev))
        Dim file = IO.Path.GetTempFileName()
        Using fw As New IO.StreamWriter(file)
            ' Comparing only the contact lines with an empty Name table writes an empty source
            ' part and an "Index introuvable" message that carries K.
            Assert.False(SBOTools.CompareSboObjectFromAnother(a.ContactEmployees, b.ContactEmployees, "ContactEmployees", exclusions, fw,
                New Hashtable From {{"Name", New Hashtable}}, dst, rev))
        End Using
        Assert.Contains("Name (Ligne 1);;Index introuvable (Valeur Actuelle : K)", IO.File.ReadAllText(file))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub CheckAllLines_GivesTheDestinationLineEqualToTheSourceLine()
        Dim a = AddBP("CAA", "Un", "Bob", "Al")
        Dim b = AddBP("CAB", "Deux", "Zed", "Al")
        a.ContactEmployees.SetCurrentLine(1)
        Assert.Equal(1, SBOTools.checkAllLines(a.ContactEmployees, b.ContactEmployees, "ContactEmployees", New ArrayList))
        a.ContactEmployees.SetCurrentLine(0)
        Assert.Equal(-1, SBOTools.checkAllLines(a.ContactEmployees, b.ContactEmployees, "ContactEmployees", New ArrayList))
    End Sub

    <Fact>
    Public Sub UpdateBusinessPartner_Sequential_CopiesStepByStepAndSaves()
        Dim src = AddBP("SQS", "Source", "Bob", "Al")
        ' The address, the defaults and two bank accounts are saved and reloaded, so the copy
        ' starts from stored values.
        src.Addresses.AddressName = "Siege" : src.Addresses.AddressType = BoAddressType.bo_BillTo : src.Addresses.City = "Lyon"
        src.BilltoDefault = "Siege" : src.PeymentMethodCode = "CHQ" : src.DefaultBankCode = "B1" : src.DefaultAccount = "123"
        src.BPBankAccounts.Add() : src.BPBankAccounts.BankCode = "B1" : src.BPBankAccounts.AccountNo = "123"
        src.BPBankAccounts.Add() : src.BPBankAccounts.BankCode = "B2" : src.BPBankAccounts.AccountNo = "456"
        Assert.Equal(0, src.Update())
        Assert.True(src.GetByKey("SQS"))
        Dim dst = AddBP("SQD", "Dest", "Zed", "Yan", "Xi")
        SBOTools.LastErrorNum = 0
        ' Only CardCode is excluded, so the name is copied too. The method saves the destination
        ' itself, because the checks read the tables with no Update here.
        SBOTools.UpdateBusinessPartner_Sequential(src, dst, New ArrayList From {"CardCode"})
        Assert.Equal(0, SBOTools.LastErrorNum)
        Assert.Equal("Source|Siege|CHQ|B1|123", SBOTools.GetSelect("SELECT CONCAT(CardName, '|', BillToDef, '|', PymCode, '|', BankCode, '|', DflAccount) FROM OCRD WHERE CardCode='SQD'"))
        ' The destination's three contacts become the source's two, so the third line "Xi" is
        ' gone.
        Assert.Equal("Bob,Al", Contacts("SQD"))
        Assert.Equal("Siege Lyon", SBOTools.GetSelect("SELECT GROUP_CONCAT(CONCAT(Address, ' ', City)) FROM CRD1 WHERE CardCode='SQD'"))
        Assert.Equal("B1 123,B2 456", SBOTools.GetSelect("SELECT GROUP_CONCAT(CONCAT(BankCode, ' ', Account) ORDER BY LineNum) FROM OCRB WHERE CardCode='SQD'"))
    End Sub

    <Fact>
    Public Sub CleanBP_DropsDiscountGroupsOfMissingObjectsAndTheMinusOneBank()
        Exec("INSERT INTO OITB VALUES (5, 'Groupe 5')")
        Dim bp As BusinessPartners = Bo(BoObjectTypes.oBusinessPartners)
        ' Three discount groups: item group 5 (present in OITB), item group 6 (no such group) and
        ' manufacturer 7.
        For Each g In {(DiscountGroupBaseObjectEnum.dgboItemGroups, "5"), (DiscountGroupBaseObjectEnum.dgboItemGroups, "6"), (DiscountGroupBaseObjectEnum.dgboManufacturer, "7")}
            bp.DiscountGroups.Add() : bp.DiscountGroups.BaseObjectType = g.Item1 : bp.DiscountGroups.ObjectEntry = g.Item2
        Next
        ' The leading space is on purpose: CleanBP must still treat this as the -1 bank and clear
        ' it.
        bp.DefaultBankCode = " -1"
        SBOTools.CleanBP(bp)
        ' Only the group whose object exists stays.
        Assert.Equal(1, bp.DiscountGroups.Count)
        bp.DiscountGroups.SetCurrentLine(0)
        Assert.Equal("5", bp.DiscountGroups.ObjectEntry)
        Assert.True(String.IsNullOrEmpty(bp.DefaultBankCode))
    End Sub

    <Fact>
    Public Sub CopyBusinessPartner_BetweenTwoCompanies()
        Dim src = AddBP("CPY", "Copie", "Bob")
        ' The code writes its import file to c:\, which Mono reads as the folder c: of the working directory.
        IO.Directory.CreateDirectory("c:")
        ' A second connection, to i12_dest, next to the main one.
        Dim dest As New Company With {.CompanyDB = "i12_dest"}
        Assert.Equal(0, dest.Connect())
        Try
            ' To a company not connected: Nothing, with the cause.
            Assert.Null(SBOTools.CopyBusinessPartner(src, SBOTools.SBOcomp, New Company))
            Assert.Equal(-1, SBOTools.LastErrorNum)
            Assert.Contains("not connected", SBOTools.LastErrorString)
            SBOTools.LastErrorNum = 0
            ' The copy is an object of the destination company and is not added yet. The test adds
            ' it and reads it back through a recordset of that company.
            Dim copy = SBOTools.CopyBusinessPartner(src, SBOTools.SBOcomp, dest)
            Assert.Equal(0, copy.Add())
            Dim rs As Recordset = dest.GetBusinessObject(BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT CONCAT(o.CardName, '|', c.Name) FROM OCRD o JOIN OCPR c ON c.CardCode = o.CardCode WHERE o.CardCode='CPY'")
            Assert.Equal("Copie|Bob", rs.Fields.Item(0).Value)
            ' Without a folder to save the XML in: Nothing, with the error set.
            IO.Directory.Delete("c:", True)
            ' With the folder gone the copy cannot be made, so the result is Nothing with
            ' LastErrorNum -1.
            Assert.Null(SBOTools.CopyBusinessPartner(src, SBOTools.SBOcomp, dest))
            Assert.Equal(-1, SBOTools.LastErrorNum)
        Finally
            dest.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub CopyCustomerEquipmentCards_GivesANewCardWithTheSameValues()
        Dim card As CustomerEquipmentCards = Bo(BoObjectTypes.oCustomerEquipmentCards)
        card.CustomerCode = "CCE" : card.ItemCode = "ECI" : card.InternalSerialNum = "ECS1" : card.InstallLocation = "Hall"
        Assert.Equal(0, card.Add())
        ' Reloading by the new key gives the card as stored, with EquipmentCardNum set.
        Assert.True(card.GetByKey(CInt(SBOTools.SBOcomp.GetNewObjectKey())))
        Dim copy = SBOTools.CopyCustomerEquipmentCards(card)
        ' The serial is changed before Add, and the check reads the row back by this serial.
        copy.InternalSerialNum = "ECS2"
        Assert.Equal(0, copy.Add())
        ' The copy gets a new key, not the card's.
        Assert.NotEqual(card.EquipmentCardNum.ToString, SBOTools.SBOcomp.GetNewObjectKey())
        Assert.Equal("CCE|ECI|Hall", SBOTools.GetSelect("SELECT CONCAT(customer, '|', itemCode, '|', instLction) FROM OINS WHERE internalSN='ECS2'"))
    End Sub

    <Fact>
    Public Sub CopyServiceContracts_GivesANewContractWithTheSameLines()
        Dim id = AddContract("CSC1", "CSC2")
        Dim sc As ServiceContracts = Bo(BoObjectTypes.oServiceContracts)
        Assert.True(sc.GetByKey(CInt(id)))
        Dim copy = SBOTools.CopyServiceContracts(sc)
        Assert.Equal(0, copy.Add())
        Dim newId = SBOTools.SBOcomp.GetNewObjectKey()
        Assert.NotEqual(id, newId)
        ' The copy has a new id but the same type, serials, card links and notes line by line.
        Assert.Equal(ContractState(id), ContractState(newId))
    End Sub

    <Fact>
    Public Sub CopyInfosOfCS_CopiesTheHeaderOnly()
        Dim src As ServiceContracts = Bo(BoObjectTypes.oServiceContracts)
        Assert.True(src.GetByKey(CInt(AddContract("CIS1"))))
        Dim dst As ServiceContracts = Bo(BoObjectTypes.oServiceContracts)
        Dim dstId = AddContract("CIS2")
        Assert.True(dst.GetByKey(CInt(dstId)))
        ' These header values are changed on the source in memory only. ct_Customer is stored as
        ' 'C'.
        src.Description = "Entête" : src.ContractType = BoContractTypes.ct_Customer : src.EndDate = #1/31/2031# : src.MondayEnabled = BoYesNoEnum.tYES
        SBOTools.CopyInfosOfCS(src, dst)
        Assert.Equal(0, dst.Update())
        ' The header carries the source's values while the destination keeps its own line CIS2.
        ' DATE() drops the time.
        Assert.Equal("Entête|C|2031-01-31|Y|CIS2", SBOTools.GetSelect("SELECT CONCAT(Descriptio, '|', CntrcType, '|', DATE(o.EndDate), '|', MonEnbl, '|', l.InternalSN) " &
                                                                "FROM OCTR o JOIN CTR1 l ON l.ContractID = o.ContractID WHERE o.ContractID=" & dstId))
    End Sub

    <Fact>
    Public Sub XMLRemoveReadOnly_DropsTheReadOnlyProperties()
        Dim q As Documents = Bo(BoObjectTypes.oQuotations)
        Assert.True(q.GetByKey(AddQuote("XRO", "A")))
        Dim x As New Xml.XmlDocument
        x.LoadXml(q.GetAsXML())
        SBOTools.XMLRemoveReadOnly(x, "Documents")
        Assert.Equal(0, SBOTools.LastErrorNum)
        ' Read-only properties such as DocEntry and LineNum are removed. Writable ones such as
        ' DocNum and ItemCode stay.
        Assert.Null(x.SelectSingleNode("/BOM/BO/Documents/row/DocEntry"))
        Assert.Null(x.SelectSingleNode("/BOM/BO/Document_Lines/row/LineNum"))
        Assert.NotNull(x.SelectSingleNode("/BOM/BO/Documents/row/DocNum"))
        Assert.NotNull(x.SelectSingleNode("/BOM/BO/Document_Lines/row/ItemCode"))
        ' A read-only property to keep stays, and the second object of a document is cleaned too.
        x.LoadXml(q.GetAsXML())
        ' DocumentElement is BOM and its InnerXml is the BO element, so writing it twice gives a
        ' document with two BO elements.
        x.LoadXml("<BOM>" & x.DocumentElement.InnerXml & x.DocumentElement.InnerXml & "</BOM>")
        ' Only the object at /BOM/BO[2] is cleaned, and LineNum is kept there because it is in the
        ' keep list.
        SBOTools.XMLRemoveReadOnly(x, "Documents", "/BOM/BO[2]", New ArrayList From {"LineNum"})
        Assert.Null(x.SelectSingleNode("/BOM/BO[2]/Documents/row/DocEntry"))
        Assert.NotNull(x.SelectSingleNode("/BOM/BO[2]/Document_Lines/row/LineNum"))
        ' An unknown object name sets LastErrorNum to -1.
        SBOTools.XMLRemoveReadOnly(x, "NoSuchObject")
        Assert.Equal(-1, SBOTools.LastErrorNum)
    End Sub

    <Fact>
    Public Sub UserFieldsCopy_CopiesTheMandatoryFieldsOrAll()
        ' U_Must is NOT NULL and U_Opt allows NULL. Registering the table in OUTB lets
        ' UserTables.Item find it.
        Exec("CREATE TABLE ""@I12_UF"" (Code VARCHAR(50) NOT NULL PRIMARY KEY, Name VARCHAR(100), U_Must VARCHAR(10) NOT NULL DEFAULT '', U_Opt VARCHAR(10));" &
             "INSERT INTO OUTB (TableName, Descr, TblNum) VALUES ('I12_UF', 'uf', 44)")
        ' Each Item call gives a separate object, so src, mandatory and all do not share field
        ' values.
        Dim src = SBOTools.SBOcomp.UserTables.Item("I12_UF")
        src.UserFields.Fields.Item("U_Must").Value = "M"
        src.UserFields.Fields.Item("U_Opt").Value = "O"
        Dim mandatory = SBOTools.SBOcomp.UserTables.Item("I12_UF")
        ' By default only the NOT NULL field is copied: U_Opt stays NULL on the target.
        SBOTools.DI.UserFieldsCopy(src, mandatory)
        Assert.Equal("M", mandatory.UserFields.Fields.Item("U_Must").Value)
        Assert.Equal(BoYesNoEnum.tYES, mandatory.UserFields.Fields.Item("U_Opt").IsNull)
        Dim all = SBOTools.SBOcomp.UserTables.Item("I12_UF")
        ' With False every user field is copied.
        SBOTools.DI.UserFieldsCopy(src, all, False)
        Assert.Equal("O", all.UserFields.Fields.Item("U_Opt").Value)
    End Sub
End Class

''' <summary>Unlinking and relinking service contracts and equipment cards.</summary>
Public Class SBOToolsDataLinksTests
    Public Sub New()
        DataRows.Use()
    End Sub

    <Fact>
    Public Sub ServiceContract_UnlinkedLinesComeBackOnRelink()
        Dim id = AddContract("UL1", "UL2")
        Dim linked = ContractState(id)
        Assert.Equal("S:UL1/linked/note UL1,UL2/linked/note UL2", linked)
        ' After unlinking, the contract is type "I" with one line that has no serial and no card
        ' but keeps the first line's note.
        Assert.True(SBOTools.UnLinkServiceContract(id))
        Assert.Equal("I:/-/note UL1", ContractState(id))
        Assert.True(SBOTools.ReLinkServiceContract(id))
        Assert.Equal(linked, ContractState(id))
        ' Relinking brings back the exact earlier state and removes the contract's entry from the
        ' backup collection.
        Assert.False(SBOTools.colBackupLinkServiceContract.Contains(id))
    End Sub

    <Fact>
    Public Sub EquipmentCard_UnlinkedContractsComeBackAlsoAfterARollback()
        Dim id = AddContract("UE1")
        Dim linked = ContractState(id)
        ' The card linked to the contract's line.
        Dim ins = CInt(SBOTools.GetSelect("SELECT InsID FROM CTR1 WHERE ContractID=" & id))
        Assert.True(SBOTools.UnLinkCustomerEquipmentCard(ins))
        ' Unlinking the card leaves its contract in the same unlinked state that
        ' UnLinkServiceContract gives.
        Assert.Equal("I:/-/note UE1", ContractState(id))
        Assert.True(SBOTools.ReLinkCustomerEquipmentCard(ins))
        Assert.Equal(linked, ContractState(id))

        SBOTools.StartTransaction()
        Assert.True(SBOTools.UnLinkCustomerEquipmentCard(ins))
        ' After a rollback the database is linked again.
        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
        Assert.Equal(linked, ContractState(id))
        ' The rollback also empties both backup collections, so the unlink/relink pair below works
        ' again.
        Assert.Equal(0, SBOTools.colBackupLinkCustomerEquipmentCard.Count)
        Assert.False(SBOTools.colBackupLinkServiceContract.Contains(id))
        Assert.True(SBOTools.UnLinkCustomerEquipmentCard(ins))
        Assert.True(SBOTools.ReLinkCustomerEquipmentCard(ins))
        Assert.Equal(linked, ContractState(id))
    End Sub

    <Fact>
    Public Sub CorrectServiceContractNextKey_TakesTheNextFreeNumber()
        Dim id = CInt(AddContract("NK1"))
        ' Puts the next key behind the contracts that already exist.
        Exec("UPDATE ONNM SET AutoKey=1 WHERE ObjectCode='190'")
        Assert.True(SBOTools.CorrectServiceContractNextKey())
        ' The contract just added is the newest, so the next free number is id + 1.
        Assert.Equal((id + 1).ToString, SBOTools.GetSelect("SELECT AutoKey FROM ONNM WHERE ObjectCode='190'"))
    End Sub
End Class

''' <summary>Quotations and documents through SBOTools and SBOTools.DI.</summary>
Public Class SBOToolsDataDocumentsTests
    Public Sub New()
        DataRows.Use()
    End Sub

    <Fact>
    Public Sub QuotationSuperUpdate_KeepsTheQuotationOfTheSameCustomer()
        ' The ship-to address LIV2 of QS1 has an empty Block.
        Exec("INSERT INTO CRD1 (CardCode, LineNum, Address, AdresType, Street, Block, ZipCode, City) VALUES ('QS1', 0, 'LIV2', 'S', '1 rue X', '', '75001', 'Paris')")
        Dim entry = AddQuote("QS1", "A", "B")
        ' With the same customer and no new series, the quotation keeps its DocEntry and only the
        ' ship-to changes.
        Assert.Equal(entry.ToString, SBOTools.QuotationSuperUpdate(entry.ToString, "QS1", True, True, "LIV2"))
        Assert.Equal("LIV2", Quote(entry, "ShipToCode"))
        ' Series 2 is the one Use added for object '23'. A new series gives a new quotation.
        Dim newEntry = SBOTools.QuotationSuperUpdate(entry.ToString, "QS1", True, True, "LIV2", pNewSouche:=2)
        Assert.NotEqual(entry.ToString, newEntry)
        ' Address2 is built from Street, Block, then ZipCode and City separated by a space, with
        ' CRLF between the parts. The empty Block leaves an empty middle line.
        Assert.Equal("2|QS1|LIV2|1 rue X" & vbCrLf & vbCrLf & "75001 Paris", Quote(newEntry, "CONCAT(Series, '|', CardCode, '|', ShipToCode, '|', Address2)"))
        Assert.Equal(QuoteLines(entry), QuoteLines(newEntry))
    End Sub

    <Fact>
    Public Sub QuotationSuperUpdate_MakesANewQuotationForAnotherCustomer()
        Exec("INSERT INTO CRD1 (CardCode, LineNum, Address, AdresType, Street, City) VALUES ('QO2', 0, 'LIV2', 'S', '2 rue Y', 'Lyon')")
        Dim entry = AddQuote("QO1", "A", "B")
        ' Another customer gives a new quotation. The old one keeps QO1.
        Dim newEntry = SBOTools.QuotationSuperUpdate(entry.ToString, "QO2", False, True, "LIV2")
        ' ZipCode is NULL here, so the last part starts with a space. The sales person is cleared
        ' (NULL read as 0) and CHQ is kept.
        Assert.Equal("QO2|LIV2|2 rue Y" & vbCrLf & vbCrLf & " Lyon|0|CHQ", Quote(newEntry, "CONCAT(CardCode, '|', ShipToCode, '|', Address2, '|', COALESCE(SlpCode, 0), '|', PeyMethod)"))
        Assert.Equal(QuoteLines(entry), QuoteLines(newEntry))
        Assert.Equal("QO1", Quote(entry, "CardCode"))
        ' The Integer overload takes a DocNum and returns the new DocNum, so the check looks it up
        ' in series 1. With both flags False, ShipToCode stays empty and sales person 3 is kept.
        Dim newNum = SBOTools.QuotationSuperUpdate(CInt(Quote(entry, "DocNum")), "QO3", False, False)
        Assert.Equal("QO3||3", SBOTools.GetSelect("SELECT CONCAT(CardCode, '|', COALESCE(ShipToCode, ''), '|', SlpCode) FROM OQUT WHERE DocNum=" & newNum & " AND Series=1"))
        ' An unknown DocNum gives "" and a message containing "introuvable".
        Assert.Equal("", SBOTools.QuotationSuperUpdate(-1, "QO3", False, False))
        Assert.Contains("introuvable", SBOTools.LastErrorString)
    End Sub

    <Fact>
    Public Sub DuplicateClosedQuotations_CopiesTheQuotationByEntryOrNumber()
        Dim entry = AddQuote("DQ1", "A", "B")
        ' Given a DocEntry string and series 2, this returns the copy's DocEntry. The sales person
        ' is cleared.
        Dim copy = SBOTools.DuplicateClosedQuotations(entry.ToString, 2)
        Assert.Equal("DQ1|2|0", Quote(copy, "CONCAT(CardCode, '|', Series, '|', COALESCE(SlpCode, 0))"))
        Assert.Equal(QuoteLines(entry), QuoteLines(copy))
        Dim docNum = CInt(Quote(entry, "DocNum"))
        ' Given a DocNum, this returns the copy's DocNum in series 1, which differs from the
        ' original.
        Dim copyNum = SBOTools.DuplicateClosedQuotations(docNum)
        Assert.Equal("DQ1", SBOTools.GetSelect("SELECT CardCode FROM OQUT WHERE Series=1 AND DocNum=" & copyNum))
        Assert.NotEqual(docNum.ToString, copyNum)
    End Sub

    <Fact>
    Public Sub QuotationCopies_RefusedGiveAnEmptyKey_AlsoWhereTheDriveRootCannotBeWritten()
        ' Under Mono c:\ is the folder c: of the working directory: without it, as for a user without
        ' rights on the drive root, nothing can be written there.
        If IO.Directory.Exists("c:") Then IO.Directory.Delete("c:", True)
        Dim entry = AddQuote("QRF", "A")
        SBOTools.LastErrorNum = 0
        ' Series 99 does not exist, so the copy fails: the result is "" and LastErrorNum is
        ' nonzero.
        Assert.Equal("", SBOTools.DuplicateClosedQuotations(entry.ToString, 99))
        Assert.NotEqual(0, SBOTools.LastErrorNum)
        SBOTools.LastErrorNum = 0
        Assert.Equal("", SBOTools.QuotationSuperUpdate(entry.ToString, "QRF", True, True, pNewSouche:=99))
        Assert.NotEqual(0, SBOTools.LastErrorNum)
    End Sub

    <Fact>
    Public Sub DocumentsAddAndUpdate_StoreTheDocumentInATransactionOfTheirOwn()
        Dim q As Documents = Bo(BoObjectTypes.oQuotations)
        q.CardCode = "DAU" : q.Lines.ItemCode = "A" : q.Lines.Quantity = 3 : q.Lines.UnitPrice = 9.5
        Assert.Equal(0, SBOTools.DI.Documents.Add(q))
        Dim entry = SBOTools.SBOcomp.GetNewObjectKey()
        ' The method opened its own transaction and has ended it.
        Assert.False(SBOTools.SBOcomp.InTransaction)
        Assert.Equal("A:3:9.5", QuoteLines(entry))
        Assert.True(q.GetByKey(CInt(entry)))
        q.Lines.Quantity = 4
        Assert.Equal(0, SBOTools.DI.Documents.Update(q))
        Assert.Equal("A:4:9.5", QuoteLines(entry))
    End Sub

    <Fact>
    Public Sub DocumentsAdd_Refused_EndsItsTransaction_SoTheNextIsCommitted()
        Dim q As Documents = Bo(BoObjectTypes.oQuotations)
        ' Series 99 makes Add fail.
        q.CardCode = "DAR" : q.Series = 99 : q.Lines.ItemCode = "A"
        Assert.NotEqual(0, SBOTools.DI.Documents.Add(q))
        ' The failed Add still ended its transaction.
        Assert.False(SBOTools.SBOcomp.InTransaction)
        q.Series = 1
        Assert.Equal(0, SBOTools.DI.Documents.Add(q))
        ' A separate connection sees only committed rows, so the count of 1 shows the second Add
        ' was committed. MySqlConnector gives COUNT(*) as a Long.
        Using cn = MariaDbBridge.Db.Open("", "i12_main")
            Assert.Equal(1L, New MySqlConnector.MySqlCommand("SELECT COUNT(*) FROM OQUT WHERE CardCode = 'DAR'", cn).ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub CorrigeDocFromSource_MakesTheDestinationLinesThoseOfTheSource()
        Dim entry = AddQuote("CDS", "A", "X", "B")
        Dim dst As Documents = Bo(BoObjectTypes.oQuotations)
        Assert.True(dst.GetByKey(entry))
        Dim src As Documents = Bo(BoObjectTypes.oQuotations)
        ' The source has two lines: A (5 at price 7) and "b" (quantity 1, no price).
        src.Lines.ItemCode = "A" : src.Lines.Quantity = 5 : src.Lines.UnitPrice = 7
        src.Lines.Add() : src.Lines.ItemCode = "b" : src.Lines.Quantity = 1
        Assert.True(SBOTools.DI.Documents.CorrigeDocFromSource(src, dst))
        Assert.Equal(0, dst.Update())
        ' After the correction, the destination lines are exactly the source's: X is gone, A takes
        ' 5 and 7, and the "b" line, which sets no price, ends at price 10 like the stored lines.
        Assert.Equal("A:5:7,b:1:10", QuoteLines(entry))
    End Sub

    <Fact>
    Public Sub ClearLines_RemovesEveryLine()
        Dim entry = AddQuote("CLL", "A", "B", "C")
        Dim q As Documents = Bo(BoObjectTypes.oQuotations)
        Assert.True(q.GetByKey(entry))
        ' The lines are removed only in memory. Update stores the quotation with none.
        SBOTools.DI.Documents.ClearLines(q)
        Assert.Equal(0, q.Update())
        Assert.Equal("0", SBOTools.GetSelect("SELECT COUNT(*) FROM QUT1 WHERE DocEntry=" & entry))
    End Sub

    <Fact>
    Public Sub BusinessObjectManager_HandsOutObjectsOfItsCompany()
        Dim dest As New Company With {.CompanyDB = "i12_dest"}
        Assert.Equal(0, dest.Connect())
        Try
            ' A manager bound to i12_dest hands out objects of that company, as DATABASE() shows.
            Dim m As New SBOTools.DI.BusinessObjectManager(dest)
            Dim rs As Recordset = m.GetBusinessObject(BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT DATABASE()")
            Assert.Equal("i12_dest", rs.Fields.Item(0).Value)
            Dim bp As BusinessPartners = m.GetBusinessObject(BoObjectTypes.oBusinessPartners)
            Assert.False(bp.GetByKey("none"))
            m.Dispose()
            ' Disposing twice must not throw.
            m.Dispose()
        Finally
            dest.Disconnect()
        End Try
        ' Without a company, the manager's objects use the main connection, i12_main.
        Using m As New SBOTools.DI.BusinessObjectManager
            Dim rs As Recordset = m.GetBusinessObject(BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT DATABASE()")
            Assert.Equal("i12_main", rs.Fields.Item(0).Value)
        End Using
    End Sub
End Class
