Imports Xunit

' Identity, clock, registers, event log records, reset, on the reader stand-in.
Public Class DeviceTests
    <Fact>
    Public Sub PollingVersionAndSlaveAddress()
        ' The second argument, 64, is the package size that the reader reports in its Polling
        ' reply below.
        Using oReader As New ReaderStandIn(7, 64)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            ' These timeout and retry values also apply to the Polling(9) below, which gets no
            ' answer.
            oPort.GNetTimeout = 1000
            oPort.GNetRetry = 1
            ' Reply: the reader's address 0, then its largest package, 64.
            Assert.Equal(CShort(64 << 8), oPort.Polling(0))
            ' Read as a Short, the reply from address 0 holds 64 in the high byte and the address
            ' 0 in the low byte: 64 << 8 = &H4000. An address no reader holds, such as 9, gives
            ' -1.
            Assert.Equal(CShort(-1), oPort.Polling(9))
            Assert.Equal("GNetPlus reader stand-in 1.0", oPort.GetVersion())

            ' SetSlaveAddr moves the reader itself to address 5, and CurrentSlaveAddr follows it,
            ' so GetVersion still gets an answer.
            Assert.True(oPort.SetSlaveAddr(5))
            Assert.Equal(CByte(5), oPort.CurrentSlaveAddr)
            Assert.NotNull(oPort.GetVersion())
            ' Setting CurrentSlaveAddr only changes where the port sends. The reader still sits at
            ' 5, so a request to 0 goes unanswered and GetVersion returns Nothing.
            oPort.CurrentSlaveAddr = 0
            Assert.Null(oPort.GetVersion())
        End Using
    End Sub

    <Fact>
    Public Sub ClockKeepsTheTimeSetAndRefusesYearsOutsideTheCentury()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            ' This year lies inside the accepted century, unlike the 1999 date below.
            Dim dtSet As New DateTime(2031, 7, 9, 13, 45, 30)
            Assert.True(oPort.SetDateTime(dtSet))
            Dim dtRead As DateTime
            Assert.True(oPort.GetDateTime(dtRead))
            ' The reader's clock keeps running after SetDateTime, so the read time may be up to
            ' two seconds later than the time set.
            Assert.InRange((dtRead - dtSet).TotalSeconds, 0, 2)

            Dim dtOld As New DateTime(1999, 12, 31)
            ' 1999 lies outside the century, so SetDateTime fails and leaves
            ' IDS_GNET_ERR_OUTOFSIZE as the error code.
            Assert.False(oPort.SetDateTime(dtOld))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oPort.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub RegistersSplitIntoPackagesAndTypedOverloadsReadBack()
        Using oReader As New ReaderStandIn(7, 64)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            Dim iFrames As Integer = 0
            ' Counts only comEvOutput events, which are the frames the port sends.
            AddHandler oPort.OnMonitor, Sub(iType As GNetPlus.CommMonitorTypeConstants, iEvent As GNetPlus.CommMonitorEventConstants, ByRef b() As Byte) If iEvent = GNetPlus.CommMonitorEventConstants.comEvOutput Then iFrames += 1
            oPort.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorGNetPlus
            Assert.NotEqual(CShort(-1), oPort.Polling(0))
            ' Even with this 100-byte buffer, the frame counts below still follow the 64-byte
            ' package.
            oPort.GNetPlusBufferSize = 100

            Dim abData(299) As Byte
            For i As Integer = 0 To abData.Length - 1
                ' Each byte is i * 7 masked to 8 bits. For example, i = 40 gives 280 And &HFF =
                ' 24, so a chunk stored at the wrong offset would not compare equal.
                abData(i) = CByte((i * 7) And &HFF)
            Next
            ' Cleared here so the Polling frame above is not counted.
            iFrames = 0
            ' 300 bytes at 62 a frame need four full frames carrying 248 bytes and a fifth
            ' carrying the last 52.
            Assert.True(oPort.SetRegister(&H100, abData))
            Assert.Equal(5, iFrames) ' 62 data bytes a frame: 64 less the address
            Dim abRead(299) As Byte
            iFrames = 0
            ' Reads carry 64 data bytes a frame: four full frames give 256 bytes and a fifth gives
            ' the last 44.
            Assert.True(oPort.GetRegister(&H100, abRead))
            Assert.Equal(5, iFrames) ' 64 bytes a frame
            Assert.Equal(abData, abRead)

            ' Each typed overload must read back exactly the value it wrote, including negative
            ' and 64-bit values.
            Assert.True(oPort.SetRegister(&H10, &H12345678))
            Dim iValue As Integer
            Assert.True(oPort.GetRegister(&H10, iValue))
            Assert.Equal(&H12345678, iValue)
            Assert.True(oPort.SetRegister(&H20, CShort(-2)))
            Dim nValue As Short
            Assert.True(oPort.GetRegister(&H20, nValue))
            Assert.Equal(CShort(-2), nValue)
            Assert.True(oPort.SetRegister(&H30, &H1122334455667788L))
            Dim lValue As Long
            Assert.True(oPort.GetRegister(&H30, lValue))
            Assert.Equal(&H1122334455667788L, lValue)
            ' &H41 is written before &H40, so the later write could only change it if a Byte
            ' covered more than one register.
            Assert.True(oPort.SetRegister(&H41, CByte(&HCD)))
            Assert.True(oPort.SetRegister(&H40, CByte(&HAB)))
            Dim bValue As Byte
            Assert.True(oPort.GetRegister(&H40, bValue))
            Assert.Equal(CByte(&HAB), bValue)
            Assert.True(oPort.GetRegister(&H41, bValue)) ' a Byte writes one register alone
            Assert.Equal(CByte(&HCD), bValue)
            Assert.True(oPort.SetRegister(&H50, "reader"))
            Dim sValue As String = Nothing
            ' The length 6 matches "reader". A length of 0 below is refused with
            ' IDS_GNET_ERR_OUTOFSIZE.
            Assert.True(oPort.GetRegister(&H50, sValue, 6))
            Assert.Equal("reader", sValue)

            Assert.False(oPort.GetRegister(&H50, sValue, 0))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oPort.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub RecordsAreAddedReadErasedAndRecovered()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            ' Records can be strings or byte arrays, and each is read back in the type it was
            ' added with.
            Assert.True(oPort.AddRecord("first"))
            Assert.True(oPort.AddRecord(New Byte() {1, 2, 3}))
            Assert.Equal(2, oPort.GetRecordCount())
            ' A successful count leaves IDS_MF_ERR_OK as the error code.
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_OK, oPort.GNetErrorCode())
            Dim sRecord As String = Nothing
            Assert.True(oPort.GetFirstRecord(sRecord))
            Assert.Equal("first", sRecord)
            Dim abRecord() As Byte = Nothing
            Assert.True(oPort.GetNextRecord(abRecord))
            Assert.Equal(New Byte() {1, 2, 3}, abRecord)
            ' Once the last record has been read, GetNextRecord returns False.
            Assert.False(oPort.GetNextRecord())

            Assert.True(oPort.EraseRecords())
            Assert.Equal(0, oPort.GetRecordCount())
            ' RecoverRecords brings back both erased records, so EraseRecords does not destroy
            ' their contents.
            Assert.True(oPort.RecoverRecords())
            Assert.Equal(2, oPort.GetRecordCount())

            ' An empty record is refused with IDS_GNET_ERR_OUTOFSIZE.
            Assert.False(oPort.AddRecord(""))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oPort.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub ResetAndGoToISPAreAcknowledged()
        Using oReader As New ReaderStandIn(7)
            Dim oPort As GNetPlus = oReader.Open(Of GNetPlus)()
            ' Both commands pass as long as the reader acknowledges them.
            Assert.True(oPort.Reset())
            Assert.True(oPort.GoToISP())
        End Using
    End Sub
End Class
