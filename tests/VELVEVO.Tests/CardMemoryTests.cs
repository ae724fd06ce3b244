/*
 * Tests MIFARE One block, sector, key and purse calls and ST chip block calls through RDINTnon
 * against the reader on port 0, checking each result code with xUnit. Both MIFARE tests call
 * OpenCard first, because card state on the port carries over between tests and another test
 * closes the card. Each test runs its calls in a fixed order. Later steps depend on what earlier
 * ones wrote, locked or changed, so reordering them changes which result codes come back.
 */
using System;
using Xunit;

namespace VELVEVO.Tests
{
    // MIFARE One blocks, keys and purses; ST chips.
    public class CardMemoryTests
    {
        /// <summary>
        /// Reader port passed to every call in this class.
        /// </summary>
        const byte Port = 0;
        /// <summary>
        /// Six-byte key used for sector access until the trailer of sector 2 is rewritten; calls
        /// take it by ref to its first element.
        /// </summary>
        static readonly byte[] NewKey = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };

        /// <summary>
        /// Opens the card with TURN_ON and fails the test unless OpenCard returns LRSUCCESS; the
        /// UID, ATQA and SAK it writes are discarded.
        /// </summary>
        static void OpenCard()
        {
            // Each buffer goes in as a ref to its first byte, so it must be as long as what the
            // library writes; ATQA and SAK carry a leading count byte before their data.
            byte[] uid = new byte[(int)OPENCARD_DEF.UID_LEN], atqa = new byte[3], sak = new byte[2];
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.OpenCard(Port, TURN_ON_OFF.TURN_ON, out uid[0], out atqa[0], out sak[0]));
        }

        [Fact]
        public void BlocksSectorsAndKeyChange()
        {
            OpenCard();
            // Sixteen ASCII characters, exactly one block, so the read-back buffer can be compared
            // with it whole.
            byte[] data = System.Text.Encoding.ASCII.GetBytes("block nine data!");
            byte[] read = new byte[(int)MIFARE_ONE_DEF.BLOCK_LEN];
            byte[] sector = new byte[(int)MIFARE_ONE_DEF.SECTOR_LEN];
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.WriteMifareOneBlock(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 9, ref NewKey[0], ref data[0]));
            // Written with key A but read back with key B, both using NewKey; the test expects the
            // card to accept either.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ReadMifareOneBlock(Port, CARD_KEY_TYPE.CARD_KEY_B, TURN_ON_OFF.TURN_OFF, 0, 9, ref NewKey[0], out read[0]));
            Assert.Equal(data, read);
            // Block 9 is the second block of sector 2 (blocks 8 to 11, at four blocks a sector),
            // so its 16 bytes start at offset 16 of the sector read.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ReadMifareOneSector(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 2, ref NewKey[0], out sector[0]));
            Assert.Equal(data, new ArraySegment<byte>(sector, 16, 16));

            byte[] keyA = { 1, 2, 3, 4, 5, 6 };
            // New trailer for sector 2 whose first six bytes are keyA; from here the test expects
            // blocks in that sector to refuse NewKey.
            byte[] trailer = { 1, 2, 3, 4, 5, 6, 0xFF, 0x07, 0x80, 0x69, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.KeyChange(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 2, ref NewKey[0], ref trailer[0]));
            // Block 9 sits in sector 2, so after the trailer change NewKey gives LRACCESS and keyA
            // reads it.
            Assert.Equal(VELVEVO_RESULT.LRACCESS, RDINTnon.ReadMifareOneBlock(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 9, ref NewKey[0], out read[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ReadMifareOneBlock(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 9, ref keyA[0], out read[0]));
            // Stores keyA under index 3; the read below passes index 3 with TURN_ON and still
            // succeeds while handing over NewKey, refused above, so it relies on the stored key
            // rather than the one passed.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.WriteDefaultKey(Port, 3, ref keyA[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ReadMifareOneBlock(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_ON, 3, 9, ref NewKey[0], out read[0]));

            // Once the card is closed, block reads fail with LRCRDNOTOPEN even with the right key.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.CloseCard(Port));
            Assert.Equal(VELVEVO_RESULT.LRCRDNOTOPEN, RDINTnon.ReadMifareOneBlock(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 9, ref keyA[0], out read[0]));
        }

        [Fact]
        public void PurseCountsUpAndDownAndBacksUp()
        {
            OpenCard();
            // Worked values: 100 plus 50 minus 30 leaves 120; taking 500 from 120 is refused with
            // LRDECR, and the value stays at 120 for the reads below.
            uint value = 100, inc = 50, dec = 30, tooMuch = 500, read;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.PurseInit(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 20, ref NewKey[0], ref value));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.PurseInc(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 20, ref NewKey[0], ref inc));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.PurseDec(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 20, ref NewKey[0], ref dec));
            Assert.Equal(VELVEVO_RESULT.LRDECR, RDINTnon.PurseDec(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 20, ref NewKey[0], ref tooMuch));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.PurseRead(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 20, ref NewKey[0], out read));
            Assert.Equal(120u, read);
            // Copies the purse value from block 20 into block 21, so block 21 then reads as 120
            // too.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.PurseBackup(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 20, 21, ref NewKey[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.PurseRead(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 21, ref NewKey[0], out read));
            Assert.Equal(120u, read);
            // Block 22 was not set up as a purse here, so reading it as one gives LRPURSE; block
            // 23, the last block of sector 5 and so its trailer, gives LRPARAM instead.
            Assert.Equal(VELVEVO_RESULT.LRPURSE, RDINTnon.PurseRead(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 22, ref NewKey[0], out read));
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTnon.PurseRead(Port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 23, ref NewKey[0], out read));
        }

        [Fact]
        public void StChipsWriteReadAndLock()
        {
            // sr and srix must match the SR176 and SRIX4K block lengths for the whole-array
            // comparisons below to pass.
            byte[] id = new byte[4], sr = { 0xAB, 0xCD }, srRead = new byte[(int)SR176_DEF.SR176_BLOCK_LEN];
            byte[] srix = { 1, 2, 3, 4 }, srixRead = new byte[(int)SRIX4K_DEF.SRIX4K_BLOCK_LEN], uid = new byte[8];
            // After the ST card is deactivated, a block read gets LRNOCARD until STCardSelect
            // picks the card again and writes its ID into id.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.STCardIntoDeactive(Port));
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, RDINTnon.SR176ReadBlock(Port, 3, out srRead[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.STCardSelect(Port, out id[0]));

            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.SR176WriteBlock(Port, 3, ref sr[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.SR176ReadBlock(Port, 3, out srRead[0]));
            Assert.Equal(sr, srRead);
            // Once block 4 is locked, writing to it fails with LRWRITE.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.SR176LockBlock(Port, 4));
            Assert.Equal(VELVEVO_RESULT.LRWRITE, RDINTnon.SR176WriteBlock(Port, 4, ref sr[0]));

            // The SRIX4K calls begin by authenticating with the ID that STCardSelect returned.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.SRIX4KAuth(Port, ref id[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.SRIX4KWriteBlock(Port, 7, ref srix[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.SRIX4KReadBlock(Port, 7, out srixRead[0]));
            Assert.Equal(srix, srixRead);
            // Block 200 is outside the range the SRIX4K read accepts, so it gives LRPARAM.
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTnon.SRIX4KReadBlock(Port, 200, out srixRead[0]));
            // The UID comes back as eight bytes; the test checks only the last.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.SRIX4KReadUID(Port, out uid[0]));
            Assert.Equal(0xD0, uid[7]);
        }
    }
}
