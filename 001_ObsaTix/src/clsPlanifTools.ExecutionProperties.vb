''' <summary>
''' The rest of ExecutionProperties: whether a run is due, from the fields that frmPlanifParams
''' writes and LastExecution.
''' </summary>
Partial Public Class ExecutionProperties

    ' Indexed by DayOfWeek, spelt as the day list of frmPlanifParams stores them.
    Private Shared ReadOnly NomsJours As String() = {"Dimanche", "Lundi", "Mardi", "Mercredi", "Jeudi", "Vendredi", "Samedi"}

    ''' <summary>
    ''' Regular mode: the interval (FreqScan, Freqtype) has passed since LastExecution, today is one
    ''' of the days of PlanifLe and the time lies in one of the ranges of PlanifTime (an empty list
    ''' allows any). Fixed times: the latest planned time up to now (each time of PlanifTime on the
    ''' day of PlanifLe, or every day, or the week days, or the month days of PlanifLe) comes after
    ''' LastExecution.
    ''' </summary>
    Public Function isExecutable() As Boolean
        Dim maintenant As Date = Now
        Dim jours As String() = If(PlanifLe Is Nothing OrElse TypeOf PlanifLe Is Date, New String() {}, CStr(PlanifLe).Split("|"c))
        If Not IsPlanif Then
            Dim prochaine As Date
            Select Case ExecIntervalType
                Case Interval_Type.secondes : prochaine = LastExecution.AddSeconds(FreqScan)
                Case Interval_Type.minutes : prochaine = LastExecution.AddMinutes(FreqScan)
                Case Else : prochaine = LastExecution.AddHours(FreqScan)
            End Select
            If maintenant < prochaine Then Return False
            If jours.Length > 0 AndAlso jours(0) <> "" AndAlso Not jours.Contains(NomsJours(maintenant.DayOfWeek)) Then Return False
            If PlanifTime Is Nothing OrElse PlanifTime = "" Then Return True
            Dim heure As TimeSpan = maintenant.TimeOfDay
            For Each plage As String In PlanifTime.Split("|"c)
                Dim debut As TimeSpan = TimeSpan.Parse(plage.Split("-"c)(0)), fin As TimeSpan = TimeSpan.Parse(plage.Split("-"c)(1))
                If If(debut <= fin, heure >= debut AndAlso heure <= fin, heure >= debut OrElse heure <= fin) Then Return True
            Next
            Return False
        End If

        Dim heures = PlanifTime.Split("|"c).Select(Function(h) TimeSpan.Parse(h)).OrderByDescending(Function(h) h).ToArray
        Dim dates As IEnumerable(Of Date)
        If ExecPlanifType = Planif_Type.Une_fois Then
            dates = {CDate(PlanifLe).Date}
        Else
            dates = Enumerable.Range(0, 367).Select(Function(i) maintenant.Date.AddDays(-i)).Where(
                Function(d) ExecPlanifType = Planif_Type.Chaque_jour OrElse
                    (ExecPlanifType = Planif_Type.Chaque_semaine AndAlso jours.Contains(NomsJours(d.DayOfWeek))) OrElse
                    (ExecPlanifType = Planif_Type.Chaque_mois AndAlso jours.Contains(d.Day.ToString)))
        End If
        For Each jour As Date In dates
            If jour < LastExecution.Date Then Exit For
            For Each h As TimeSpan In heures
                If jour + h <= maintenant Then Return jour + h > LastExecution
            Next
        Next
        Return False
    End Function

End Class
