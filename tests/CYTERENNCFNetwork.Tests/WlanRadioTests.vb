Imports Xunit

' The handheld's WLAN radio through modHPiPAQ, on the stand-in utility library.
Public Class WlanRadioTests
    <Fact>
    Public Sub RadioSwitchesOffAndOnAgain()
        Assert.True(IsHPiPAQ())
        Dim iState As iPAQPowerState
        Assert.True(SetWLANPowerState(iPAQPowerState.PowerOff))
        Assert.True(GetWLANPowerState(iState))
        Assert.Equal(iPAQPowerState.PowerOff, iState)
        Assert.True(SetWLANPowerState(iPAQPowerState.PowerOn))
        Assert.True(GetWLANPowerState(iState))
        Assert.Equal(iPAQPowerState.PowerOn, iState)
    End Sub
End Class
