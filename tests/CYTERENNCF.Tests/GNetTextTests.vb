Imports Xunit

' GNet text commands and unasked input.
Public Class GNetTextTests
    <Fact>
    Public Sub SendGNetCMDWithAndWithoutChecksums()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            ' The reader answers VER with VER, and the call with both flags True must return the
            ' same reply.
            Assert.Equal("VER", oPort.SendGNetCMD("VER"))
            Assert.Equal("VER", oPort.SendGNetCMD("VER", True, True))

            ' After "badcrc" the checksummed reply fails its check, so SendGNetCMD returns Nothing
            ' and reports IDS_GNET_ERR_GNETCHKERR.
            oReader.Control("badcrc")
            Assert.Null(oPort.SendGNetCMD("VER", True, True))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR, oPort.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub UnaskedFramesRaiseTheirEvents()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            Dim iEvent As Integer = -1
            Dim sEvent As String = Nothing
            AddHandler oPort.OnGNetPlus, Sub(i) iEvent = i
            AddHandler oPort.OnGNetEvent, Sub(s) sEvent = s

            ' An unasked event frame raises OnGNetPlus with its code, and a text frame raises
            ' OnGNetEvent with its text.
            oReader.Control("event 0x33")
            Assert.True(ReaderStandIn.WaitFor(oPort, Function() iEvent = &H33))
            oReader.Control("text CARD 1234")
            Assert.True(ReaderStandIn.WaitFor(oPort, Function() sEvent = "CARD 1234"))
            ' Both frames are consumed by their events and leave nothing in the input buffer.
            Assert.Equal(0, oPort.InBufferCount)

            ' Without GNetPlus events an event frame is plain input.
            oPort.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_GNet
            ' Reset to -1, so that -1 afterwards proves OnGNetPlus was not raised.
            iEvent = -1
            oReader.Control("event 0x34")
            ' The whole event frame, 7 bytes, now waits in the input buffer instead.
            Assert.True(ReaderStandIn.WaitFor(oPort, Function() oPort.InBufferCount = 7))
            Assert.Equal(-1, iEvent)
        End Using
    End Sub

    <Fact>
    Public Sub MonitorSeesBothDirectionsOfAQuery()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            Dim oSeen As New List(Of String)
            AddHandler oPort.OnMonitor, Sub(iType As GNetPlus.CommMonitorTypeConstants, iEvent As GNetPlus.CommMonitorEventConstants, ByRef b() As Byte) oSeen.Add(iType.ToString() & " " & iEvent.ToString() & " " & b(0))
            oPort.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorGNetPlus Or GNetPlus.CommMonitorTypeConstants.comMonitorRAW
            ' With both monitor types set, each direction is reported RAW first and then GNetPlus,
            ' and every frame seen starts with byte 1.
            Assert.True(oPort.Query(30))
            Assert.Equal(New String() {"comMonitorRAW comEvOutput 1", "comMonitorGNetPlus comEvOutput 1", _
                                       "comMonitorRAW comEvInput 1", "comMonitorGNetPlus comEvInput 1"}, oSeen.ToArray())
        End Using
    End Sub
End Class
