Imports Xunit
Imports KeyType = CYTEREN.NCF.MifareReader.bKeyTypeConstants
Imports Opt = CYTEREN.NCF.MifareReader.bMifareOptConstants

' MifareReader on the reader stand-in's MIFARE Classic 1K card (serial 1A2B3C4D).
Public Class MifareTests
    ''' <summary>
    ''' This is the serial that mfAnticollision returns and mfSelectCard accepts for the one card on
    ''' the reader.
    ''' </summary>
    Private Const SERIAL As Integer = &H1A2B3C4D
    ''' <summary>
    ''' The key is written with spaces, and mfAuthenticate also accepts the same twelve digits
    ''' without spaces.
    ''' </summary>
    Private Const NEW_KEY As String = "FF FF FF FF FF FF"

    ''' <summary>
    ''' Runs request, anticollision and select in that order and passes the anticollision serial to
    ''' the select. It fails the test if the card is not a 1K or if the select returns 0.
    ''' </summary>
    Private Shared Function SelectedCard(ByVal oReader As ReaderStandIn) As MifareReader
        Dim oCard As MifareReader = oReader.Open(Of MifareReader)()
        Assert.Equal(MifareReader.iCardTypeConstants.MIFARE_1K, CType(oCard.mfRequest(), MifareReader.iCardTypeConstants))
        Assert.NotEqual(CShort(0), oCard.mfSelectCard(oCard.mfAnticollision()))
        Return oCard
    End Function

    <Fact>
    Public Sub RequestAnticollisionSelectAndHalt()
        Using oReader As New ReaderStandIn(7)
            Dim oCard As MifareReader = oReader.Open(Of MifareReader)()
            ' &H400 is the MIFARE_1K class code, as SelectedCard's check against
            ' iCardTypeConstants also shows.
            Assert.Equal(CShort(&H400), oCard.mfRequest())
            Assert.Equal(MifareReader.iCardTypeConstants.MIFARE_1K, oCard.mfCurrentClass)
            Assert.Equal("MIFARE 1K", oCard.mfCurrentClassStr)
            Assert.Equal(SERIAL, oCard.mfAnticollision())
            Assert.Equal(SERIAL, oCard.mfAnticollision2())
            Assert.NotEqual(CShort(0), oCard.mfSelectCard(SERIAL))
            ' A serial that is not on the field gives 0 from both select calls.
            Assert.Equal(CShort(0), oCard.mfSelectCard(&H11111111))
            Assert.NotEqual(CShort(0), oCard.mfSelectCardEx(SERIAL))
            Assert.Equal(CShort(0), oCard.mfSelectCardEx(&H11111111))

            Assert.True(oCard.mfHalt())
            ' After mfHalt the card ignores mfRequest, which returns 0 and sets the class text to
            ' "Unknow". mfRequestAll still reaches the halted card.
            Assert.Equal(CShort(0), oCard.mfRequest())
            Assert.Equal("Unknow", oCard.mfCurrentClassStr)
            Assert.Equal(CShort(&H400), oCard.mfRequestAll())

            Assert.Equal(SERIAL, oCard.mfRequestEx(0))
            Assert.Equal(0, oCard.mfRequestEx(1))
            Assert.Equal(SERIAL, oCard.mfRequestAllEx(0))
            Assert.Equal(0, oCard.mfRequestAllEx(1))
        End Using
    End Sub

    <Fact>
    Public Sub AuthenticateWithInlineAndStoredKeys()
        Using oReader As New ReaderStandIn(7)
            Dim oCard As MifareReader = SelectedCard(oReader)
            Assert.True(oCard.mfAuthenticate(1, KeyType.KEY_A, NEW_KEY))
            ' Sector 2 does not take this key, so authentication fails with IDS_MF_ERR_AUTH.
            Assert.False(oCard.mfAuthenticate(2, KeyType.KEY_A, "A0A1A2A3A4A5"))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_AUTH, oCard.GNetErrorCode())

            ' A key that is not twelve hex digits goes the stored-key way.
            Assert.False(oCard.mfAuthenticate(3, KeyType.KEY_B, "FFFF"))
            ' No key is stored yet for sector 3, key B, so the error is IDS_MF_ERR_KEY rather than
            ' IDS_MF_ERR_AUTH.
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_KEY, oCard.GNetErrorCode())
            Assert.True(oCard.mfSaveKey(3, KeyType.KEY_B, NEW_KEY))
            ' Once mfSaveKey has stored the key, both the short key text and the overload with no
            ' key use the stored key.
            Assert.True(oCard.mfAuthenticate(3, KeyType.KEY_B, "FFFF"))
            Assert.True(oCard.mfAuthenticate(3, KeyType.KEY_B))
        End Using
    End Sub

    <Fact>
    Public Sub WrittenBlocksReadBackInTheAuthenticatedSectorOnly()
        Using oReader As New ReaderStandIn(7)
            Dim oCard As MifareReader = SelectedCard(oReader)
            ' Exactly 16 ASCII bytes, which is one block.
            Dim abData() As Byte = System.Text.Encoding.ASCII.GetBytes("sixteen bytes ok")
            ' Block 5 lies in sector 1 (blocks 4 to 7 on a 1K card), the sector this key opens.
            Assert.True(oCard.mfWriteEx(1, KeyType.KEY_A, NEW_KEY, 5, abData))
            Dim abRead() As Byte = Nothing
            Assert.True(oCard.mfReadEx(1, KeyType.KEY_A, NEW_KEY, 5, abRead))
            Assert.Equal(abData, abRead)

            ' Block 8 belongs to sector 2, which was never authenticated, so the read fails with
            ' IDS_MF_ERR_NOAUTH.
            Assert.False(oCard.mfRead(8, abRead))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_NOAUTH, oCard.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub ValueBlocksCountUpDownTransferAndRestore()
        Using oReader As New ReaderStandIn(7)
            Dim oCard As MifareReader = SelectedCard(oReader)
            Dim iValue As Integer
            Dim abBlock() As Byte = Nothing
            Assert.True(oCard.mfAuthenticate(1, KeyType.KEY_A, NEW_KEY))
            ' Plain data in block 5 is not in value-block form, so IsValueBlock and mfGetValue
            ' both return False.
            Assert.True(oCard.mfWrite(5, System.Text.Encoding.ASCII.GetBytes("plain data block")))
            Assert.True(oCard.mfRead(5, abBlock))
            Assert.False(oCard.IsValueBlock(abBlock))
            Assert.False(oCard.mfGetValue(5, iValue))

            ' 100 + 20 - 50 = 70. An increment by a negative amount subtracts, and mfValueOpt
            ' writes the result back to block 4.
            Assert.True(oCard.mfSetValue(4, 100))
            Assert.True(oCard.mfValueOpt(4, Opt.MIFARE_OPT_INC, 20))
            Assert.True(oCard.mfValueOpt(4, Opt.MIFARE_OPT_INC, -50))
            Assert.True(oCard.mfGetValue(4, iValue))
            Assert.Equal(70, iValue)
            abBlock = Nothing
            ' IsValueBlock parses the raw 16 bytes to the same 70 that mfGetValue reports.
            Assert.True(oCard.mfRead(4, abBlock))
            Assert.True(oCard.IsValueBlock(abBlock, iValue))
            Assert.Equal(70, iValue)

            ' mfValueOptEx leaves 70 - 10 = 60 for mfTransfer to store in block 6. Block 4 keeps
            ' 70, which mfRestore and mfTransfer then copy into block 5.
            Assert.True(oCard.mfValueOptEx(4, Opt.MIFARE_OPT_DEC, 10))
            Assert.True(oCard.mfTransfer(6))
            Assert.True(oCard.mfGetValue(6, iValue))
            Assert.Equal(60, iValue)
            Assert.True(oCard.mfRestore(4))
            Assert.True(oCard.mfTransfer(5))
            Assert.True(oCard.mfGetValue(5, iValue))
            Assert.Equal(70, iValue)
        End Using
    End Sub

    <Fact>
    Public Sub AccessConditionsAndNewKeysApplyToTheSector()
        Using oReader As New ReaderStandIn(7)
            Dim oCard As MifareReader = SelectedCard(oReader)
            ' Holds four small condition values and a fifth byte, all filled by reference by
            ' mfGetAccessCondition.
            Dim abCB(4) As Byte
            Assert.True(oCard.mfAuthenticate(2, KeyType.KEY_A, NEW_KEY))
            Assert.True(oCard.mfGetAccessCondition(abCB(0), abCB(1), abCB(2), abCB(3), abCB(4)))
            Assert.Equal(New Byte() {0, 0, 0, 1, &H69}, abCB)

            ' Without the optional last argument the fifth byte stays &H69. Passing &H42 below
            ' replaces it.
            Assert.True(oCard.mfAccessCondition("A0A1A2A3A4A5", "B0B1B2B3B4B5", 4, 0, 2, 3))
            Assert.True(oCard.mfGetAccessCondition(abCB(0), abCB(1), abCB(2), abCB(3), abCB(4)))
            Assert.Equal(New Byte() {4, 0, 2, 3, &H69}, abCB)
            Assert.True(oCard.mfAccessCondition("A0A1A2A3A4A5", "B0B1B2B3B4B5", 0, 1, 0, 1, &H42))
            Assert.True(oCard.mfGetAccessCondition(abCB(0), abCB(1), abCB(2), abCB(3), abCB(4)))
            Assert.Equal(New Byte() {0, 1, 0, 1, &H42}, abCB)

            ' The trailer now holds the new keys, so the old key fails, while the new key A
            ' (written with spaces) and key B succeed.
            Assert.False(oCard.mfAuthenticate(2, KeyType.KEY_A, NEW_KEY))
            Assert.True(oCard.mfAuthenticate(2, KeyType.KEY_A, "A0 A1 A2 A3 A4 A5"))
            Assert.True(oCard.mfAuthenticate(2, KeyType.KEY_B, "B0B1B2B3B4B5"))

            ' Counts every monitored frame, so a count of 0 shows the short key A was refused
            ' before anything reached the reader.
            Dim iSent As Integer = 0
            AddHandler oCard.OnMonitor, Sub(iType As GNetPlus.CommMonitorTypeConstants, iEvent As GNetPlus.CommMonitorEventConstants, ByRef b() As Byte) iSent += 1
            oCard.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorGNetPlus
            Assert.False(oCard.mfAccessCondition("A0A1", "B0B1B2B3B4B5", 0, 0, 0, 1))
            Assert.Equal(0, iSent)
        End Using
    End Sub

    <Fact>
    Public Sub AutoModeReportsReaderEventsAndRFPowerHidesTheCard()
        Using oReader As New ReaderStandIn(7)
            Dim oCard As MifareReader = oReader.Open(Of MifareReader)()
            Dim oEvents As New List(Of MifareReader.iReaderEventConstants)
            Dim iOther As Integer = -1
            AddHandler oCard.OnReaderEvent, Sub(i) oEvents.Add(i)
            AddHandler oCard.OnGNetPlus, Sub(i) iOther = i

            ' The three reader controls raise OnReaderEvent in the order sent. Event 0x33 is not a
            ' reader event, so it raises OnGNetPlus instead, and the test waits for it, the last
            ' one sent, before checking the list.
            Assert.True(oCard.mfAutoMode(True))
            oReader.Control("remove")
            oReader.Control("insert")
            oReader.Control("key")
            oReader.Control("event 0x33")
            Assert.True(ReaderStandIn.WaitFor(oCard, Function() iOther = &H33))
            Assert.Equal(New MifareReader.iReaderEventConstants() { _
                MifareReader.iReaderEventConstants.READER_CARD_REMOVE, _
                MifareReader.iReaderEventConstants.READER_CARD_PRESENT, _
                MifareReader.iReaderEventConstants.READER_KEY_PRESS}, oEvents.ToArray())

            ' With the RF field off the card does not answer, so mfRequest returns 0 until the
            ' field is switched back on.
            Assert.True(oCard.mfRFPower(False))
            Assert.Equal(CShort(0), oCard.mfRequest())
            Assert.True(oCard.mfRFPower(True))
            Assert.Equal(CShort(&H400), oCard.mfRequest())
        End Using
    End Sub

    <Fact>
    Public Sub GetSectorFindsTheAIDInTheDirectory()
        Using oReader As New ReaderStandIn(7)
            Dim oCard As MifareReader = SelectedCard(oReader)
            ' Sector 0, block 1: two bytes of header, then two bytes a sector, low byte first.
            Dim abDirectory(15) As Byte
            ' Bytes 6 and 7 are the entry for sector 3, after sector 1 at bytes 2-3 and sector 2
            ' at bytes 4-5. Read low byte first, &H01 and &H48 give &H4801.
            abDirectory(6) = &H1
            abDirectory(7) = &H48
            Assert.True(oCard.mfWriteEx(0, KeyType.KEY_A, NEW_KEY, 1, abDirectory))
            Assert.Equal(3, oCard.mfGetSector(&H4801))
            ' An AID that is absent from the directory gives -1.
            Assert.Equal(-1, oCard.mfGetSector(&H1234))
        End Using
    End Sub
End Class
