Imports System.Threading
Imports System.Windows.Forms
Imports ObsaTix

''' <summary>
''' Tests the ObsaTix helpers on real WinForms controls: a stopwatch, the scheduling settings that
''' clsPlanifTools keeps and frmPlanifParams edits, grid and clipboard tools, suspended drawing,
''' code/label pairs in combo boxes, a list that adds distinct items, and an input dialog. Dialogs
''' are driven by Drive, which starts a WinForms timer before the blocking show call; the timer's
''' ticks then run inside the dialog's own message loop, where they fill controls and click buttons
''' that Ctl finds by name. Each schedule test first blanks its setting, then reads the result back,
''' often through a new clsPlanifTools, so the values go through storage. ShownGrid builds a
''' three-row grid and Cells reads one column back as "A1|B2|C3" text.
''' </summary>
Public Class ObsaTixTests

    ''' <summary>Runs pAction on the first open form of type T once it is shown (from a timer of the
    ''' modal loop that pShow starts), then returns what pShow returned.</summary>
    Private Shared Function Drive(Of T As Form, R)(pShow As Func(Of R), pAction As Action(Of T)) As R
        ' The timer is created on the test thread before pShow blocks. A Windows Forms timer ticks
        ' through that thread's message queue, so it keeps ticking while the modal loop that pShow
        ' starts is running.
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T).FirstOrDefault
                                ' Ticks that come before the form exists or is visible do nothing,
                                ' and the next tick tries again. The timer stops before pAction
                                ' runs, so an action that is slow or opens another dialog is never
                                ' started twice.
                                If f Is Nothing OrElse Not f.Visible Then Return
                                tm.Stop()
                                pAction(f)
                            End Sub
        tm.Start()
        Try
            ' pShow returns only when the dialog closes, so pAction must close it (by validating
            ' or cancelling). Otherwise the test hangs.
            Return pShow()
        Finally
            ' This runs even when pShow throws, so no timer is left ticking into later tests.
            tm.Dispose()
        End Try
    End Function

    Private Shared Function Ctl(Of C As Control)(pForm As Form, pName As String) As C
        ' Find with True searches nested containers too. Index 0 throws when no control has that
        ' name, and the cast throws when the control has another type, so a wrong name fails right
        ' here.
        Return CType(pForm.Controls.Find(pName, True)(0), C)
    End Function

    <Fact>
    Public Sub Chrono_MeasuresRunningThenStoppedTime()
        ' The True argument starts the clock at once, as the first assertion shows: about 0.12 s
        ' has already passed. The range up to 5 s allows for a slow machine.
        Dim c As New clsChrono(True)
        Thread.Sleep(120)
        Assert.InRange(c.ValueSeconds, 0.1, 5)
        c.Stop()
        ' Once stopped, Value must not grow: it is read again 50 ms later and must be unchanged.
        Dim stopped = c.Value
        Thread.Sleep(50)
        Assert.Equal(stopped, c.Value)
        ' Stopped within the clock tick it started in: stopped all the same.
        For i = 1 To 10000
            ' A Start directly followed by Stop often falls in one clock tick, so the elapsed time
            ' is zero. 10000 tries make such a pair likely, and even then Value must equal
            ' StopTime minus StartTime, the way a stopped clock reports.
            c.Start() : c.Stop()
            Assert.Equal((c.StopTime - c.StartTime).Ticks, c.Value)
        Next
    End Sub

    <Fact>
    Public Sub Planif_RegularModeValidatedIsStoredLocallyAndReadBack()
        ' The setting is blanked first, so the constructor starts from the defaults rather than
        ' from a previous run. In these tests the True argument goes with the local store.
        Objets.LocalSaveSetting("obx_Planif", "Tests", "Regulier", "")
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Regulier", True)
        ' ShowParamsWindows is passed as the Func(Of Boolean) that shows the dialog. Its result is
        ' True when the user validates.
        Dim ok = Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of RadioButton)(f, "crExecRegul").Checked = True
                Ctl(Of MaskedTextBox)(f, "tFreqScan").Text = "5"
                Ctl(Of ComboBox)(f, "cInterval").Text = "minutes"
                Ctl(Of CheckBox)(f, "chDefineRegulAv").Checked = True
                Dim days = Ctl(Of CheckedListBox)(f, "lWeekDays")
                days.SetItemChecked(0, True)
                ' Indices 0 and 2 come back as Lundi and Mercredi in the expected text, so the day
                ' list starts on Monday.
                days.SetItemChecked(2, True)
                Dim grid = Ctl(Of DataGridView)(f, "lHoraires")
                ' One row holding a start and an end time gives the "de 08:00 à 12:00" part of the
                ' summary.
                grid.Rows.Add("08:00", "12:00")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub)
        Assert.True(ok)
        ' A new instance reads the saved setting, so this checks what was stored, not what p holds
        ' in memory.
        Assert.Equal("Toutes les 5 minutes les Lundi,Mercredi de 08:00 à 12:00",
                     New clsPlanifTools("obx_Planif", "Tests", "Regulier", True).toString)
    End Sub

    <Fact>
    Public Sub Planif_RegularModeWithoutAdvancedKeepsTheInterval()
        Objets.LocalSaveSetting("obx_Planif", "Tests", "Simple", "")
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Simple", True)
        Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of MaskedTextBox)(f, "tFreqScan").Text = "30"
                Ctl(Of ComboBox)(f, "cInterval").Text = "secondes"
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub))
        ' The advanced options stay unchecked, so the summary has only the frequency and its unit.
        Assert.Equal("Toutes les 30 secondes", p.toString)
    End Sub

    <Fact>
    Public Sub Planif_TimeRangesWithoutDaysAreReopenedAsSaved()
        Objets.LocalSaveSetting("obx_Planif", "Tests", "Plages", "")
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Plages", True)
        ' The same p opens the dialog twice. The first pass defines the time ranges and the second
        ' only validates, so the saved ranges must reopen in the grid and survive a second
        ' validation unchanged.
        For Each pass In {1, 2}
            Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
                Sub(f)
                    If pass = 1 Then
                        Ctl(Of CheckBox)(f, "chDefineRegulAv").Checked = True
                        ' The blank row is expected to be dropped: only the 14:00–18:00 range
                        ' appears in the summary.
                        Ctl(Of DataGridView)(f, "lHoraires").Rows.Add() ' a blank first row
                        Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("14:00", "18:00")
                    End If
                    Ctl(Of Button)(f, "bValider").PerformClick()
                End Sub))
        Next
        ' No frequency was typed in either pass, and the test expects 12 hours.
        Assert.Equal("Toutes les 12 heures de 14:00 à 18:00", p.toString)
    End Sub

    <Fact>
    Public Sub Planif_FixedTimesValidatedIsStoredGloballyAndAnnulerKeepsIt()
        ' The fixed-time tests clear the global store, matching the constructor without the True
        ' argument.
        Objets.GlobalSaveSetting("obx_Planif", "Tests", "Mensuel", "", Nothing)
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Mensuel")
        Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of RadioButton)(f, "crExecPlanif").Checked = True
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "chaque mois"
                ' The blank entry between the commas is expected to vanish, so the days read back
                ' as "1,15".
                Ctl(Of TextBox)(f, "tPlanifDays").Text = "1, ,15"
                Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("08:00")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub))
        ' The second opening switches to daily and then cancels. ShowParamsWindows returns False,
        ' and the monthly plan read back afterwards is unchanged.
        Assert.False(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "chaque jour"
                Ctl(Of Button)(f, "bAnnuler").PerformClick()
            End Sub))
        Assert.Equal("Chaque mois le(s) 1,15 à 08:00", New clsPlanifTools("obx_Planif", "Tests", "Mensuel").toString)
    End Sub

    <Fact>
    Public Sub Planif_WeeklyIsReopenedAndTurnedDaily()
        Objets.GlobalSaveSetting("obx_Planif", "Tests", "Semaine", "", Nothing)
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Semaine")
        Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of RadioButton)(f, "crExecPlanif").Checked = True
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "chaque semaine"
                ' Index 4 is Friday, since index 0 is Monday.
                Ctl(Of CheckedListBox)(f, "lWeekDays").SetItemChecked(4, True)
                Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("07:15")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub))
        Assert.Equal("Chaque semaine le(s) Vendredi à 07:15", p.toString)
        ' On reopening, the saved 07:15 row is still in the grid. Adding 18:00 gives two times,
        ' and switching to daily drops the weekday part of the summary.
        Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "chaque jour"
                Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("18:00")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub))
        Assert.Equal("Chaque jour à 07:15,18:00", p.toString)
    End Sub

    <Fact>
    Public Sub Planif_OnceAtADateIsReadBackWithItsDate()
        Objets.GlobalSaveSetting("obx_Planif", "Tests", "UneFois", "", Nothing)
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "UneFois")
        Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of RadioButton)(f, "crExecPlanif").Checked = True
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "une fois"
                ' The expected text shows this date as day/month/year.
                Ctl(Of DateTimePicker)(f, "cPlanifUneFois_Date").Value = #3/14/2031#
                Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("09:30")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub))
        ' A new instance reads the saved plan, so the date must survive storage.
        Assert.Equal("Une fois le 14/03/2031 à 09:30", New clsPlanifTools("obx_Planif", "Tests", "UneFois").toString)
    End Sub

    <Fact>
    Public Sub Planif_RegularRunIsDueOnlyOnceItsIntervalHasPassed()
        ' The plan is one run per hour. With the last run two hours back, a run is due.
        Dim prop As New ExecutionProperties With {.FreqScan = 1, .ExecIntervalType = ExecutionProperties.Interval_Type.heures}
        Objets.GlobalSaveSetting("obx_Planif", "Tests", "Due", prop.ToXML, Nothing)
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Due", False, True)
        ' The last run is set on this instance before checking, so the result depends on that date
        ' and not on the stored one.
        p.SetLastExecDate(Now.AddHours(-2))
        Assert.True(p.IsExecutable())
        ' The check itself recorded the run, so the next one is not due.
        Assert.False(New clsPlanifTools("obx_Planif", "Tests", "Due").IsExecutable())
    End Sub

    <Fact>
    Public Sub Planif_FixedTimeIsDueOnceAfterThePassedTime()
        ' The plan is daily at a time one minute ago, and the last run was the day before, so the
        ' run is due. This instance is built from the properties directly, with no stored setting.
        Dim prop As New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Planifié,
            .ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour, .PlanifTime = Now.AddMinutes(-1).ToString("HH:mm"),
            .LastExecution = Now.AddDays(-1)}
        Assert.True(New clsPlanifTools(prop).IsExecutable())
        ' With the last run at the present moment, which is after the planned time, the run is no
        ' longer due.
        prop.LastExecution = Now
        Assert.False(New clsPlanifTools(prop).IsExecutable())
    End Sub

    ''' <summary>A shown form with a grid of a code, a label and a combo column, three rows.</summary>
    Private Shared Function ShownGrid() As DataGridView
        Dim f As New Form
        Dim g As New DataGridView With {.Dock = DockStyle.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        g.Columns.Add("Code", "Code")
        g.Columns.Add("Lib", "Lib")
        ' A combo cell's value must be one of the column's Items, so the rows below only use "FR"
        ' and "DE".
        Dim pays As New DataGridViewComboBoxColumn With {.Name = "Pays"}
        pays.Items.AddRange("FR", "DE")
        g.Columns.Add(pays)
        g.Rows.Add("A1", "pomme", "FR")
        g.Rows.Add("B2", "poire", "DE")
        g.Rows.Add("C3", "pomme verte", "FR")
        f.Controls.Add(g)
        f.Show()
        ' Pending messages run here, so the grid is created and laid out before the tests select
        ' rows in it.
        Application.DoEvents()
        Return g
    End Function

    Private Shared Function Cells(g As DataGridView, col As String) As String
        ' The placeholder row for new entries is skipped, and the cells of each remaining row are
        ' joined with "|", so one assertion checks a whole column in order.
        Return String.Join("|", g.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) Objets.GetStr(r.Cells(col).Value)))
    End Function

    <Fact>
    Public Sub DataGridView_ReplaceNumberAndDeleteRows()
        Dim g = ShownGrid()
        Try
            ' RemplaceDansTexte replaces inside the text, so "pomme verte" becomes "apple verte"
            ' and "poire" stays as it is.
            DataGridViewTools.SearchAndReplace(g, DataGridViewTools.enSelectionLignes.Toutes, "Lib", "pomme", "apple", DataGridViewTools.enTypeRemplace.RemplaceDansTexte)
            ' No column and no replace type are given. The test expects "B2" to become "ZZ" in
            ' Code while Lib keeps its values.
            DataGridViewTools.SearchAndReplace(g, DataGridViewTools.enSelectionLignes.Toutes, "", "B2", "ZZ")
            Assert.Equal("apple|poire|apple verte", Cells(g, "Lib"))
            Assert.Equal("A1|ZZ|C3", Cells(g, "Code"))
            DataGridViewTools.NumeroteLignes(g)
            ' Header numbers start at 1 and are strings: the third row shows "3".
            Assert.Equal("3", g.Rows(2).HeaderCell.Value)
            ' The selection is cleared first, because full-row selection can leave a row selected
            ' once the form is shown. Only B2 is deleted.
            g.ClearSelection()
            g.Rows(1).Selected = True
            DataGridViewTools.DeleteSelectedRows(g)
            Assert.Equal("A1|C3", Cells(g, "Code"))
            ' Only the placeholder row is left, and Cells skips it, which gives "".
            DataGridViewTools.DeleteAllRow(g)
            Assert.Equal("", Cells(g, "Code"))
        Finally
            g.FindForm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DataGridView_CopyCutAndPasteBeforeTheSelectedRow()
        Dim g = ShownGrid()
        Try
            g.ClearSelection()
            g.Rows(0).Selected = True
            DataGridViewTools.ClipBoardTools.CopySelectedRows(g)
            g.ClearSelection()
            g.Rows(2).Selected = True
            ' A1 is copied and inserted before C3, so it lands at index 2. The Pays check shows
            ' that the combo cell is copied too.
            DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g)
            Assert.Equal("A1|B2|A1|C3", Cells(g, "Code"))
            Assert.Equal("FR|DE|FR|FR", Cells(g, "Pays"))
            g.ClearSelection()
            g.Rows(1).Selected = True
            ' B2 is cut from index 1 and pasted before A1 at index 0, giving B2|A1|A1|C3.
            DataGridViewTools.ClipBoardTools.CutSelectedRows(g)
            g.ClearSelection()
            g.Rows(0).Selected = True
            DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g)
            Assert.Equal("B2|A1|A1|C3", Cells(g, "Code"))
            Assert.Equal("DE|FR|FR|FR", Cells(g, "Pays"))
            ' Text copied from a spreadsheet ends in a line break: its empty last line is no row, and no message.
            Dim told = False, tm As New System.Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
            AddHandler tm.Tick, Sub()
                                    ' Each tick closes any framework message box and records it,
                                    ' so an unexpected message fails the test instead of blocking
                                    ' the paste.
                                    For Each m In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType.Name = "MessageBoxForm").ToArray
                                        told = True : m.Close()
                                    Next
                                End Sub
            ' The text has four tab-separated fields for three columns and ends with a line break.
            ' The test expects D4 in Code and no extra row from the empty last line.
            Clipboard.SetText("x" & vbTab & "D4" & vbTab & "pêche" & vbTab & "DE" & vbCrLf)
            g.ClearSelection()
            g.Rows(0).Selected = True
            DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g)
            ' The timer is disposed before the assertions, so it cannot close anything a later
            ' step shows.
            tm.Dispose()
            Assert.Equal("D4|B2|A1|A1|C3", Cells(g, "Code"))
            Assert.False(told)
            ' An image on the clipboard: nothing to paste.
            Clipboard.SetImage(New Drawing.Bitmap(1, 1))
            DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g)
            Assert.Equal("D4|B2|A1|A1|C3", Cells(g, "Code"))
        Finally
            g.FindForm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub WinFormsTools_LayoutWaitsForResumeDrawing()
        ' Using disposes the form and both panels even when an assertion fails.
        Using f As New Form With {.Size = New Drawing.Size(300, 200)}, p As New Panel With {.Dock = DockStyle.Fill}, child As New Panel
            f.Controls.Add(p)
            f.Show()
            WinFormsTools.SuspendDrawing(p)
            child.Dock = DockStyle.Fill
            p.Controls.Add(child)
            ' Drawing is suspended, so the docked child is not laid out yet and keeps its own
            ' size.
            Assert.NotEqual(p.ClientSize, child.Size)
            WinFormsTools.ResumeDrawing(p)
            ' ResumeDrawing lays the panel out, so the child now fills its client area.
            Assert.Equal(p.ClientSize, child.Size)
        End Using
    End Sub

    <Fact>
    Public Sub Duplet_ShowsItsFormatsAndSelectsByCode()
        Using cb As New ComboBox
            cb.Items.Add(New Duplet("FR", "France", Duplet.enTypeString.Code_Value))
            cb.Items.Add(New Duplet("DE", "Allemagne", Duplet.enTypeString.Value_Code))
            cb.Items.Add(New Duplet("IT", "Italie", Duplet.enTypeString.Code))
            cb.Items.Add(New Duplet("ES", "Espagne"))
            ' GetItemText shows each Duplet by its format: code and label, label with code in
            ' brackets, code alone, and, with no format given, the label alone.
            Assert.Equal({"FR - France", "Allemagne (DE)", "IT", "Espagne"}, cb.Items.Cast(Of Object).Select(Function(i) cb.GetItemText(i)).ToArray)
            Duplet.SelectCodeInCB(cb, "IT")
            Assert.Equal(2, cb.SelectedIndex)
            Assert.Equal("IT", Duplet.SelectedCodeInCB(cb))
            ' An unknown code is expected to leave no code selected, so SelectedCodeInCB returns
            ' "".
            Duplet.SelectCodeInCB(cb, "XX")
            Assert.Equal("", Duplet.SelectedCodeInCB(cb))
        End Using
    End Sub

    <Fact>
    Public Sub CollectionArrayList_AddDistinctSkipsEqualItems()
        Dim l As New IXVINORCollectionArrayList
        Dim o As New Object
        For Each item In {"a", "b", "a", o, o}
            ' The second "a" and the second o are skipped, which leaves three items.
            l.AddDistinct(item)
        Next
        Assert.Equal(3, l.Count)
    End Sub

    <Fact>
    Public Sub InputBox_OkGivesTheReplyAndCancelCancels()
        For Each button In {"OK_Button", "Cancel_Button"}
            Using f As New frmInputBox
                ' Each button gets a fresh form, and its ShowDialog is passed to Drive, which
                ' returns the dialog result.
                Dim result = Drive(Of frmInputBox, DialogResult)(AddressOf f.ShowDialog,
                    Sub(shown)
                        Ctl(Of TextBox)(shown, "tReponse").Text = "réponse"
                        Ctl(Of Button)(shown, button).PerformClick()
                    End Sub)
                Assert.Equal(If(button = "OK_Button", DialogResult.OK, DialogResult.Cancel), result)
                ' The form lives on until the end of the Using block, so the typed reply can still
                ' be read after either button. Cancel does not clear it.
                Assert.Equal("réponse", Ctl(Of TextBox)(f, "tReponse").Text)
            End Using
        Next
    End Sub

End Class
