Imports System.Threading
Imports ObsaTix

Public Class ObsaTixTests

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

End Class
