''' <summary>
''' Measures elapsed time between Start and Stop, in ticks, or up to the moment of reading while it
''' is still running. With AutoReset, each read of Value restarts the measurement, so successive
''' reads give the time since the previous read. ValueSeconds and toString both go through Value, so
''' they also restart it. toString calls Stop first.
''' </summary>
Public Class clsChrono
    Private _StartTime As DateTime
    Private _StopTime As DateTime
    Private _AutoReset As Boolean = False
    Private _Stopped As Boolean = False

    ''' <summary>
    ''' AutoReset is set before the optional Start, so an auto-started chrono already resets on its
    ''' first read.
    ''' </summary>
    Sub New(Optional ByVal pAutoStart As Boolean = False, Optional ByVal pAutoReset As Boolean = False)
        AutoReset = pAutoReset
        If pAutoStart Then Start()
    End Sub

    Public Sub Start()
        _StartTime = DateTime.Now
        ' Until Stop, Value reads up to the current time.
        _StopTime = _StartTime
        _Stopped = False
    End Sub

    Public Sub [Stop]()
        _StopTime = Now
        _Stopped = True
    End Sub

    ''' <summary>
    ''' Elapsed time in ticks of 100 ns. If Start has never been called, _StartTime is
    ''' DateTime.MinValue, so the result counts from year 1.
    ''' </summary>
    ReadOnly Property Value() As Long
        Get
            Dim _end As DateTime = Date.Now
            If _Stopped Then
                _end = _StopTime
            End If
            Dim rep As Long = _end.Ticks - _StartTime.Ticks
            ' The restart happens after rep is computed, and it also clears the stopped state.
            If _AutoReset Then Start()
            Return rep
        End Get
    End Property

    ReadOnly Property ValueSeconds() As Double
        Get
            Dim _value As Long = Value
            ' Converts ticks to seconds, rounded to 2 decimals. For example, 15,432,100 ticks is
            ' 1.54321 s, which gives 1.54.
            Return Math.Round(_value / 10000000.0, 2)
        End Get
    End Property

    ReadOnly Property StartTime() As DateTime
        Get
            Return Me._StartTime
        End Get
    End Property

    ReadOnly Property StopTime() As DateTime
        Get
            Return Me._StopTime
        End Get
    End Property

    Public Overrides Function toString() As String
        [Stop]()
        ' Both times are turned into text before ValueSeconds is read. With AutoReset, that read
        ' restarts the chrono after its times are already in the string.
        Return _StartTime.ToString & " -> " & _StopTime.ToString & " = " & ValueSeconds.ToString & " secs"
    End Function

    Public Property AutoReset() As Boolean
        Get
            Return _AutoReset
        End Get
        Set(ByVal Value As Boolean)
            _AutoReset = Value
        End Set
    End Property

End Class
