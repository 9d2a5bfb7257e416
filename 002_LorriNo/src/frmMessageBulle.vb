' Shows a borderless, rounded, semi-transparent message bubble that stays on top and lets mouse
' clicks pass through. A single Timer1 drives every animation: sliding toward a target set by
' BackGround_Move, fading out via GoAway until the form closes, and fading back in via GoUp to
' OpaciteNominale. iOpac holds the current alpha and is shared by SetOpacite and the fade steps.
Imports ObsaTix.IXVINOR
Imports LorriNo.Init_Vars


''' <summary>
''' AlreadyLoaded makes the window setup in Load run only once per opening of the form. FormClosed
''' clears it again.
''' </summary>
Public Class frmMessageBulle
    Public AlreadyLoaded As Boolean = False

    Public OpaciteNominale As Integer = 230
    ''' <summary>
    ''' Current alpha from 0 to 255. GoAway lowers it and GoUp raises it by 10 per tick.
    ''' </summary>
    Private iOpac As Integer = 230
    Private Sens As Integer = 3
    Private DoMove As Boolean = False
    Private DestinationX, DestinationY, MoveStep As Integer
    Private Const SpeedZone As Integer = 30 'Zone d'acceleration du déplacement pour éviter une animation trop rapide
    Public Const DefaultSpeed As Integer = 3 'Vitesse lente
    Public Const MaxSpeed As Integer = 20 'Vitesse trés élevée
    Private GoingAway As Boolean = False, GoingUp As Boolean = False

    ''' <summary>
    ''' Adding LAYERED lets per-window alpha apply. Adding TRANSPARENT lets mouse clicks pass
    ''' through to the windows beneath. The existing extended style is read first so other flags are
    ''' kept.
    ''' </summary>
    Public Sub SetOpacite(ByVal pVal As Integer)
        Dim Estilo As Integer
        Estilo = User32Wrappers.GetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle)
        Estilo = Estilo Or User32Wrappers.WS_EX.LAYERED Or User32Wrappers.WS_EX.TRANSPARENT
        User32Wrappers.SetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle, Estilo)
        User32Wrappers.SetLayeredWindowAttributes(Me.Handle, 0, pVal, User32Wrappers.LWA.Alpha)
        iOpac = pVal
    End Sub

    Private Sub frmMessageBulle_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        AlreadyLoaded = False
    End Sub

    Public Sub frmMessageBulle_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not AlreadyLoaded Then
            Me.SetOpacite(OpaciteNominale)
            Me.TopMost = True
            ' Rounds the corners with 25-pixel ellipses, using the form size at load time.
            Dim hBall As Long = GDI32Wrappers.CreateRoundRectRgn(0, 0, Width, Height, 25, 25)
            User32Wrappers.SetWindowRgn(Me.Handle, CType(hBall, IntPtr), True)
            GDI32Wrappers.DeleteObject(CType(hBall, IntPtr))
            ' The timer starts only after opacity and shape are set.
            Timer1.Enabled = True
            AlreadyLoaded = True
        End If
    End Sub


    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If DoMove Then
            Dim d1 As Integer = Math.Abs(Me.Left - DestinationX)
            Dim d2 As Integer = Math.Abs(Me.Top - DestinationY)
            Dim d3 As Integer = MoveStep
            Dim d4 As Integer = MoveStep
            ' Far from the target, the step grows in proportion to the distance and is capped at
            ' MaxSpeed. For example, with MoveStep 3 and 90 px left, the step becomes 3*90/30 = 9.
            ' With 300 px left it becomes 30, which is capped to 20.
            If d1 > SpeedZone Then
                d3 = Math.Min(d3 * (d1 / SpeedZone), MaxSpeed)
            End If
            If d2 > SpeedZone Then
                d4 = Math.Min(d4 * (d2 / SpeedZone), MaxSpeed)
            End If
            If Me.Left < DestinationX Then
                If Me.Left < DestinationX + d3 Then
                    Me.Left = Me.Left + d3
                Else
                    Me.Left = DestinationX
                End If
            End If
            If Me.Left > DestinationX Then
                ' When the remaining distance is no more than one step, the form snaps onto the
                ' target.
                If Me.Left > DestinationX + d3 Then
                    Me.Left = Me.Left - d3
                Else
                    Me.Left = DestinationX
                End If
            End If

            If Me.Top < DestinationY Then
                If Me.Top < DestinationY + d4 Then
                    Me.Top = Me.Top + d4
                Else
                    Me.Top = DestinationY
                End If
            End If
            If Me.Top > DestinationY Then
                If Me.Top > DestinationY + d4 Then
                    Me.Top = Me.Top - d4
                Else
                    Me.Top = DestinationY
                End If
            End If
            ' Movement stops once both coordinates equal the target.
            Me.DoMove = Not (Me.Left = DestinationX And Me.Top = DestinationY)

        End If
        If GoingAway Then
            iOpac -= 10
            ' Starting at 230, the alpha reaches 0 after 23 ticks, and then the form closes.
            If iOpac <= 0 Then
                Me.Close()
            Else
                SetOpacite(iOpac)
            End If
        End If
        If GoingUp Then
            iOpac += 10
            ' Clamps to OpaciteNominale and ends the fade-in.
            If iOpac > OpaciteNominale Then
                iOpac = OpaciteNominale
                GoingUp = False
            End If
            SetOpacite(iOpac)
        End If

    End Sub


    ''' <summary>
    ''' Refresh and DoEvents repaint the text at once, even while the caller keeps the UI thread
    ''' busy.
    ''' </summary>
    Public Sub SetInfos(ByRef pStr As String)
        Infos.Text = pStr
        Me.Refresh()
        Application.DoEvents()
    End Sub

    Public Sub BackGround_Move(ByVal pNewX As Integer, ByVal pNewY As Integer, Optional ByVal pStep As Integer = DefaultSpeed)
        DestinationX = pNewX
        DestinationY = pNewY
        MoveStep = pStep
        DoMove = True
    End Sub

    ''' <summary>
    ''' Clearing the opposite flag keeps a fade-in and a fade-out from running at the same time.
    ''' </summary>
    Public Sub GoAway()
        GoingUp = False
        GoingAway = True
    End Sub

    Public Sub GoUp()
        GoingAway = False
        GoingUp = True
    End Sub
End Class
