Imports Xunit

' GNetPlus commands and their error codes, on the reader stand-in.
Public Class QueryTests
    <Fact>
    Public Sub QueryReadsAckDataAndReportsNakCodes()
        ' ReaderStandIn(7) runs reader.py on COM7:, and Open(Of GNetPlus) returns a control with
        ' PortName set and PortOpen True, so each test talks to a live port until Dispose ends the
        ' process.
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            ' Query(1) returns True on an acknowledged reply. Its data is then read through
            ' GetReplyValue, GetReplyValueSize gives that text's length, and GNetBusy is back to
            ' False.
            Assert.True(oPort.Query(1))
            Dim sVersion As String = Nothing
            Assert.True(oPort.GetReplyValue(sVersion))
            Assert.StartsWith("GNetPlus reader stand-in", sVersion)
            Assert.Equal(sVersion.Length, oPort.GetReplyValueSize())
            Assert.False(oPort.GNetBusy)

            ' The reader refuses command &H77, so Query returns False, and the refusal code and
            ' its text are read from GNetErrorCode and GNetErrorCodeStr.
            Assert.False(oPort.Query(&H77))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_UNKNOWNCMD, oPort.GNetErrorCode())
            Assert.Equal("Unknown Command", oPort.GNetErrorCodeStr())
        End Using
    End Sub

    <Fact>
    Public Sub BadCrcTimeoutRetryAndClosedPortAreReported()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            oPort.GNetTimeout = 1000
            oPort.GNetRetry = 2

            oReader.Control("badcrc")
            Assert.False(oPort.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR, oPort.GNetErrorCode())

            ' With GNetRetry = 2, Query still succeeds after one dropped reply, while two dropped
            ' replies end in IDS_GNET_ERR_TIMEOUT.
            oReader.Control("drop 1")
            Assert.True(oPort.Query(1))

            oReader.Control("drop 2")
            Assert.False(oPort.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, oPort.GNetErrorCode())

            ' Once the port is closed, Query fails with IDS_GNET_ERR_PORTCLOSE.
            oPort.PortOpen = False
            Assert.False(oPort.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE, oPort.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub GNetCancelEndsAWaitingQuery()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            Dim bBusy As Boolean = False
            ' Query's reply is dropped, and 3000 ms outlasts the thread's 300 ms sleep, so Query
            ' is still waiting when the thread samples GNetBusy and calls GNetCancel.
            oPort.GNetTimeout = 3000
            oReader.Control("drop 1")
            Dim oCancel As New Threading.Thread(Sub()
                                                   Threading.Thread.Sleep(300)
                                                   bBusy = oPort.GNetBusy
                                                   oPort.GNetCancel()
                                               End Sub)
            oCancel.Start()
            Assert.False(oPort.Query(1))
            ' Join ensures the thread has written bBusy before it is checked.
            oCancel.Join()
            Assert.True(bBusy)
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_USERCANCEL, oPort.GNetErrorCode())
        End Using
    End Sub
End Class
