Imports System.Threading
Imports System.Windows.Forms
Imports ObsaTix

Public Class ObsaTixTests

    ''' <summary>Runs pAction on the first open form of type T once it is shown (from a timer of the
    ''' modal loop that pShow starts), then returns what pShow returned.</summary>
    Private Shared Function Drive(Of T As Form, R)(pShow As Func(Of R), pAction As Action(Of T)) As R
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T).FirstOrDefault
                                If f Is Nothing OrElse Not f.Visible Then Return
                                tm.Stop()
                                pAction(f)
                            End Sub
        tm.Start()
        Try
            Return pShow()
        Finally
            tm.Dispose()
        End Try
    End Function

    Private Shared Function Ctl(Of C As Control)(pForm As Form, pName As String) As C
        Return CType(pForm.Controls.Find(pName, True)(0), C)
    End Function

    <Fact>
    Public Sub Chrono_MeasuresRunningThenStoppedTime()
        Dim c As New clsChrono(True)
        Thread.Sleep(120)
        Assert.InRange(c.ValueSeconds, 0.1, 5)
        c.Stop()
        Dim stopped = c.Value
        Thread.Sleep(50)
        Assert.Equal(stopped, c.Value)
    End Sub

    <Fact>
    Public Sub Planif_RegularModeValidatedIsStoredLocallyAndReadBack()
        Objets.LocalSaveSetting("obx_Planif", "Tests", "Regulier", "")
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Regulier", True)
        Dim ok = Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of RadioButton)(f, "crExecRegul").Checked = True
                Ctl(Of MaskedTextBox)(f, "tFreqScan").Text = "5"
                Ctl(Of ComboBox)(f, "cInterval").Text = "minutes"
                Ctl(Of CheckBox)(f, "chDefineRegulAv").Checked = True
                Dim days = Ctl(Of CheckedListBox)(f, "lWeekDays")
                days.SetItemChecked(0, True)
                days.SetItemChecked(2, True)
                Dim grid = Ctl(Of DataGridView)(f, "lHoraires")
                grid.Rows.Add("08:00", "12:00")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub)
        Assert.True(ok)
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
        Assert.Equal("Toutes les 30 secondes", p.toString)
    End Sub

    <Fact>
    Public Sub Planif_TimeRangesWithoutDaysAreReopenedAsSaved()
        Objets.LocalSaveSetting("obx_Planif", "Tests", "Plages", "")
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Plages", True)
        For Each pass In {1, 2}
            Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
                Sub(f)
                    If pass = 1 Then
                        Ctl(Of CheckBox)(f, "chDefineRegulAv").Checked = True
                        Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("14:00", "18:00")
                    End If
                    Ctl(Of Button)(f, "bValider").PerformClick()
                End Sub))
        Next
        Assert.Equal("Toutes les 12 heures de 14:00 à 18:00", p.toString)
    End Sub

    <Fact>
    Public Sub Planif_FixedTimesValidatedIsStoredGloballyAndAnnulerKeepsIt()
        Objets.GlobalSaveSetting("obx_Planif", "Tests", "Mensuel", "", Nothing)
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Mensuel")
        Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of RadioButton)(f, "crExecPlanif").Checked = True
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "chaque mois"
                Ctl(Of TextBox)(f, "tPlanifDays").Text = "1, ,15"
                Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("08:00")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub))
        Assert.False(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "chaque jour"
                Ctl(Of Button)(f, "bAnnuler").PerformClick()
            End Sub))
        Assert.Equal("Chaque mois le(s) 1,15 à 08:00", New clsPlanifTools("obx_Planif", "Tests", "Mensuel").toString)
    End Sub

    <Fact>
    Public Sub Planif_OnceAtADateIsReadBackWithItsDate()
        Objets.GlobalSaveSetting("obx_Planif", "Tests", "UneFois", "", Nothing)
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "UneFois")
        Assert.True(Drive(Of frmPlanifParams, Boolean)(AddressOf p.ShowParamsWindows,
            Sub(f)
                Ctl(Of RadioButton)(f, "crExecPlanif").Checked = True
                Ctl(Of ComboBox)(f, "cPlanifName").Text = "une fois"
                Ctl(Of DateTimePicker)(f, "cPlanifUneFois_Date").Value = #3/14/2031#
                Ctl(Of DataGridView)(f, "lHoraires").Rows.Add("09:30")
                Ctl(Of Button)(f, "bValider").PerformClick()
            End Sub))
        Assert.Equal("Une fois le 14/03/2031 à 09:30", New clsPlanifTools("obx_Planif", "Tests", "UneFois").toString)
    End Sub

    <Fact>
    Public Sub Planif_RegularRunIsDueOnlyOnceItsIntervalHasPassed()
        Dim prop As New ExecutionProperties With {.FreqScan = 1, .ExecIntervalType = ExecutionProperties.Interval_Type.heures}
        Objets.GlobalSaveSetting("obx_Planif", "Tests", "Due", prop.ToXML, Nothing)
        Dim p As New clsPlanifTools("obx_Planif", "Tests", "Due", False, True)
        p.SetLastExecDate(Now.AddHours(-2))
        Assert.True(p.IsExecutable())
        ' The check itself recorded the run, so the next one is not due.
        Assert.False(New clsPlanifTools("obx_Planif", "Tests", "Due").IsExecutable())
    End Sub

    <Fact>
    Public Sub Planif_FixedTimeIsDueOnceAfterThePassedTime()
        Dim prop As New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Planifié,
            .ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour, .PlanifTime = Now.AddMinutes(-1).ToString("HH:mm"),
            .LastExecution = Now.AddDays(-1)}
        Assert.True(New clsPlanifTools(prop).IsExecutable())
        prop.LastExecution = Now
        Assert.False(New clsPlanifTools(prop).IsExecutable())
    End Sub

End Class
