''' <summary>
''' A settings dialog that edits an ExecutionProperties object in one of two modes: regular
''' execution at a fixed frequency, or scheduled execution once, daily, weekly or monthly. Load
''' copies Prop into the controls, creating a default Prop if none was given. ActivateItems re-lays
''' out the form whenever the mode, the advanced-ranges box or the schedule choice changes.
''' bValider_Click checks the entries and writes them back into Prop. It then sets ValideReturn,
''' which FormClosing turns into DialogResult OK; any other way of closing gives Abort.
''' </summary>
Public Class frmPlanifParams
    ''' <summary>
    ''' The object being edited. bValider_Click assigns its fields only after every check has
    ''' passed, so Prop is left untouched when the form closes with Abort.
    ''' </summary>
    Public Prop As ExecutionProperties = Nothing
    ''' <summary>
    ''' True only once bValider_Click has written Prop. FormClosing reads it to pick the dialog
    ''' result.
    ''' </summary>
    Private ValideReturn As Boolean = False

    ''' <summary>
    ''' Rebuilds visibility from the current control state, so the order in which events fire does
    ''' not matter. Regular mode shows frequency and unit, plus the day list and a start/end grid
    ''' only if advanced ranges are ticked. Scheduled mode shows the schedule choice and a
    ''' single-column time grid.
    ''' </summary>
    Private Sub ActivateItems()
        If crExecRegul.Checked Then
            lPlanif.Visible = False
            cPlanifName.Visible = False
            cPlanifUneFois_Date.Visible = False
            tPlanifDays.Visible = False
            ldescDays.Visible = False

            tFreqScan.Visible = True
            cInterval.Visible = True
            chDefineRegulAv.Visible = True
            If chDefineRegulAv.Checked Then
                lDays.Visible = True
                lWeekDays.Visible = True
                lHeures.Visible = True
                lHoraires.Visible = True
            Else
                lDays.Visible = False
                lWeekDays.Visible = False
                lHeures.Visible = False
                lHoraires.Visible = False
            End If
            DebH.HeaderText = "Début"
            FinH.HeaderText = "Fin"
            FinH.Visible = True
            lHoraires.Height = 90
        Else
            lPlanif.Visible = True
            cPlanifName.Visible = True
            ' The layout is chosen by comparing the combo's displayed text, so the combo items
            ' must be exactly these strings.
            cPlanifUneFois_Date.Visible = (cPlanifName.Text = "une fois")
            tPlanifDays.Visible = (cPlanifName.Text = "chaque mois")
            ldescDays.Visible = tPlanifDays.Visible

            tFreqScan.Visible = False
            cInterval.Visible = False
            chDefineRegulAv.Visible = False
            ' For "chaque jour" the day list is hidden, and the grid is made taller below (154
            ' instead of 90).
            lDays.Visible = Not (cPlanifName.Text = "chaque jour")
            lWeekDays.Visible = cPlanifName.Text = "chaque semaine"
            lHeures.Visible = True
            lHoraires.Visible = True
            FinH.Visible = False
            DebH.HeaderText = "Horaires"
            If (cPlanifName.Text = "chaque jour") Then
                lHoraires.Height = 154
            Else
                lHoraires.Height = 90
            End If
        End If
    End Sub

    ''' <summary>
    ''' These four handlers all defer to ActivateItems. When Load changes these controls' values,
    ''' they fire too, so the layout follows the loaded settings.
    ''' </summary>
    Private Sub chDefinePlage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chDefineRegulAv.CheckedChanged
        ActivateItems()
    End Sub

    Private Sub crExecRegul_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecRegul.CheckedChanged
        ActivateItems()
    End Sub

    Private Sub crExecPlanif_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecPlanif.CheckedChanged
        ActivateItems()
    End Sub

    Private Sub cPlanifName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cPlanifName.SelectedIndexChanged
        ActivateItems()
    End Sub

    ''' <summary>
    ''' This runs for the Annuler button, the window's close box and the final Close in
    ''' bValider_Click alike. Only the last of these has set ValideReturn.
    ''' </summary>
    Private Sub frmPlanifParams_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' retourner le dialog approprié en fonction de la valeur de ValideReturn
        If ValideReturn Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End If
    End Sub

    ''' <summary>
    ''' Fills the controls from Prop. Days are stored as "|"-separated texts, and times as
    ''' "|"-separated entries; regular-mode entries are "start-end" pairs.
    ''' </summary>
    Private Sub frmPlanifParams_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim IntervalString As String
        Dim NbElem As Integer
        Dim j As Integer
        Dim DayNum As Integer
        Dim JourS As String
        ValideReturn = False
        If Prop Is Nothing Then Prop = New ExecutionProperties()
        ' Comparing with Nothing matches the unset or default value, which shows a "not yet run"
        ' text instead of a formatted date.
        If Prop.LastExecution = Nothing Then
            tLastExec.Text = "Pas encore exécuté"
        Else
            tLastExec.Text = Format(Prop.LastExecution, "Le dd/MM/yyyy à HH:mm")
        End If
        If Prop.ExecutionType = ExecutionProperties.Exec_Type.Regulier Then
            crExecRegul.Checked = True
            Select Case Prop.ExecIntervalType
                Case ExecutionProperties.Interval_Type.heures
                    cInterval.Text = "heures"
                Case ExecutionProperties.Interval_Type.minutes
                    cInterval.Text = "minutes"
                Case ExecutionProperties.Interval_Type.secondes
                    cInterval.Text = "secondes"
            End Select
            tFreqScan.Text = Prop.FreqScan.ToString

            ' The advanced-ranges box is ticked if either days or times were stored;
            ' bValider_Click clears both when it is unticked.
            If Prop.ExecPlanifDay <> "" OrElse Prop.PlanifTime <> "" Then
                chDefineRegulAv.Checked = True
                For DayNum = 0 To Prop.ExecPlanifDay.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries).Length - 1
                    ' Each stored day is located by its text with IndexOf, so stored names must
                    ' match the list items exactly.
                    lWeekDays.SetItemChecked(lWeekDays.Items.IndexOf(Prop.ExecPlanifDay.ToString.Split("|")(DayNum)), True)
                Next
                ' exécution du traitement selon les horaires de la journée
                If Prop.PlanifTime.ToString <> "" Then
                    ' Example: "08:00-12:00|14:00-18:00" gives two rows. Each row is added first,
                    ' then its DebH and FinH cells get the parts before and after "-".
                    NbElem = Prop.PlanifTime.ToString.Split("|").Length
                    For j = 0 To NbElem - 1
                        IntervalString = Prop.PlanifTime.ToString.Split("|")(j)
                        lHoraires.Rows.Add()
                        lHoraires("DebH", j).Value = IntervalString.Split("-")(0)
                        lHoraires("FinH", j).Value = IntervalString.Split("-")(1)
                    Next
                End If
            Else
                chDefineRegulAv.Checked = False
            End If
        Else
            crExecPlanif.Checked = True
            Select Case Prop.ExecPlanifType
                Case ExecutionProperties.Planif_Type.Chaque_jour
                    cPlanifName.Text = "chaque jour"
                Case ExecutionProperties.Planif_Type.Chaque_mois
                    cPlanifName.Text = "chaque mois"
                    ' Monthly days are stored as "1|15" but edited as "1,15".
                    tPlanifDays.Text = Prop.ExecPlanifDay.ToString.Replace("|", ",")
                Case ExecutionProperties.Planif_Type.Chaque_semaine
                    cPlanifName.Text = "chaque semaine"
                    For DayNum = 0 To Prop.ExecPlanifDay.ToString.Split("|").Length - 1
                        lWeekDays.SetItemChecked(lWeekDays.Items.IndexOf(Prop.ExecPlanifDay.ToString.Split("|")(DayNum)), True)
                    Next
                Case ExecutionProperties.Planif_Type.Une_fois
                    cPlanifName.Text = "une fois"
                    ' The one-off date is kept as text in ExecPlanifDay and converted with CDate,
                    ' which follows the current culture.
                    cPlanifUneFois_Date.Value = CDate(Prop.ExecPlanifDay)
            End Select
            ' exécution du traitement selon les horaires de la journée
            NbElem = Prop.PlanifTime.ToString.Split("|").Length
            For j = 0 To NbElem - 1
                JourS = Prop.PlanifTime.ToString.Split("|")(j)
                lHoraires.Rows.Add()
                lHoraires("DebH", j).Value = JourS
            Next
        End If
    End Sub
    Private Sub bAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnnuler.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Validates the form for the selected mode and writes it into Prop. Any failed check shows a
    ''' message and leaves the form open with Prop unchanged.
    ''' </summary>
    Private Sub bValider_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bValider.Click
        Dim H, m As Integer
        Dim TimeStr, JourS As String
        Dim TabOut As Object
        Dim i As Integer
        ' Checked week days are joined first, e.g. two ticked items A and B give "A|B". The weekly
        ' and regular-advanced paths use this value; the monthly and one-off paths replace it.
        TabOut = ""
        For i = 0 To lWeekDays.CheckedItems.Count - 1
            If i > 0 Then TabOut += "|"
            TabOut += lWeekDays.CheckedItems(i).ToString
        Next
        If crExecRegul.Checked Then ' frequence régulière
            ' Only emptiness is tested here before the text is assigned to FreqScan.
            If tFreqScan.Text = "" Then
                MsgBox("Fréquence non valide")
                Exit Sub
            Else
                TimeStr = ""
                If chDefineRegulAv.Checked Then ' définir des plages d'exécution
                    For i = 0 To lHoraires.Rows.Count - 1
                        ' Rows missing either the start or the end are skipped without a message.
                        If lHoraires("DebH", i).Value <> "" AndAlso lHoraires("FinH", i).Value <> "" Then
                            JourS = lHoraires("DebH", i).Value
                            ' Only the shape is checked: exactly five characters, a colon at index
                            ' 2, and two integer parts. "08:30" passes, while "8:30" fails on
                            ' length.
                            If JourS.Length <> 5 OrElse
                                JourS.Substring(2, 1) <> ":" OrElse
                                Int32.TryParse(JourS.Substring(0, 2), H) = False OrElse
                                Int32.TryParse(JourS.Substring(3, 2), m) = False Then
                                MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Text)
                                Exit Sub
                            End If
                            ' Builds "08:00-12:00|14:00-18:00", the same format Load splits.
                            If TimeStr <> "" Then TimeStr += "|"
                            TimeStr += JourS + "-"
                            JourS = lHoraires("FinH", i).Value
                            If JourS.Length <> 5 OrElse
                                JourS.Substring(2, 1) <> ":" OrElse
                                Int32.TryParse(JourS.Substring(0, 2), H) = False OrElse
                                Int32.TryParse(JourS.Substring(3, 2), m) = False Then
                                MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Text)
                                Exit Sub
                            End If
                            TimeStr += JourS
                        End If
                    Next
                Else ' Exécution "toujours" (pas conditionnée par les jours et semaines)
                    ' Without advanced ranges, both days and times are stored empty, so Load
                    ' leaves the box unticked next time.
                    TimeStr = ""
                    TabOut = ""
                End If
                Prop.ExecutionType = ExecutionProperties.Exec_Type.Regulier
                Prop.FreqScan = tFreqScan.Text
                ' If the unit text matches none of these, ExecIntervalType keeps its previous
                ' value.
                Select Case cInterval.Text
                    Case "heures"
                        Prop.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                    Case "minutes"
                        Prop.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                    Case "secondes"
                        Prop.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
                End Select
                Prop.ExecPlanifDay = TabOut
                Prop.PlanifTime = TimeStr
            End If
        Else ' mode planifié
            TimeStr = ""
            ' Scheduled mode reads only DebH. Blank rows are skipped and the rest are joined as
            ' "08:00|20:00".
            For i = 0 To lHoraires.Rows.Count - 1
                If lHoraires("DebH", i).Value <> "" Then
                    JourS = lHoraires("DebH", i).Value
                    If JourS.Length <> 5 OrElse
                        JourS.Substring(2, 1) <> ":" OrElse
                        Int32.TryParse(JourS.Substring(0, 2), m) = False OrElse
                        Int32.TryParse(JourS.Substring(3, 2), m) = False Then
                        MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Text)
                        Exit Sub
                    End If
                    If TimeStr <> "" Then
                        TimeStr += "|"
                    End If
                    TimeStr += JourS
                End If
            Next
            ' At least one time is required for every schedule type.
            If TimeStr = "" Then
                MsgBox("Veuillez définir au moins une heure d'exécution", MsgBoxStyle.Exclamation, Text)
                Exit Sub
            Else
                Select Case cPlanifName.Text
                    Case "chaque jour"
                        cPlanifName.Text = "chaque jour"
                        Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
                    Case "chaque mois"
                        TabOut = ""
                        ' Example: "1, 15,,31" is split on commas and trimmed, empty parts are
                        ' dropped, and the result is "1|15|31|" before the trailing "|" is
                        ' removed.
                        For i = 0 To tPlanifDays.Text.Split(",").Length - 1
                            JourS = tPlanifDays.Text.Split(",")(i).Trim
                            If JourS <> "" Then
                                ' Because of OrElse, Int32.Parse runs only once the text equals
                                ' its StrOnlyNums result. Each day must then lie in 1–31.
                                If Objets.StrOnlyNums(JourS, False) <> JourS OrElse Int32.Parse(JourS) < 1 OrElse Int32.Parse(JourS) > 31 Then
                                    MsgBox("Veuillez définir des jours d'exécution valides (séparés par des vigules)", MsgBoxStyle.Exclamation, Text)
                                    Exit Sub
                                Else
                                    TabOut += JourS + "|"
                                End If
                            End If
                        Next
                        If TabOut <> "" Then
                            TabOut = TabOut.Substring(0, TabOut.Length - 1)
                        End If
                        ' Input made only of commas or spaces leaves TabOut empty and is refused.
                        If TabOut = "" Then
                            MsgBox("Veuillez définir des jours d'exécution valides (séparés par des vigules)", MsgBoxStyle.Exclamation, Text)
                            Exit Sub
                        End If
                        Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                    Case "chaque semaine"
                        ' Weekly mode relies on the checked days collected at the top of this
                        ' method.
                        If TabOut = "" Then
                            MsgBox("Veuillez définir des jours d'exécution", MsgBoxStyle.Exclamation, Text)
                            Exit Sub
                        End If
                        Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                    Case "une fois"
                        Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                        ' TabOut now holds the picker's date, which Load later reads back with
                        ' CDate.
                        TabOut = cPlanifUneFois_Date.Value
                End Select
                ' The mode, days and times are written together, only after all checks for the
                ' chosen schedule have passed.
                Prop.ExecutionType = ExecutionProperties.Exec_Type.Planifié
                Prop.ExecPlanifDay = TabOut
                Prop.PlanifTime = TimeStr
            End If
        End If
        ' fermer la form en sauvant un retour valide
        ValideReturn = True
        Close()
    End Sub


End Class
