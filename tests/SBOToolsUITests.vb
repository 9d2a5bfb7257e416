Imports LorriNo

''' <summary>SBOTools on the client's forms: item values, forms, grids, registered forms, data tables,
''' form settings and the selection and search dialogs.</summary>
Public Class SBOToolsUITests

    Private Const Db As String = "i11_ui"

    Shared Sub New()
        Using cn = MariaDbBridge.Db.Open("", Db)
            MariaDbBridge.Db.Execute(cn, "DROP DATABASE " & Db)
        End Using
    End Sub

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
        Dim ds = String.Concat(sources.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(
            Function(s) "<datasource uid=""" & s.Split(":"c)(0) & """ type=""" & s.Split(":"c)(1) & """/>"))
        App.LoadBatchActions("<Application><forms><action type=""add""><form uid=""" & uid & """ FormType=""" & If(type, uid) & """ visible=""1"" " & extra & ">" &
            "<datasources><userdatasources><action type=""add"">" & ds & "</action></userdatasources></datasources>" &
            "<items><action type=""add"">" & items & "</action></items></form></action></forms></Application>")
        Assert.Equal("<result><errors/></result>", App.GetLastBatchResults())
        Return SBOTools.SBOforms.Item(uid)
    End Function

    Private Const ItemKinds As String =
        "<item uid=""e"" type=""it_EDIT""/><item uid=""s"" type=""it_STATIC""><specific caption=""Libellé""/></item>" &
        "<item uid=""b"" type=""it_BUTTON""><specific caption=""Go""/></item><item uid=""k"" type=""it_CHECK_BOX""/>" &
        "<item uid=""c"" type=""it_COMBO_BOX""><specific><ValidValues><action type=""add""><ValidValue value=""A"" description=""a""/><ValidValue value=""B"" description=""b""/></action></ValidValues></specific></item>" &
        "<item uid=""o1"" type=""it_OPTION_BUTTON""><specific ValOn=""1""><databind databound=""1"" table="""" alias=""udO""/></specific></item>" &
        "<item uid=""o2"" type=""it_OPTION_BUTTON""><specific ValOn=""2""><databind databound=""1"" table="""" alias=""udO""/></specific></item>" &
        "<item uid=""m"" type=""it_MATRIX""><specific><columns><action type=""add""><column uid=""c1""/></action></columns></specific></item>" &
        "<item uid=""bc"" type=""it_BUTTON_COMBO""><specific><ValidValues><action type=""add""><ValidValue value=""X"" description=""x""/></action></ValidValues></specific></item>"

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
        Dim uid = Open("i11_set", "udO:dt_SHORT_TEXT,udT:dt_SHORT_TEXT,udP:dt_PRICE", ItemKinds).UniqueID
        SBOTools.SetValEditText(uid, "e", "texte")
        SBOTools.SetValEditText(uid, "m", "c1", 2, "cellule")
        SBOTools.SetValCheckBox(uid, "k", True)
        SBOTools.SetValOption(uid, "o1", "1")
        SBOTools.SetValDataSource(uid, "udT", "libre")
        SBOTools.SetValDataSource(uid, "udP", 1234.5)
        Dim cell = Function(r As Integer) SBOTools.SBOforms.Item(uid).Items.Item("m").Specific.Columns.Item("c1").Cells.Item(r).Specific.Value
        Assert.Equal({"texte", "cellule", "True", "1", "libre", "1 234,50"},
                     {SBOTools.GetValEditText(uid, "e"), cell(2), SBOTools.GetValItem(uid, "k"), SBOTools.GetValOption(uid, "o2"),
                      SBOTools.GetValDataSource(uid, "udT"), SBOTools.GetValDataSource(uid, "udP")})
        SBOTools.SetValOption(uid, "o2", True)
        Assert.Equal("2", SBOTools.GetValOption(uid, "o1"))
        ' The delayed path sets the value from another thread, after the call returns.
        SBOTools.SetValEditText(uid, "e", "plus tard", True)
        SBOTools.SetValEditText(uid, "m", "c1", 3, "ligne 3", True, 100)
        Assert.True(WaitFor(Function() SBOTools.GetValEditText(uid, "e") = "plus tard" AndAlso cell(3) = "ligne 3"))
    End Sub

    <Fact>
    Public Sub ClearCombos_EmptyTheirValidValues()
        Dim f = Open("i11_clr", "udO:dt_SHORT_TEXT", ItemKinds & "<item uid=""g"" type=""it_GRID""/>")
        Dim g As SAPbouiCOM.Grid = f.Items.Item("g").Specific
        g.DataTable.ExecuteQuery("SELECT 'A' AS K")
        g.Columns.Item("K").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        Dim col As SAPbouiCOM.ComboBoxColumn = g.Columns.Item("K")
        col.ValidValues.Add("1", "un")
        col.ValidValues.Add("2", "deux")
        SBOTools.ClearComboBox(f.Items.Item("c").Specific)
        SBOTools.ClearComboBoxColumn(col)
        SBOTools.ClearButtonCombo(f.Items.Item("bc").Specific)
        Assert.Equal({0, 0, 0}, {f.Items.Item("c").Specific.ValidValues.Count, col.ValidValues.Count, f.Items.Item("bc").Specific.ValidValues.Count})
    End Sub
#End Region

#Region "Forms"
    <Fact>
    Public Sub Forms_AreFoundByUidAndType_AndAwaited()
        Open("i11_fa", "", "", "i11_ft")
        Open("i11_fb", "", "", "i11_ft")
        Assert.Equal({True, False, True, False}, {SBOTools.FormExists("i11_fb"), SBOTools.FormExists("i11_none"),
                     SBOTools.FormTypeExists("i11_ft"), SBOTools.FormTypeExists("i11_none")})
        Assert.Equal("i11_fb", SBOTools.GetLastFormByType("i11_ft").UniqueID)
        Dim later As New Threading.Thread(Sub()
                                              Threading.Thread.Sleep(300)
                                              Open("i11_fw", "", "")
                                          End Sub)
        later.Start()
        Assert.True(SBOTools.WaitForm("i11_fw", True))
        Assert.False(SBOTools.WaitForm("i11_none", False, 1))
        SBOTools.ShowMenus()
    End Sub

    <Fact>
    Public Sub ClientForm_HasItsTable_AndReloadsItsRecord()
        MariaDbBridge.Db.Execute(App.Company.GetDICompany().StandInConnection, "INSERT INTO OQUT (DocEntry, DocNum, Series) VALUES (1, 11, 5)")
        Dim f = App.UserOpenForm("149")
        Assert.Equal({True, False, False}, {SBOTools.DBSourceExists(f.UniqueID, "oqut"), SBOTools.DBSourceExists(f.UniqueID, "OCRD"),
                     SBOTools.DBSourceExists(Open("i11_nodb", "", "").UniqueID, "OQUT")})
        App.UserLoadDocument(f.UniqueID, "1")
        MariaDbBridge.Db.Execute(App.Company.GetDICompany().StandInConnection, "UPDATE OQUT SET Series = 6")
        Call New SBOTools().ReLoadForm(f.UniqueID)
        Assert.Equal("6", f.Items.Item("88").Specific.Value)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)
    End Sub
#End Region

End Class
