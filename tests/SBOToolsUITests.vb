Imports LorriNo

''' <summary>SBOTools on the client's forms: item values, forms, grids, registered forms, data tables,
''' form settings and the selection and search dialogs.</summary>
Public Class SBOToolsUITests

    ''' <summary>
    ''' One schema for every test in the class; the constructor exports it and the shared
    ''' constructor drops it.
    ''' </summary>
    Private Const Db As String = "i11_ui"

    ''' <summary>
    ''' Runs once before the first test and drops the schema, so the user tables created below start
    ''' absent and their Add calls can return 0.
    ''' </summary>
    Shared Sub New()
        Using cn = MariaDbBridge.Db.Open("", Db)
            MariaDbBridge.Db.Execute(cn, "DROP DATABASE " & Db)
        End Using
    End Sub

    ''' <summary>
    ''' A new instance is built for each test, so each test reconnects with the variable already
    ''' set.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", Db)
        Assert.True(SBOTools.Connect("i11"), SBOTools.LastErrorString)
    End Sub

    Private Shared ReadOnly Property App As SAPbouiCOM.Application
        Get
            Return SBOTools.SBOapp
        End Get
    End Property

    ''' <summary>Opens a form of that uid (its type too) with those user data sources (uid:type) and items.</summary>
    Private Shared Function Open(uid As String, sources As String, items As String, Optional type As String = Nothing, Optional extra As String = "") As SAPbouiCOM.Form
        ' Each "uid:type" entry of the comma list becomes one datasource element, so
        ' "udO:dt_SHORT_TEXT,udT:dt_SHORT_TEXT" gives two; empty entries are dropped, so "" adds
        ' none, and an entry without a colon throws at Split(1).
        Dim ds = String.Concat(sources.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(
            Function(s) "<datasource uid=""" & s.Split(":"c)(0) & """ type=""" & s.Split(":"c)(1) & """/>"))
        ' FormType falls back to the uid when no type is given; extra is pasted raw into the form
        ' tag, so it must be complete attributes such as BorderStyle="1".
        App.LoadBatchActions("<Application><forms><action type=""add""><form uid=""" & uid & """ FormType=""" & If(type, uid) & """ visible=""1"" " & extra & ">" &
            "<datasources><userdatasources><action type=""add"">" & ds & "</action></userdatasources></datasources>" &
            "<items><action type=""add"">" & items & "</action></items></form></action></forms></Application>")
        ' Requires an empty error list, so a malformed batch fails here rather than later at
        ' SBOforms.Item.
        Assert.Equal("<result><errors/></result>", App.GetLastBatchResults())
        Return SBOTools.SBOforms.Item(uid)
    End Function

    ''' <summary>
    ''' One item of each kind GetValItem reads; the two option buttons bind the same user source udO
    ''' with ValOn 1 and 2, so selecting either writes its ValOn into udO.
    ''' </summary>
    Private Const ItemKinds As String =
        "<item uid=""e"" type=""it_EDIT""/><item uid=""s"" type=""it_STATIC""><specific caption=""Libellé""/></item>" &
        "<item uid=""b"" type=""it_BUTTON""><specific caption=""Go""/></item><item uid=""k"" type=""it_CHECK_BOX""/>" &
        "<item uid=""c"" type=""it_COMBO_BOX""><specific><ValidValues><action type=""add""><ValidValue value=""A"" description=""a""/><ValidValue value=""B"" description=""b""/></action></ValidValues></specific></item>" &
        "<item uid=""o1"" type=""it_OPTION_BUTTON""><specific ValOn=""1""><databind databound=""1"" table="""" alias=""udO""/></specific></item>" &
        "<item uid=""o2"" type=""it_OPTION_BUTTON""><specific ValOn=""2""><databind databound=""1"" table="""" alias=""udO""/></specific></item>" &
        "<item uid=""m"" type=""it_MATRIX""><specific><columns><action type=""add""><column uid=""c1""/></action></columns></specific></item>" &
        "<item uid=""bc"" type=""it_BUTTON_COMBO""><specific><ValidValues><action type=""add""><ValidValue value=""X"" description=""x""/></action></ValidValues></specific></item>"

    ''' <summary>
    ''' Polls every 20 ms for at most 5 seconds and checks once more after the loop, so it returns
    ''' False on timeout rather than throwing.
    ''' </summary>
    Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim limit = Date.Now.AddSeconds(5)
        Do Until cond() OrElse Date.Now > limit
            Threading.Thread.Sleep(20)
        Loop
        Return cond()
    End Function

#Region "Item values"
    <Fact>
    Public Sub GetVal_ReadsEachKindOfItem()
        Dim uid = Open("i11_get", "udO:dt_SHORT_TEXT", ItemKinds).UniqueID
        App.UserSetValue(uid, "e", "saisi")
        App.UserSetValue(uid, "c", "B")
        App.UserPress(uid, "k")
        App.UserPress(uid, "o2")
        ' Traced per item: the edit gives the typed text, the static and button their captions,
        ' the box pressed once "True", the combo its chosen value, both option buttons the shared
        ' udO value "2", and the matrix "".
        Assert.Equal({"saisi", "Libellé", "Go", "True", "B", "2", "2", ""},
                     {"e", "s", "b", "k", "c", "o1", "o2", "m"}.Select(Function(i) SBOTools.GetValItem(uid, i)))
        Assert.Equal("2", SBOTools.GetValDataSource(uid, "udO"))
        ' A missing item or source reads as "", the error kept for the caller.
        Assert.Equal("", SBOTools.GetValItem(uid, "none"))
        Assert.Equal("", SBOTools.GetValDataSource(uid, "none", False))
        Assert.Equal("SBOTools.GetValDataSource(" & uid & ",none)", SBOTools.LastErrorSource)
    End Sub

    <Fact>
    Public Sub SetVal_WritesItemsCellsAndSources_AlsoLater()
        ' udO is bound by the option buttons; udT is a free source no item uses.
        Dim uid = Open("i11_set", "udO:dt_SHORT_TEXT,udT:dt_SHORT_TEXT", ItemKinds).UniqueID
        SBOTools.SetValEditText(uid, "e", "texte")
        ' Cell overload: column c1, row 2 of matrix m.
        SBOTools.SetValEditText(uid, "m", "c1", 2, "cellule")
        SBOTools.SetValCheckBox(uid, "k", True)
        SBOTools.SetValOption(uid, "o1", "1")
        SBOTools.SetValDataSource(uid, "udT", "libre")
        ' Reads the cell straight through the UI API, so the write is checked without going
        ' through SBOTools.
        Dim cell = Function(r As Integer) SBOTools.SBOforms.Item(uid).Items.Item("m").Specific.Columns.Item("c1").Cells.Item(r).Specific.Value
        ' GetValOption on o2 reads "1" after o1 was set because both buttons share udO.
        Assert.Equal({"texte", "cellule", "True", "1", "libre"},
                     {SBOTools.GetValEditText(uid, "e"), cell(2), SBOTools.GetValItem(uid, "k"), SBOTools.GetValOption(uid, "o2"),
                      SBOTools.GetValDataSource(uid, "udT")})
        ' Selecting o2 writes its ValOn "2" into udO, which o1 then reads.
        SBOTools.SetValOption(uid, "o2", True)
        Assert.Equal("2", SBOTools.GetValOption(uid, "o1"))
        ' The delayed path sets the value from another thread, after the call returns.
        SBOTools.SetValEditText(uid, "e", "plus tard", True)
        ' The cell write also goes through the delayed path.
        SBOTools.SetValEditText(uid, "m", "c1", 3, "ligne 3", True, 100)
        ' Both values only appear after the calls return, so the check must poll instead of
        ' asserting at once.
        Assert.True(WaitFor(Function() SBOTools.GetValEditText(uid, "e") = "plus tard" AndAlso cell(3) = "ligne 3"))
    End Sub

    <Fact>
    Public Sub ClearCombos_EmptyTheirValidValues()
        ' Adds a grid to the usual items so a grid combo column can be cleared too.
        Dim f = Open("i11_clr", "udO:dt_SHORT_TEXT", ItemKinds & "<item uid=""g"" type=""it_GRID""/>")
        Dim g As SAPbouiCOM.Grid = f.Items.Item("g").Specific
        g.DataTable.ExecuteQuery("SELECT 'A' AS K")
        ' The column must be turned into a combo before the cast to ComboBoxColumn below.
        g.Columns.Item("K").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        Dim col As SAPbouiCOM.ComboBoxColumn = g.Columns.Item("K")
        col.ValidValues.Add("1", "un")
        col.ValidValues.Add("2", "deux")
        SBOTools.ClearComboBox(f.Items.Item("c").Specific)
        SBOTools.ClearComboBoxColumn(col)
        SBOTools.ClearButtonCombo(f.Items.Item("bc").Specific)
        ' Each of the three clear calls must leave its list with no valid values.
        Assert.Equal({0, 0, 0}, {f.Items.Item("c").Specific.ValidValues.Count, col.ValidValues.Count, f.Items.Item("bc").Specific.ValidValues.Count})
    End Sub
#End Region

#Region "Forms"
    <Fact>
    Public Sub Forms_AreFoundByUidAndType_AndAwaited()
        Open("i11_fa", "", "", "i11_ft")
        ' Both forms share type i11_ft and i11_fb is opened last.
        Open("i11_fb", "", "", "i11_ft")
        Assert.Equal({True, False, True, False}, {SBOTools.FormExists("i11_fb"), SBOTools.FormExists("i11_none"),
                     SBOTools.FormTypeExists("i11_ft"), SBOTools.FormTypeExists("i11_none")})
        ' With two forms of the type open, the one opened later, i11_fb, is returned.
        Assert.Equal("i11_fb", SBOTools.GetLastFormByType("i11_ft").UniqueID)
        ' The form appears 300 ms after WaitForm starts, so WaitForm has to keep checking rather
        ' than answer at once.
        Dim later As New Threading.Thread(Sub()
                                              Threading.Thread.Sleep(300)
                                              Open("i11_fw", "", "")
                                          End Sub)
        later.Start()
        Assert.True(SBOTools.WaitForm("i11_fw", True))
        ' A form that never opens makes WaitForm return False instead of blocking the test.
        Assert.False(SBOTools.WaitForm("i11_none", False, 1))
    End Sub

    <Fact>
    Public Sub ClientForm_HasItsTable_AndReloadsItsRecord()
        ' The document row is written into the company tables before the client's form 149 opens,
        ' so it can be loaded.
        MariaDbBridge.Db.Execute(App.Company.GetDICompany().StandInConnection, "INSERT INTO OQUT (DocEntry, DocNum, Series) VALUES (1, 11, 5)")
        Dim f = App.UserOpenForm("149")
        ' The table name matches whatever its case ("oqut"), a table the form lacks gives False,
        ' and so does a form with no database sources at all.
        Assert.Equal({True, False, False}, {SBOTools.DBSourceExists(f.UniqueID, "oqut"), SBOTools.DBSourceExists(f.UniqueID, "OCRD"),
                     SBOTools.DBSourceExists(Open("i11_nodb", "", "").UniqueID, "OQUT")})
        App.UserLoadDocument(f.UniqueID, "1")
        ' Changes the row behind the open form, so only a reload can show Series 6.
        MariaDbBridge.Db.Execute(App.Company.GetDICompany().StandInConnection, "UPDATE OQUT SET Series = 6")
        ' ReLoadForm is an instance method, hence the new SBOTools; afterwards item 88 shows the
        ' new Series and the form is back in OK mode, not left modified.
        Call New SBOTools().ReLoadForm(f.UniqueID)
        Assert.Equal("6", f.Items.Item("88").Specific.Value)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)
    End Sub
#End Region

#Region "Grids"
    ''' <summary>A grid grouped on two columns: 0 a, 1 a/x, 2 leaf, 3 a/y, 4 leaf, 5 b, 6 b/z, 7 leaf.</summary>
    Private Shared Function GroupedGrid(uid As String) As SAPbouiCOM.Grid
        ' Three data rows grouped on G then H with CollapseLevel 2 give the eight rows listed
        ' above; N holds integers and F decimals.
        Dim g As SAPbouiCOM.Grid = Open(uid, "", "<item uid=""g"" type=""it_GRID""/>").Items.Item("g").Specific
        g.DataTable.ExecuteQuery("SELECT 'a' AS G, 'x' AS H, 1 AS N, 1.5 AS F UNION ALL SELECT 'a', 'y', 2, 2.5 UNION ALL SELECT 'b', 'z', 3, 3.5")
        g.CollapseLevel = 2
        Return g
    End Function

    Private Shared Function Selected(g As SAPbouiCOM.Grid) As Integer()
        ' Rows are read in selection order, then sorted, so the asserts do not depend on click
        ' order.
        Return Enumerable.Range(0, g.Rows.SelectedRows.Count).Select(Function(i) g.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)).OrderBy(Function(r) r).ToArray()
    End Function

    Private Shared Sub Click(g As SAPbouiCOM.Grid, row As Integer, Optional modifiers As Integer = 0)
        ' Only Row and Modifiers are set on the event passed to SelectGridRow.
        SBOTools.SelectGridRow(g, New SAPbouiCOM.ItemEvent With {.Row = row, .Modifiers = CType(modifiers, SAPbouiCOM.BoModifiersEnum)})
    End Sub

    <Fact>
    Public Sub SelectGridRow_SelectsAsTheModeAndKeysSay()
        Dim g = GroupedGrid("i11_sel")
        Click(g, 2)
        ' With modifier 512 the click on 6 selects the whole span from the earlier row 2, group
        ' rows 3 and 5 included.
        Click(g, 6, 512)
        Assert.Equal({2, 3, 4, 5, 6}, Selected(g))
        ' Modifier 2 removes only row 4 and keeps the other selected rows.
        Click(g, 4, 2)
        Assert.Equal({2, 3, 5, 6}, Selected(g))
        ' A click without modifiers replaces the selection with row 7.
        Click(g, 7)
        Assert.Equal({7}, Selected(g))
        ' True on group row 0 adds it and every row under it, 1 to 4, keeps 7 selected, and
        ' expands row 0.
        SBOTools.SelectGridRow_Recurs(g, 0, True)
        Assert.Equal({0, 1, 2, 3, 4, 7}, Selected(g))
        Assert.True(g.Rows.IsExpanded(0))
        ' False on row 1 drops it and its leaf 2 only; rows 3 and 4 under a/y stay selected.
        SBOTools.SelectGridRow_Recurs(g, 1, False)
        Assert.Equal({0, 3, 4, 7}, Selected(g))
        g.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
        Click(g, 5)
        Assert.Equal({5}, Selected(g))
        ' In single mode a second click on the selected row clears the selection.
        Click(g, 5)
        Assert.Empty(Selected(g))
    End Sub

    <Fact>
    Public Sub GridTools_ReadLevelsAndLeaves_AndSetColumns()
        Dim g = GroupedGrid("i11_grid")
        ' Levels traced: group rows 0 and 5 give 0, the a/x and b/z rows 1 and 6 give 1, leaf 2
        ' gives 2; with no row given and nothing selected the answer is -1.
        Assert.Equal({0, 1, 2, 1, 0, -1}, {SBOTools.UI.Grid.GetRowCollapseLevel(g, 0), SBOTools.UI.Grid.GetRowCollapseLevel(g, 1),
                     SBOTools.UI.Grid.GetRowCollapseLevel(g, 2), SBOTools.UI.Grid.GetRowCollapseLevel(g, 6),
                     SBOTools.UI.Grid.GetRowCollapseLevel(g, 5), SBOTools.UI.Grid.GetRowCollapseLevel(g)})
        g.Rows.SelectedRows.Add(3)
        ' Without a row argument the level is taken from the selected row, here a/y at 1.
        Assert.Equal(1, SBOTools.UI.Grid.GetRowCollapseLevel(g))
        ' From group row 5 the first leaf below it is 7; a leaf row such as 2 returns itself.
        Assert.Equal({7, 2}, {SBOTools.UI.Grid.GetLeafOfRow(g, 5), SBOTools.UI.Grid.GetLeafOfRow(g, 2)})
        SBOTools.SetRightJustifiedColumns(g)
        ' Only F, the decimal column, becomes right-justified; the text columns and integer N do
        ' not.
        Assert.Equal({False, False, False, True}, g.Columns.Select(Function(c) c.RightJustified))
        SBOTools.UI.Grid.EditableAllColumns(g, False)
        Assert.Equal({False, False, False, False}, g.Columns.Select(Function(c) c.Editable))
        g.Columns.Item("G").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        Dim col As SAPbouiCOM.ComboBoxColumn = g.Columns.Item("G")
        ' A two-column query gives value and description; without the third argument the old
        ' values are replaced.
        SBOTools.UI.Grid.LoadValidValuesByInLine(col, "SELECT 'a', 'A' UNION ALL SELECT 'b', 'B'")
        ' True appends, so c joins a and b; the one-column query gives a value alone.
        SBOTools.UI.Grid.LoadValidValuesByInLine(col, "SELECT 'c'", True)
        Assert.Equal({"a", "b", "c"}, col.ValidValues.Select(Function(v) v.Value))
        SBOTools.UI.Grid.LoadValidValuesByInLine(col, "SELECT 'd'")
        Assert.Equal({"d"}, col.ValidValues.Select(Function(v) v.Value))
    End Sub

    <Fact>
    Public Sub ComboBox_LoadsValidValuesInLineAndByBatch()
        Dim uid = Open("i11_cb", "", "<item uid=""c"" type=""it_COMBO_BOX""/>").UniqueID
        Dim cb As SAPbouiCOM.ComboBox = SBOTools.SBOforms.Item(uid).Items.Item("c").Specific
        Dim values = Function() String.Join(",", cb.ValidValues.Select(Function(v) v.Value))
        SBOTools.UI.ComboBox.LoadValidValuesByInLine(cb, "SELECT 'A', 'a' UNION ALL SELECT 'B', 'b'")
        SBOTools.UI.ComboBox.LoadValidValuesByInLine(cb, "SELECT 'C'", True)
        Assert.Equal("A,B,C", values())
        SBOTools.UI.ComboBox.LoadValidValuesByInLine(cb, "SELECT 'D'")
        Assert.Equal("D", values())
        ' UseTrusted is switched on before the batch loads below.
        SBOTools.SBOcomp.UseTrusted = True
        ' True appends the batch's values to D.
        SBOTools.UI.ComboBox.LoadValidValuesByXML(uid, "c", "SELECT 'E', 'e' UNION ALL SELECT 'F', 'f'", True)
        Assert.Equal("D,E,F", values())
        SBOTools.UI.ComboBox.LoadValidValuesByXML(uid, "c", "SELECT 'G'")
        Assert.Equal("G", values())
        ' A value the combo already has fails the batch.
        Assert.Throws(Of Exception)(Sub() SBOTools.UI.ComboBox.LoadValidValuesByXML(uid, "c", "SELECT 'G'", True))
        ' Clear leaves no values, so the joined string is empty.
        SBOTools.UI.ComboBox.Clear(cb)
        Assert.Equal("", values())
    End Sub
#End Region

#Region "Registered forms"
    ''' <summary>An add-on form kept in a user table, loaded from its form definition file, or one of
    ''' the client's own forms (ClientFormUID); it notes the events it is handed.</summary>
    Private Class TableForm
        Inherits clsSBOForms
        ''' <summary>
        ''' Empty means the form is loaded from i11_am.srf; otherwise Load adopts this already open
        ''' client form and loads nothing.
        ''' </summary>
        Public ClientFormUID As String = ""
        Public ReadOnly Seen As New List(Of String)

        Public Overrides Function Load(Optional ByVal pFormUID As String = "") As String
            ' FormUID keeps the uid of the form in use, which the tests then read as f.FormUID.
            FormUID = If(ClientFormUID <> "", ClientFormUID, SBOTools.UI.Forms.LoadFromXML("i11_am.srf", pFormUID))
            Return FormUID
        End Function

        Public Overrides Sub ItemEvent(ByRef pEvent As Object, ByRef pBubbleEvent As Boolean)
            ' Item events are noted as "event type item uid", before the action only.
            If pEvent.BeforeAction Then Seen.Add(pEvent.EventType.ToString() & " " & pEvent.ItemUID)
        End Sub
        Public Overrides Sub FormDataEvent(ByRef BusinessObjectInfo As Object, ByRef BubbleEvent As Boolean)
            ' Data events are noted after the action only, by event type.
            If Not BusinessObjectInfo.BeforeAction Then Seen.Add(BusinessObjectInfo.EventType.ToString())
        End Sub
        Public Overrides Sub MenuEvent(ByRef pVal As Object, ByRef BubbleEvent As Boolean)
        End Sub
        Public Overrides Sub PickerEvent(ByVal pItemUID As String, ByVal pColUID As String, ByVal pRowUID As String)
            ' Picker calls are noted with item, column and row, so the picker's own arguments can
            ' be checked.
            Seen.Add("picker " & pItemUID & "," & pColUID & "," & pRowUID)
        End Sub
    End Class

    <Fact>
    Public Sub AutoManagedForm_SavesLoadsBrowsesAndSearchesItsTable()
        ' Creates I11_AM with one text field Lib; Add returns 0 only because the shared
        ' constructor dropped the schema.
        Dim t As SAPbobsCOM.UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        t.TableName = "I11_AM" : t.TableDescription = "Auto" : t.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Assert.Equal(0, t.Add())
        Dim fd As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        fd.TableName = "I11_AM" : fd.Name = "Lib" : fd.Description = "Libellé" : fd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha : fd.EditSize = 20
        Assert.Equal(0, fd.Add())
        ' The definition file Load reads; its Code, Name and Lib sources carry the table's Code,
        ' Name and U_Lib, and its form uid is blank, so the uid given to the form starts with the
        ' form type as asserted below.
        IO.File.WriteAllText(ObsaTix.Objets.AppPath(True) & "i11_am.srf",
            "<Application><forms><action type=""add""><form uid="""" FormType=""i11_am"" left=""0"" top=""0"" width=""300"" height=""200"" BorderStyle=""0"" visible=""1"">" &
            "<datasources><userdatasources><action type=""add""><datasource uid=""Code"" type=""dt_SHORT_TEXT""/><datasource uid=""Name"" type=""dt_SHORT_TEXT""/>" &
            "<datasource uid=""Lib"" type=""dt_SHORT_TEXT""/></action></userdatasources></datasources><items><action type=""add"">" &
            "<item uid=""tCode"" type=""it_EDIT""><specific><databind databound=""1"" table="""" alias=""Code""/></specific></item>" &
            "<item uid=""tLib"" type=""it_EDIT""><specific><databind databound=""1"" table="""" alias=""Lib""/></specific></item><item uid=""1"" type=""it_BUTTON""/>" &
            "</action></items></form></action></forms></Application>")
        Dim f As New TableForm
        ' Registers the form with auto-management on the table [@I11_AM]; f.AutoManage is the
        ' object that saves and loads its rows.
        SBOTools.UI.Forms.Add(f, True, False, "[@I11_AM]")
        Dim uid = f.FormUID, am = f.AutoManage
        Assert.StartsWith("i11_am", uid)
        Dim code = Function() SBOTools.GetValDataSource(uid, "Code")
        ' "1" in add mode saves: a new row each time after "Créer", then the row shown.
        For Each l In {"un", "deux"}
            App.UserChooseMenu("1282")
            App.UserSetValue(uid, "tLib", l)
            App.UserPress(uid, "1")
        Next
        ' Two saves gave codes 00000001 and 00000002: eight digits, zero-padded, the new one above
        ' the last.
        Assert.Equal("00000002", code())
        App.UserSetValue(uid, "tLib", "DEUX")
        ' No new-row menu this time, so the press updates the row shown instead of adding one.
        App.UserPress(uid, "1")
        ' The stored row shows the new label and that Name was filled with the Code.
        Assert.Equal("DEUX|00000002", SBOTools.GetSelect("SELECT U_Lib + '|' + Name FROM [@I11_AM] WHERE Code = '00000002'"))
        ' Loads the row by key; the key edit is then disabled, so the key of an existing row
        ' cannot be changed.
        Assert.True(am.Load("00000001"))
        Assert.Equal({"un", "False"}, {SBOTools.GetValDataSource(uid, "Lib"), f.SBOForm.Items.Item("tCode").Enabled.ToString()})
        Dim browsed As New List(Of String)
        ' The four menu choices move between the two rows, giving 2, 1, 2 and 1 as asserted.
        For Each m In {"1291", "1290", "1288", "1289"}
            App.UserChooseMenu(m)
            browsed.Add(code())
        Next
        Assert.Equal({"00000002", "00000001", "00000002", "00000001"}, browsed)
        App.UserChooseMenu("1282")
        ' After 1282 the sources are empty again and the key edit is enabled for a new entry.
        Assert.Equal({"", "", "True"}, {code(), SBOTools.GetValDataSource(uid, "Lib"), f.SBOForm.Items.Item("tCode").Enabled.ToString()})
        ' "1" in find mode opens the search on the key's picker.
        App.UserChooseMenu("1281")
        ' Only part of the label is typed, and only row 00000002 matches it.
        App.UserSetValue(uid, "tLib", "deu")
        App.UserPress(uid, "1")
        Assert.Equal("00000002", SBOTools.GetValEditText(uid, "tCode"))
        ' Last four events: the press on 1, the picker click on tCode, PickerEvent with empty
        ' column and row -1 for a plain edit, then validation; PickerClicked_ItemUID keeps tCode.
        Assert.Equal({"et_ITEM_PRESSED 1", "et_PICKER_CLICKED tCode", "picker tCode,,-1", "et_VALIDATE tCode", "tCode"},
                     f.Seen.Skip(f.Seen.Count - 4).Concat({f.PickerClicked_ItemUID}))
        f.Close()
    End Sub

    <Fact>
    Public Sub RegisteredForm_GetsItsItemAndDataEvents_AlsoWhenTheAddOnSetOneFilter()
        ' Document 7 is written first so that it can be loaded into form 149 below.
        MariaDbBridge.Db.Execute(App.Company.GetDICompany().StandInConnection, "INSERT INTO OQUT (DocEntry, DocNum, Series) VALUES (7, 17, 5)")
        ' The add-on's filter is narrowed to form loads alone; the registered form must still get
        ' its click and data-load events.
        Dim filters = App.GetFilter()
        filters.Add(SAPbouiCOM.BoEventTypes.et_FORM_LOAD)
        App.SetFilter(filters)
        Try
            ' Adopts the client's form 149 instead of loading the definition file.
            Dim f As New TableForm With {.ClientFormUID = App.UserOpenForm("149").UniqueID}
            SBOTools.UI.Forms.Add(f)
            App.UserPress(f.FormUID, "8")
            App.UserLoadDocument(f.FormUID, "7")
            ' Only the before-action click and the after-action data load are noted, as
            ' TableForm's handlers select.
            Assert.Equal({"et_CLICK 8", "et_FORM_DATA_LOAD"}, f.Seen)
            f.Close()
        Finally
            ' Resets the filter even when an assert fails, so later tests run without the narrowed
            ' one.
            App.SetFilter()
        End Try
    End Sub

    <Fact>
    Public Sub AutoManagedForm_KeepsPricesAndLongNumbersAsNumbers()
        Dim t As SAPbobsCOM.UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        t.TableName = "I11_NB" : t.TableDescription = "Nombres" : t.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Assert.Equal(0, t.Add())
        For Each fld In {"Prix", "Nb"}
            Dim fd As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            fd.TableName = "I11_NB" : fd.Name = fld : fd.Description = fld
            ' Prix is a float field and Nb a numeric one.
            fd.Type = If(fld = "Nb", SAPbobsCOM.BoFieldTypes.db_Numeric, SAPbobsCOM.BoFieldTypes.db_Float)
            Assert.Equal(0, fd.Add())
        Next
        ' Same file name because TableForm.Load always reads i11_am.srf; the new content gives
        ' form type i11_nb with a price source and a long-number source.
        IO.File.WriteAllText(ObsaTix.Objets.AppPath(True) & "i11_am.srf",
            "<Application><forms><action type=""add""><form uid="""" FormType=""i11_nb"" left=""0"" top=""0"" width=""300"" height=""200"" BorderStyle=""0"" visible=""1""><datasources><userdatasources><action type=""add"">" &
            "<datasource uid=""Code"" type=""dt_SHORT_TEXT""/><datasource uid=""Prix"" type=""dt_PRICE""/><datasource uid=""Nb"" type=""dt_LONG_NUMBER""/>" &
            "</action></userdatasources></datasources><items><action type=""add""><item uid=""tCode"" type=""it_EDIT""><specific>" &
            "<databind databound=""1"" table="""" alias=""Code""/></specific></item></action></items></form></action></forms></Application>")
        Dim f As New TableForm
        SBOTools.UI.Forms.Add(f, True, False, "[@I11_NB]")
        SBOTools.SetValDataSource(f.FormUID, "Prix", 1234.5)
        SBOTools.SetValDataSource(f.FormUID, "Nb", 42)
        ' A Double and an Integer read back as "1234.5" and "42".
        Assert.Equal({"1234.5", "42"}, {SBOTools.GetValDataSource(f.FormUID, "Prix"), SBOTools.GetValDataSource(f.FormUID, "Nb")})
        Assert.Equal(0, f.AutoManage.Save())
        ' Both values are read back from the table itself, so the check covers what Save stored,
        ' not just the form.
        Assert.Equal("1234.5|42", SBOTools.GetSelect("SELECT CONCAT(U_Prix * 1e0, '|', U_Nb) FROM [@I11_NB]"))
        f.Close()
    End Sub

    <Fact>
    Public Sub AutoManagedForm_SaveThatThrowsRollsBackItsTransaction()
        Dim t As SAPbobsCOM.UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        t.TableName = "I11_TX" : t.TableDescription = "Transaction" : t.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        ' A table with only the Code key.
        Assert.Equal(0, t.Add())
        IO.File.WriteAllText(ObsaTix.Objets.AppPath(True) & "i11_am.srf",
            "<Application><forms><action type=""add""><form uid="""" FormType=""i11_tx"" left=""0"" top=""0"" width=""300"" height=""200"" BorderStyle=""0"" visible=""1""><datasources><userdatasources><action type=""add"">" &
            "<datasource uid=""Code"" type=""dt_SHORT_TEXT""/></action></userdatasources></datasources><items><action type=""add""><item uid=""tCode"" type=""it_EDIT""><specific>" &
            "<databind databound=""1"" table="""" alias=""Code""/></specific></item></action></items></form></action></forms></Application>")
        Dim f As New TableForm
        SBOTools.UI.Forms.Add(f, True, False, "[@I11_TX]")
        ' 4000000000 is above the largest 32-bit integer, 2147483647, and is saved as given.
        SBOTools.SetValDataSource(f.FormUID, "Code", "4000000000")
        Assert.Equal(0, f.AutoManage.Save())
        ' The next Code is then past the integers: its query throws, as a Code that is no number does on the client's server.
        SBOTools.SetValDataSource(f.FormUID, "Code", "")
        Assert.ThrowsAny(Of Exception)(Function() f.AutoManage.Save())
        ' After the throw no transaction is left open, so the one begun by Save was rolled back.
        Assert.False(SBOTools.SBOcomp.InTransaction)
        f.Close()
    End Sub
#End Region

#Region "Data tables"
    ''' <summary>
    ''' Two rows; the second key holds the CSV separator ";", so the file writer must quote it; N is
    ''' an integer, F a decimal and D a datetime.
    ''' </summary>
    Private Const Sample As String = "SELECT 'a' AS K, 2 AS N, 1.5 AS F, CAST('2024-03-01' AS DATETIME) AS D UNION ALL SELECT 'b;c', 3, 2.25, CAST('2024-12-31' AS DATETIME)"

    ''' <summary>Each row of a UI data table as "value|value|...".</summary>
    Private Shared Function Rows(t As SAPbouiCOM.DataTable) As String()
        ' Dates are formatted yyyyMMdd so the comparison does not depend on the culture; other
        ' values go through CStr.
        Return Enumerable.Range(0, t.Rows.Count).Select(Function(r) String.Join("|", Enumerable.Range(0, t.Columns.Count).Select(
            Function(c) If(TypeOf t.GetValue(c, r) Is Date, CDate(t.GetValue(c, r)).ToString("yyyyMMdd"), CStr(t.GetValue(c, r)))))).ToArray()
    End Function

    <Fact>
    Public Sub UIDataTable_IsFilledByQuery_AndCopiedFromBothKinds()
        Dim f = Open("i11_dt", "", "<item uid=""g1"" type=""it_GRID""/><item uid=""g2"" type=""it_GRID""/>")
        ' Wraps the data table DT_g1 of grid g1 on the form.
        Dim dt As New SBOTools.UI.DataTable(f.UniqueID, "DT_g1")
        dt.ExecuteQuery(Sample)
        Dim t1 = f.DataSources.DataTables.Item("DT_g1"), t2 = f.DataSources.DataTables.Item("DT_g2")
        Assert.Equal({"a|2|1.5|20240301", "b;c|3|2.25|20241231"}, Rows(t1))
        ' Formats asked for are put on the columns.
        dt.SpecificColFormat.Add("N", SAPbouiCOM.BoFieldsType.ft_Float)
        dt.ExecuteQuery(Sample)
        Assert.Equal(SAPbouiCOM.BoFieldsType.ft_Float, t1.Columns.Item("N").Type)
        Dim copy As New SBOTools.UI.DataTable(t2)
        ' Copying from another UI data table gives t2 exactly the rows of t1.
        copy.CopyFrom(t1)
        Assert.Equal(Rows(t1), Rows(t2))
        Dim net = SBOTools.GridToDataTable(f.Items.Item("g1").Specific)
        ' N comes out as Double here because of the float format set on it above.
        Assert.Equal({GetType(String), GetType(Double), GetType(Double), GetType(Date)}, net.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) c.DataType))
        net.Rows.Add("d", DBNull.Value, DBNull.Value, DBNull.Value)
        ' The null numbers come back as 0 and the null date as the table's empty-date value, not
        ' as empty strings.
        copy.CopyFrom(net)
        Assert.Equal({"a|2|1.5|20240301", "b;c|3|2.25|20241231", "d|0|0|18991231"}, Rows(t2))
    End Sub

    <Fact>
    Public Sub Recordsets_BecomeDotNetTablesAndCsvFiles()
        Dim rs As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(Sample)
        ' The cursor is moved to the second row first, yet the table still holds both rows.
        rs.MoveNext()
        Dim net = SBOTools.RecordsetToDatatable(rs)
        Assert.Equal({GetType(String), GetType(Double), GetType(Double), GetType(Date)}, net.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) c.DataType))
        Assert.Equal({"a", "b;c"}, net.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r("K"))))
        Dim file = IO.Path.GetTempFileName()
        SBOTools.DI.ReqToCSVfile(Sample, file, False, ";", Text.Encoding.UTF8, True)
        ' The key holding ";" is quoted, and dates are written in the current culture, so the
        ' expected lines use ToString the same way.
        Assert.Equal({"K;N;F;D", "a;2;1.5;" & #3/1/2024#.ToString(), """b;c"";3;2.25;" & #12/31/2024#.ToString()}, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub FormsReader_ReadsWritesAndDuplicatesRows()
        Dim f = Open("i11_rd", "", "<item uid=""g"" type=""it_GRID""/>")
        Dim t = f.DataSources.DataTables.Item("DT_g")
        t.ExecuteQuery(Sample)
        Dim r As New clsSBOFormsReader
        r.ReadDataTable(t)
        ' Both rows of the data table were read.
        Assert.Equal(2, r.DataTable_Count)
        ' Values keep their types: N reads as the Double 3.0 and D as a Date.
        Assert.Equal(New Object() {"b;c", 3.0, 2.25, #12/31/2024#}, {r(1, "K"), r(1, "N"), r(1, "F"), r(1, "D")})
        ' Duplicating row 0 returns the new row's index, 2.
        Assert.Equal(2, r.DataTable_DupliqueRow(0))
        r(2, "K") = "copie"
        ' Row 5 does not exist, so the write does nothing and the read gives Nothing.
        r(5, "K") = "rien"
        Assert.Equal({"a", "copie", Nothing}, {r(0, "K"), r(2, "K"), r(5, "K")})
        ' Duplicating a row that does not exist returns -1.
        Assert.Equal(-1, r.DataTable_DupliqueRow(9))
    End Sub
#End Region

#Region "Form settings"
    ''' <summary>
    ''' One settings key shared by all the form-settings tests.
    ''' </summary>
    Private Const Settings As String = "i11_settings"

    <Fact>
    Public Sub FormSettings_KeepPlaceSizeAndState_LocallyAndGlobally()
        ' Runs once with local and once with global settings, on different form types so the two
        ' runs do not read each other's entries.
        For Each glob In {False, True}
            Dim type = If(glob, "i11_fsg", "i11_fsl"), n = 0
            ' Each reopen makes a new uid of the same type with default placing, then loads the
            ' settings, so what comes back was found by form type.
            Dim reopen = Function()
                             n += 1
                             Dim r = Open(type & n, "", "", type, "BorderStyle=""1""")
                             SBOTools.FormLoadSettings(Settings, r.UniqueID, True, glob)
                             Return r
                         End Function
            Dim f = Open(type & "0", "", "", type, "BorderStyle=""1"" left=""10"" top=""20"" width=""500"" height=""250""")
            SBOTools.FormSaveSettings(Settings, f.UniqueID, True, glob)
            f = reopen()
            ' The reopened form takes the place and size saved from the first one.
            Assert.Equal({10, 20, 500, 250}, {f.Left, f.Top, f.Width, f.Height})
            ' A centred form leaves the place saved before.
            f.Left = 550 : f.Top = 325
            SBOTools.FormSaveSettings(Settings, f.UniqueID, True, glob)
            Assert.Equal(10, reopen().Left)
            f.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized
            SBOTools.FormSaveSettings(Settings, f.UniqueID, True, glob)
            ' The maximized state is saved and restored too.
            Assert.Equal(SAPbouiCOM.BoFormStateEnum.fs_Maximized, reopen().State)
        Next
    End Sub

    <Fact>
    Public Sub FormXML_TakesTheSavedSettings_AndOpensHiddenThenShown()
        Dim f = Open("i11_fsx0", "", "", "i11_fsx", "BorderStyle=""1"" left=""30"" top=""40"" width=""450"" height=""260""")
        SBOTools.FormSaveSettings(Settings, f.UniqueID, False)
        Dim x As New Xml.XmlDocument
        x.LoadXml("<Application><forms><action type=""add""><form uid=""i11_fsx1"" FormType=""i11_fsx"" left=""0"" top=""0"" width=""300"" height=""200"" BorderStyle=""1"" visible=""1""/></action></forms></Application>")
        Dim attr = Function(a As String) x.SelectSingleNode("//form/@" & a).Value
        ' Fills the XML's place and size attributes from the settings saved for form type i11_fsx.
        SBOTools.FormXMLLoadSettings(Settings, x)
        Assert.Equal({"30", "40", "450", "260"}, {attr("left"), attr("top"), attr("width"), attr("height")})
        SBOTools.FormXMLSetVisible(x, False)
        ' The form is to be loaded hidden.
        Assert.Equal("0", attr("visible"))
        ' left is reset in the XML, yet the loaded form sits at 30 and is shown, so
        ' LoadFormWithSettings applies the settings itself and shows the form after loading.
        x.SelectSingleNode("//form/@left").Value = "0"
        Dim loaded = SBOTools.LoadFormWithSettings(Settings, x)
        Assert.Equal({"i11_fsx1", "30", "True"}, {loaded.UniqueID, loaded.Left.ToString(), loaded.Visible.ToString()})
    End Sub
#End Region

#Region "Dialogs"
    <Fact>
    Public Sub FrmSelect_ReportsTheTickedKeys_OrNoneWhenCancelled()
        Dim parent = Open("i11_parent", "", "").UniqueID
        Dim got As New List(Of String)
        ' The handler notes "parent uid:keys" for each completion.
        Dim done As frmSelect.SelectCompletedEventHandler = Sub(p, cols) got.Add(p & ":" & String.Join(",", cols.Cast(Of Object)))
        ' The event is shared, so the handler is removed in Finally and does not reach other
        ' tests.
        AddHandler frmSelect.SelectCompleted, done
        Try
            Dim f As New frmSelect(parent) With {.KeyColumn = "K"}
            ' Setting the query opens the dialog; with True, several rows can be ticked in the
            ' Sélectionné column, and rows 0 and 2 give keys A and C.
            f.SQL_Select(True) = "SELECT 'A' AS K UNION ALL SELECT 'B' UNION ALL SELECT 'C'"
            ' The dialog just opened is the active form.
            Dim uid = SBOTools.SBOforms.ActiveForm.UniqueID
            App.UserSetValue(uid, "ZeGrid", "Y", "Sélectionné", 0)
            App.UserSetValue(uid, "ZeGrid", "Y", "Sélectionné", 2)
            App.UserPress(uid, "bSelect")
            f = New frmSelect(parent) With {.KeyColumn = "K"}
            f.SQL_Select = "SELECT 'A' AS K"
            uid = SBOTools.SBOforms.ActiveForm.UniqueID
            ' Single choice with no row chosen: the dialog stays.
            App.UserPress(uid, "bSelect")
            Assert.True(f.visible)
            ' Closing the dialog with 2 hides it and still reports, with no keys.
            App.UserPress(uid, "2")
            Assert.False(f.visible)
            Assert.Equal({"i11_parent:A,C", "i11_parent:"}, got)
        Finally
            RemoveHandler frmSelect.SelectCompleted, done
        End Try
    End Sub

    <Fact>
    Public Sub FrmSearch_OffersTheGridsVisibleColumns_AndTheLastChoices_AndSelectsTheRowsFound()
        Dim f = Open("i11_srch", "", "<item uid=""g"" type=""it_GRID""/>")
        Dim g As SAPbouiCOM.Grid = f.Items.Item("g").Specific
        ' Four rows; pomme is found on rows 0 and 2, B in column C on rows 2 and 3.
        g.DataTable.ExecuteQuery("SELECT 'pomme' AS K, 'b' AS H, 'A' AS C, 'N' AS X UNION ALL SELECT 'poire', 'b', 'A', 'N' UNION ALL SELECT 'pomme', 'b', 'B', 'N' UNION ALL SELECT 'prune', 'b', 'B', 'N'")
        ' The hidden column H and checkbox column X are left out of the choices, as the expected
        ' list K, C shows.
        g.Columns.Item("H").Visible = False
        g.Columns.Item("C").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        Dim combo As SAPbouiCOM.ComboBoxColumn = g.Columns.Item("C")
        combo.ValidValues.Add("A", "Abricot")
        combo.ValidValues.Add("B", "Banane")
        g.Columns.Item("X").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
        ' The choices are kept under LorriNo's product name.
        Dim product = GetType(SBOTools).Assembly.GetType("LorriNo.My.MyProject").GetProperty("Application", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing).Info.ProductName
        ' The last method and column are stored before the dialog opens, and it must show them.
        ObsaTix.Objets.LocalSaveSetting(product, "Search", "LastMet", "Like")
        ObsaTix.Objets.LocalSaveSetting(product, "Search", "LastCol", "C")
        frmSearch.NewSearch(f.UniqueID, "g", frmSearch.en_TypeGrid.Grid)
        Dim s = SBOTools.SBOforms.ActiveForm
        Assert.Equal("IXVINOR_Search", s.TypeEx)
        Dim cols As SAPbouiCOM.ComboBox = s.Items.Item("cColUid").Specific
        Assert.Equal({"K", "C"}, cols.ValidValues.Select(Function(v) v.Value))
        Assert.Equal({"C", "Like"}, {SBOTools.GetValComboBox(s.UniqueID, "cColUid"), SBOTools.GetValComboBox(s.UniqueID, "cMethode")})
        ' The user searches as the client lets him: each press of Rechercher selects the next row found.
        Dim found As New List(Of String), was = Console.Out, said As New IO.StringWriter
        ' Sets column and method, fills cVal for the combo column or tVal otherwise, then presses
        ' 1 and records the selected rows after each press.
        Dim search = Sub(col As String, met As String, item As String, val As String, presses As Integer)
                         App.UserSetValue(s.UniqueID, "cColUid", col)
                         App.UserSetValue(s.UniqueID, "cMethode", met)
                         App.UserSetValue(s.UniqueID, item, val)
                         For i = 1 To presses
                             App.UserPress(s.UniqueID, "1")
                             found.Add(String.Join(",", Enumerable.Range(0, 4).Where(Function(r) g.Rows.IsSelected(r))))
                         Next
                     End Sub
        Console.SetOut(said)
        Try
            search("C", "Like", "cVal", "B", 1)
            search("K", "Like", "tVal", "run", 2)
            search("K", "Egale", "tVal", "pomme", 2)
        Finally
            Console.SetOut(was)
        End Try
        ' Traced: B in C finds row 2; "run" finds prune at 3 and a second press stays on 3 with
        ' the not-found message; pomme finds 0 and then 2.
        Assert.Equal({"2", "3", "3", "0", "2"}, found)
        Assert.Contains("Valeur non trouvée", said.ToString())
        App.UserPress(s.UniqueID, "2")
        ' Reopening the search after closing it offers the column and method used last.
        frmSearch.NewSearch(f.UniqueID, "g", frmSearch.en_TypeGrid.Grid)
        s = SBOTools.SBOforms.ActiveForm
        Assert.Equal({"K", "Egale"}, {SBOTools.GetValComboBox(s.UniqueID, "cColUid"), SBOTools.GetValComboBox(s.UniqueID, "cMethode")})
    End Sub
#End Region

End Class
