Imports Xunit

''' <summary>
''' ErrorStopper.insert returns False once N events fall within T seconds.
''' </summary>
Public Class ErrorStopperTests

    <Fact>
    Public Sub InsertReturnsFalseOnceNEventsFallWithinTSeconds()
        Dim stopper As New ErrorStopper
        stopper.Initialize(3, 60)
        Assert.True(stopper.insert())
        Assert.True(stopper.insert())
        Assert.False(stopper.insert())
    End Sub

    <Fact>
    Public Sub EventsOlderThanTSecondsNoLongerCount()
        Dim stopper As New ErrorStopper
        stopper.Initialize(2, 1)
        Assert.True(stopper.insert())
        Threading.Thread.Sleep(1500)
        Assert.True(stopper.insert())
        Assert.False(stopper.insert())
    End Sub

End Class
