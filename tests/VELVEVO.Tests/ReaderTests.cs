/*
 * Tests reader information and controls, card opening and UID, Ultralight pages, the keypad and
 * ISO14443 resets and COS exchanges through RDINTnon on port 0. It checks result codes and
 * returned bytes. The assembly attribute below turns off parallel runs for the whole test
 * assembly, so tests in all three classes take turns at the shared reader state. Calls that report
 * only a length leave their data to be fetched afterwards with GetReturnData or
 * GetReturnDataArray, so the fetch must follow the call that produced it.
 */
using System;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace VELVEVO.Tests
{
    // Reader control, card opening, Ultralight, keypad and returned data through RDINTnon, on the
    // stand-in SDK library (one reader, port 0).
    public class ReaderTests
    {
        const byte Port = 0;

        [Fact]
        public void ReaderInfoAndControls()
        {
            // The serial is read as eight ASCII characters and the firmware version as four bytes;
            // the buffer lengths must match those sizes for the equality checks.
            byte[] serial = new byte[(int)READER_DEF.READER_SERIAL_LEN], firmware = new byte[(int)READER_DEF.FIRMWARE_VER_LEN];
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ReaderInfo(Port, out serial[0], out firmware[0]));
            Assert.Equal("VV000001", System.Text.Encoding.ASCII.GetString(serial));
            Assert.Equal(new byte[] { 2, 1, 0, 0x0A }, firmware);

            // DEVICE_CONTROL values combine with |, so one call can set several outputs.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.DeviceControl(Port, DEVICE_CONTROL.RED_ON | DEVICE_CONTROL.SOUND_ON));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.DeviceBlinkControl(Port, DEVICE_CONTROL.GREEN_FLASH, 0, 5, 0, 1));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.AntennaControl(Port, ANTENNA_SELECT.ANTENNA_SELECT_ON));
            // Values outside the defined range, such as 2 cast to ANTENNA_SELECT or 0x10 as an
            // antenna mask, are refused with LRPARAM.
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTnon.AntennaControl(Port, (ANTENNA_SELECT)2));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.AntennaAmount(Port, (byte)(ANTENNA_SWITCH.ANTENNA1 | ANTENNA_SWITCH.ANTENNA3)));
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTnon.AntennaAmount(Port, 0x10));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.WorkingType(Port, WORKING_TYPE.WT_ISO15693));
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTnon.WorkingType(Port, (WORKING_TYPE)0));
            MODULE_TYPE module;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ReadModuleType(Port, out module));
            Assert.Equal(MODULE_TYPE.MODULE_TYPE_RC632, module);

            // An environment variable set here stays for the rest of the process, so later tests
            // see it too; the test expects the first button check to report 0 and the next one 1.
            Environment.SetEnvironmentVariable("VELVEVO_BUTTON", "x");
            byte status;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ButtonCheck(Port, out status));
            Assert.Equal(0, status);
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ButtonCheck(Port, out status));
            Assert.Equal(1, status);
        }

        [Fact]
        public void OpenCardGivesTheUidAndCloseCardEndsIt()
        {
            byte[] uid = new byte[(int)OPENCARD_DEF.UID_LEN], atqa = new byte[3], sak = new byte[2];
            // Closing first makes the start state known whatever an earlier test left open, so
            // GetUID reports LRCRDNOTOPEN.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.CloseCard(Port));
            Assert.Equal(VELVEVO_RESULT.LRCRDNOTOPEN, RDINTnon.GetUID(Port, out uid[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.OpenCard(Port, TURN_ON_OFF.TURN_ON, out uid[0], out atqa[0], out sak[0]));
            // Each buffer opens with a count: the UID holds 4 then four bytes, the ATQA 2 then two
            // bytes, and the SAK 1 then one byte.
            Assert.Equal(new byte[] { 4, 0x4D, 0x3C, 0x2B, 0x1A }, new ArraySegment<byte>(uid, 0, 5));
            Assert.Equal(new byte[] { 2, 0x04, 0x00 }, atqa);
            Assert.Equal(new byte[] { 1, 0x08 }, sak);
            byte[] again = new byte[(int)OPENCARD_DEF.UID_LEN];
            // GetUID hands back the same bytes OpenCard wrote, count byte included.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.GetUID(Port, out again[0]));
            Assert.Equal(uid, again);

            byte length;
            // With only antenna 2 enabled, the automatic request reports seven bytes: the ATQA
            // with its count 2, then the four UID bytes without their count.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.AntennaAmount(Port, (byte)ANTENNA_SWITCH.ANTENNA2));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.MifareAutoRequest4Antennas(Port, out length));
            byte[] found = new byte[length];
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.GetReturnDataArray(Port, 0, 0, out found[0]));
            Assert.Equal(new byte[] { 2, 0x04, 0x00, 0x4D, 0x3C, 0x2B, 0x1A }, found);
        }

        [Fact]
        public void UltralightPagesReadBackWhatWasWritten()
        {
            byte[] uid = new byte[(int)OPENCARD_DEF.UID_LEN], atqa = new byte[3], sak = new byte[2];
            // OpenCard's result goes unchecked here, unlike in the other tests; only the page
            // calls are asserted.
            RDINTnon.OpenCard(Port, TURN_ON_OFF.TURN_OFF, out uid[0], out atqa[0], out sak[0]);
            byte[] page = { 0xDE, 0xAD, 0xBE, 0xEF };
            byte[] read = new byte[(int)ULTRA_LIGHT.ULTRA_LIGHT_READ_LEN];
            // The read buffer is ULTRA_LIGHT_READ_LEN long, and only its first four bytes, the
            // written page, are compared.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.WriteUltraLight(Port, 4, ref page[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ReadUltraLight(Port, 4, out read[0]));
            Assert.Equal(page, new ArraySegment<byte>(read, 0, 4));
            // Page 16 is outside the range ReadUltraLight accepts and gives LRPARAM.
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTnon.ReadUltraLight(Port, 16, out read[0]));
        }

        [Fact]
        public void KeypadGivesQueuedKeysThenNone()
        {
            byte[] kb = new byte[(int)READER_DEF.KB_LEN];
            // The test sets VELVEVO_KEYS to three keys and expects KbRead to return the count 3
            // and those characters, then LRNOKBDCHAR once they are used up.
            Environment.SetEnvironmentVariable("VELVEVO_KEYS", "12#");
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.KbStart(Port));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.KbRead(Port, out kb[0]));
            Assert.Equal(new byte[] { 3, (byte)'1', (byte)'2', (byte)'#' }, new ArraySegment<byte>(kb, 0, 4));
            Assert.Equal(VELVEVO_RESULT.LRNOKBDCHAR, RDINTnon.KbRead(Port, out kb[0]));
            // After KbStop the keypad counts as not open, so KbRead returns LRNOTOPEN instead of
            // LRNOKBDCHAR.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.KbStop(Port));
            Assert.Equal(VELVEVO_RESULT.LRNOTOPEN, RDINTnon.KbRead(Port, out kb[0]));
        }

        [Fact]
        public void Iso14443ResetsAndCosAnswersComeThroughReturnData()
        {
            byte length;
            // The reset reports a seven-byte answer; GetReturnData fetches a single byte by index,
            // here the last one, index 6.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO14443A4Reset(Port, out length));
            Assert.Equal(7, length);
            Assert.Equal(0x20, (int)RDINTnon.GetReturnData(Port, 6));

            byte[] select = { 0x00, 0xA4, 0x00, 0x00, 0x02, 0x3F, 0x00 };
            // The command goes in with its length, 7, and the reply length comes back in length;
            // reply is sized from it before GetReturnDataArray copies the four reply bytes.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO14443AB4COS(Port, ref select[0], (byte)select.Length, out length));
            byte[] reply = new byte[length];
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.GetReturnDataArray(Port, 0, 0, out reply[0]));
            Assert.Equal(new byte[] { 0x3F, 0x00, 0x90, 0x00 }, reply);

            // The type B reset reports twelve bytes; the test checks only the first, fetched by
            // index 0.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTnon.ISO14443B4Reset(Port, ISO14443B_FIND_TYPE.FT_REQB, 0, 0, out length));
            Assert.Equal(12, length);
            Assert.Equal(0x50, (int)RDINTnon.GetReturnData(Port, 0));
        }
    }
}
