/*
 * Tests ISO15693 tag calls through RDINTnon and TI against one tag on port 0. They cover
 * inventory, block reads and writes, locks, AFI and DSFID, quiet, select and ready states, and
 * multi-antenna inventory. Both tests act on the same tag, so its state passes from one to the
 * next. ByName fixes their order so the test whose last steps leave the tag unanswering runs
 * second. Inventory supplies the first test with the tag's bare eight-byte UID, which later calls
 * take by ref to its first byte.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;
using Xunit.Abstractions;
using Xunit.Sdk;

namespace VELVEVO.Tests
{
    // Runs a class's tests in the order of their names.
    public class ByName : ITestCaseOrderer
    {
        /// <summary>
        /// Sorts by method name with the default string comparison, so
        /// TagBlocksLocksAfiDsfidAndQuiet runs before TiFormsWorkTheSameTagBehindItsPassword: after
        /// the shared 'T', 'a' comes before 'i'.
        /// </summary>
        public IEnumerable<T> OrderTestCases<T>(IEnumerable<T> testCases) where T : ITestCase
            => testCases.OrderBy(t => t.TestMethod.Method.Name);
    }

    // The ISO15693 tag through RDINTnon and through the TI forms. The TI test
    // kills the one tag of the stand-in, so it runs last.
    [TestCaseOrderer("VELVEVO.Tests.ByName", "VELVEVO.Tests")]
    public class Iso15693Tests
    {
        /// <summary>
        /// Request-flag bytes passed first to the tag calls; the test expects a call with Addressed
        /// to reach only the tag whose UID it names.
        /// </summary>
        const byte Port = 0, General = 0x22, Addressed = 0x32;

        static byte[] Inventory()
        {
            // The UID buffer has nine bytes because the first holds a count, which the test
            // expects to be 8.
            byte[] mask = new byte[(int)ISO15693_DFE.ISO15693_MASK_LEN], uid = new byte[9];
            byte dsfid;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693Inventory(Port, 0x26, 0, 0, ref mask[0], out dsfid, out uid[0]));
            Assert.Equal(8, uid[0]);
            // Drops the count byte so callers get just the UID, ready to compare with other UID
            // buffers.
            return new ArraySegment<byte>(uid, 1, 8).ToArray();
        }

        [Fact]
        public void TagBlocksLocksAfiDsfidAndQuiet()
        {
            byte[] uid = Inventory(), other = new byte[8], data = { 9, 8, 7, 6 }, read = new byte[8], info = new byte[(int)ISO15693_DFE.ISO15693_SYSINF_LEN], security = new byte[2];
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693Write(Port, General, ref uid[0], 5, ref data[0]));
            // Reads two blocks from block 5 into eight bytes; only the first four, block 5, are
            // compared with what was written.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693Read(Port, Addressed, ref uid[0], 5, 2, out read[0]));
            Assert.Equal(data, new ArraySegment<byte>(read, 0, 4));
            // The addressed read with other gets LRNOCARD, as no tag answers to that UID.
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, RDINTnon.ISO15693Read(Port, Addressed, ref other[0], 5, 1, out read[0]));

            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693LockBlock(Port, General, ref uid[0], 6));
            Assert.Equal(VELVEVO_RESULT.LRWRITE, RDINTnon.ISO15693Write(Port, General, ref uid[0], 6, ref data[0]));
            // Security status for blocks 5 and 6, one byte each: block 5, unlocked, reads 0; block
            // 6, locked just above, reads 1.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693GetBlockSecurity(Port, General, ref uid[0], 5, 2, out security[0]));
            Assert.Equal(new byte[] { 0, 1 }, security);

            // AFI 0x07 and DSFID 0x09 are written before their locks; once the AFI is locked,
            // writing 0x08 fails with LRWRITE.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693WriteAfi(Port, General, ref uid[0], 0x07));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693WriteDsfid(Port, General, ref uid[0], 0x09));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693LockAfi(Port, General, ref uid[0]));
            Assert.Equal(VELVEVO_RESULT.LRWRITE, RDINTnon.ISO15693WriteAfi(Port, General, ref uid[0], 0x08));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693LockDsfid(Port, General, ref uid[0]));
            // The system information carries the UID at bytes 1 to 8, the DSFID at byte 9 and the
            // AFI at byte 10, so 0x09 and 0x07 come back from the writes above.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693GetSysInf(Port, General, ref uid[0], out info[0]));
            Assert.Equal(uid, new ArraySegment<byte>(info, 1, 8));
            Assert.Equal(0x09, info[9]);
            Assert.Equal(0x07, info[10]);

            // The AFI takes part only when the inventory's flag has the AFI bit 0x10.
            byte[] mask = new byte[8], found = new byte[9];
            byte dsfid;
            // Flag 0x26 lacks the 0x10 bit, so the 0xFF AFI is ignored and the tag answers; 0x36
            // is 0x26 with 0x10 set, so 0x08 is compared with the tag's 0x07 and nothing answers.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693Inventory(Port, 0x26, 0xFF, 0, ref mask[0], out dsfid, out found[0]));
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, RDINTnon.ISO15693Inventory(Port, 0x36, 0x08, 0, ref mask[0], out dsfid, out found[0]));

            // Once quiet, the tag drops out of this inventory; Select followed by Reset2Ready
            // brings it back, and the next inventory finds the same UID.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693StayQuiet(Port, 0x24, ref uid[0]));
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, RDINTnon.ISO15693Inventory(Port, 0x26, 0, 0, ref mask[0], out dsfid, out found[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693Select(Port, 0x25, ref uid[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693Reset2Ready(Port, 0x26, ref uid[0]));
            Assert.Equal(uid, Inventory());

            byte length;
            // With only antenna 4 enabled, the automatic inventory reports its result size in
            // length; GetReturnDataArray then copies that many bytes into seen: a count of 8
            // followed by the UID.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.AntennaAmount(Port, (byte)ANTENNA_SWITCH.ANTENNA4));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693AutoInventoryParam(Port, 0x26, 0xFF, 8, ref uid[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693AutoInventory4Antennas(Port, out length));
            byte[] seen = new byte[length];
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.GetReturnDataArray(Port, 0, 0, out seen[0]));
            Assert.Equal(8, seen[0]);
            Assert.Equal(uid, new ArraySegment<byte>(seen, 1, 8));
        }

        [Fact]
        public void TiFormsWorkTheSameTagBehindItsPassword()
        {
            // Unlike the RDINTnon inventory buffer, uid here has eight bytes with no count byte in
            // front.
            byte[] mask = new byte[8], uid = new byte[8], data = { 1, 3, 5, 7 }, read = new byte[4];
            // The test expects the tag to accept password and to refuse wrong, both for the
            // password-protected write and for Kill.
            byte[] password = new byte[(int)READER_DEF.PASSWD_LEN], wrong = { 1, 1, 1, 1 };
            byte dsfid;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693Inventory(Port, 0, 0, ref mask[0], out dsfid, out uid[0]));
            Assert.Equal(0xE0, uid[0]);
            // The TI calls here pass no UID; the test expects them to act on the one tag found
            // above.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693Write(Port, 12, ref data[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693Read(Port, 12, 1, out read[0]));
            Assert.Equal(data, read);
            // Locking block 13 makes the following write to it fail with LRWRITE.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693LockBlock(Port, 13));
            Assert.Equal(VELVEVO_RESULT.LRWRITE, TI.ISO15693Write(Port, 13, ref data[0]));

            byte[] pwdData = { 2, 4, 6, 8 };
            // The wrong password gets LRACCESS for the block 14 write; the right one succeeds and
            // the read-back shows pwdData.
            Assert.Equal(VELVEVO_RESULT.LRACCESS, TI.ISO15693WriteSingleBlockPwd(Port, ref wrong[0], 14, ref pwdData[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693WriteSingleBlockPwd(Port, ref password[0], 14, ref pwdData[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693Read(Port, 14, 1, out read[0]));
            Assert.Equal(pwdData, read);
            // A Kill with the wrong password is refused with LRACCESS, and the tag still answers
            // the calls that follow.
            Assert.Equal(VELVEVO_RESULT.LRACCESS, TI.ISO15693Kill(Port, ref wrong[0]));

            // Quiet hides the tag from the TI inventory; the RDINTnon Select with the UID found
            // earlier makes it reachable again for the last steps.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693StayQuiet(Port));
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, TI.ISO15693Inventory(Port, 0, 0, ref mask[0], out dsfid, out uid[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO15693Select(Port, 0x35, ref uid[0]));

            // After Kill with the right password, the read, the write and the inventory all get
            // LRNOCARD, which is why this test must run after the other one.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, TI.ISO15693Kill(Port, ref password[0]));
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, TI.ISO15693Read(Port, 12, 1, out read[0]));
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, TI.ISO15693Write(Port, 12, ref data[0]));
            Assert.Equal(VELVEVO_RESULT.LRNOCARD, TI.ISO15693Inventory(Port, 0, 0, ref mask[0], out dsfid, out uid[0]));
        }
    }
}
