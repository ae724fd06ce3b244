Imports Xunit

' The comm control itself, with GNetEvent_None so that every byte is raw input.
Public Class SerialLineTests
    <Fact>
    Public Sub SettingsAndHandshakingReadBackWhatWasSet()
        Dim oPort As New GNetPlus()
        ' Settings and Handshaking read back as set on a control that is never opened, so no
        ' reader is started here.
        oPort.Settings = "9600,E,7,2"
        Assert.Equal("9600,E,7,2", oPort.Settings)
        oPort.Handshaking = GNetPlus.HandshakeConstants.comRtsCts
        Assert.Equal(GNetPlus.HandshakeConstants.comRtsCts, oPort.Handshaking)
    End Sub

    <Fact>
    Public Sub OutputGoesOutAndInputTakesWhatCameBack()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            Dim iEvents As Integer = 0
            ' Only receive events are counted, because the handler checks CommEvent first.
            AddHandler oPort.OnComm, Sub() If oPort.CommEvent = GNetPlus.CommEventConstants.comEvReceive Then iEvents += 1
            oPort.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_None
            oPort.DTREnable = True
            oPort.RTSEnable = True
            Assert.True(oPort.DTREnable AndAlso oPort.RTSEnable)

            ' The stand-in echoes a GNet text line, sent here once as a String and once as bytes.
            oPort.Output = ChrW(2) & "PING" & vbCr
            ' WaitFor polls InBufferCount until the echo is in. STX, four letters and CR make 6
            ' bytes, and the second echo's 4 bytes bring the total to 10.
            Assert.True(ReaderStandIn.WaitFor(oPort, Function() oPort.InBufferCount >= 6))
            oPort.Output = New Byte() {2, AscW("O"c), AscW("K"c), 13}
            Assert.True(ReaderStandIn.WaitFor(oPort, Function() oPort.InBufferCount >= 10))
            ' OutBufferCount 0 shows that both writes have left the buffer.
            Assert.Equal(0, oPort.OutBufferCount)

            oPort.InputMode = GNetPlus.InputModeConstants.comInputModeText
            oPort.InputLen = 6
            ' In text mode, InputLen 6 takes exactly the first echo and leaves the second one in
            ' the buffer.
            Assert.Equal(ChrW(2) & "PING" & vbCr, oPort.Input)
            oPort.InputMode = GNetPlus.InputModeConstants.comInputModeBinary
            ' InputLen 0 takes everything left, which is the 4 bytes of the second echo. After
            ' that, the empty buffer gives Nothing.
            oPort.InputLen = 0
            Assert.Equal(New Byte() {2, AscW("O"c), AscW("K"c), 13}, oPort.Input)
            Assert.Null(oPort.Input)
            Assert.True(iEvents > 0)

            ' Binary Input with InputLen takes just that many bytes, and the next Input the rest.
            oReader.Control("raw 00 FF 01 80 7F")
            Assert.True(ReaderStandIn.WaitFor(oPort, Function() oPort.InBufferCount = 5))
            ' InputLen stays 3 for the second read, but that read returns only the 2 bytes left
            ' out of 5.
            oPort.InputLen = 3
            Assert.Equal(New Byte() {0, &HFF, 1}, oPort.Input)
            Assert.Equal(New Byte() {&H80, &H7F}, oPort.Input)

            oReader.Control("raw 01 41")
            Assert.True(ReaderStandIn.WaitFor(oPort, Function() oPort.InBufferCount = 2))
            ' Setting InBufferCount to 0 throws away the 2 waiting bytes.
            oPort.InBufferCount = 0
            Assert.Equal(0, oPort.InBufferCount)
            oPort.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub RemovalOfTheOpenPortClosesIt()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            ' iAction starts as comEvPlugin, so the last assert fails unless the removal of COM7:
            ' is reported. The handler ignores other port numbers.
            Dim iAction As GNetPlus.CommPortEventConstants = GNetPlus.CommPortEventConstants.comEvPlugin
            AddHandler oPort.OnPort, Sub(i, n) If n = 7 Then iAction = i
            Assert.True(oPort.PortOpen)
            PortNoticeTests.BroadcastPortChange(PortNoticeTests.DBT_DEVICEREMOVECOMPLETE, "COM7:")
            ' The removal notice for the open port closes that port, and the event reports
            ' comEvRemoveClosed.
            Assert.False(oPort.PortOpen)
            Assert.Equal(GNetPlus.CommPortEventConstants.comEvRemoveClosed, iAction)
        End Using
    End Sub
End Class
