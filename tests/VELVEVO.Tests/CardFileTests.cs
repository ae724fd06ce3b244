/*
 * Runs RDINTv2 against a card on port 0 and checks the VELVEVO_RESULT of every call, along with
 * the data, counts and purse values it returns. Four of the five tests first run
 * FormattedCardWithKeys. They then build on the card state left by earlier calls in the same test.
 * Block numbers given to the ByMAID calls sit inside the sector passed when that file or purse was
 * added, at four 16-byte blocks per sector as SECTOR_LEN and BLOCK_LEN imply. The NS_ calls take a
 * key type and a six-byte key on every call, and they are tested with the key file deleted.
 */
using System;
using System.Linq;
using Xunit;

namespace VELVEVO.Tests
{
    // RDINTv2's reader control and card opening, and card files and purses by MAID.
    public class CardFileTests
    {
        /// <summary>
        /// Every RDINTv2 call in these tests targets this one port number.
        /// </summary>
        const byte Port = 0;
        /// <summary>
        /// Six bytes, matching CARD_KEY_LEN; it is passed as ref Key[0], so the call receives the
        /// array from its first byte.
        /// </summary>
        static readonly byte[] Key = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };

        /// <summary>
        /// Order matters. FormatCard needs an open card, since ReaderControlAndOpenCard expects
        /// LRCRDNOTOPEN after CloseCard. The key file is loaded last so that later calls without
        /// explicit keys get past LRACCESS.
        /// </summary>
        static void FormattedCardWithKeys()
        {
            uint serial;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.OpenCard(Port, out serial));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.FormatCard(Port, COMMON_KEY.COMMON_KEY_FF));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.LoadKeyFile(Port, "0000"));
        }

        [Fact]
        public void ReaderControlAndOpenCard()
        {
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AntennaControl(Port, ANTENNA_SELECT.ANTENNA_SELECT_ON));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AntennaSelect(Port, 2, TURN_ON_OFF.TURN_ON));
            // Antenna number 2 is accepted, while 5 is expected to fail with LRPARAM.
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTv2.AntennaSelect(Port, 5, TURN_ON_OFF.TURN_ON));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DeviceControl(Port, DEVICE_CONTROL.GREEN_ON));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DeviceBlinkControl(Port, DEVICE_CONTROL.YELLOW_FLASH, 3));

            uint serial, reversed;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.OpenCard(Port, out serial));
            Assert.Equal(0x1A2B3C4Du, serial);
            // The reversed serial is the same four bytes in the opposite order: 0x1A2B3C4D becomes
            // 0x4D3C2B1A.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.OpenCardReverse(Port, out reversed, TURN_ON_OFF.TURN_ON));
            Assert.Equal(0x4D3C2B1Au, reversed);
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.CloseCard(Port));
            // After CloseCard, card operations are expected to report LRCRDNOTOPEN until the card
            // is opened again.
            Assert.Equal(VELVEVO_RESULT.LRCRDNOTOPEN, RDINTv2.FormatCard(Port, COMMON_KEY.COMMON_KEY_FF));
        }

        [Fact]
        public void FilesAreAddedFoundWrittenReadAndDeleted()
        {
            FormattedCardWithKeys();
            MAID maid = new MAID { u8Code = 0x01, u8Cluster = 0x48 }, s50, s70;
            // Bytes 0 to 31 fill two 16-byte blocks, which matches the block count 2 passed to
            // AddCardFile.
            byte[] content = Enumerable.Range(0, 32).Select(i => (byte)i).ToArray();
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AddCardFile(Port, COMMON_KEY.COMMON_KEY_FF, ref maid, 2, ref content[0]));
            // Adding the same MAID a second time is expected to fail with LRCREATE.
            Assert.Equal(VELVEVO_RESULT.LRCREATE, RDINTv2.AddCardFile(Port, COMMON_KEY.COMMON_KEY_FF, ref maid, 2, ref content[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadCardDir(Port, out s50, out s70));
            // The first file added after formatting is expected to appear as the s50 directory
            // entry.
            Assert.Equal(maid, s50);

            byte count;
            // read holds three 16-byte blocks (48 bytes). Only its first 32 bytes are compared,
            // because the file was created from 32 bytes of content.
            byte[] read = new byte[48], data = Enumerable.Repeat((byte)0x5A, 16).ToArray();
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadCardFile(Port, ref maid, 0, 3, out count, out read[0]));
            Assert.Equal(3, count); // the file's sector has three data blocks
            Assert.Equal(content, read.Take(32));
            // File-relative block 1 is written here and read back below through ReadCardByMAID at
            // block 5, so the test expects that mapping for this file.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.WriteCardFile(Port, ref maid, 1, ref data[0], 1, out count));
            Assert.Equal(1, count);
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadCardByMAID(Port, ref maid, 5, 1, out count, out read[0]));
            Assert.Equal(data, read.Take(16));

            MAID other = new MAID { u8Code = 0x02, u8Cluster = 0x48 };
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AddCardFileByMAID(Port, COMMON_KEY.COMMON_KEY_FF, ref other, 11, 1, ref data[0]));
            // Block 45 lies in sector 11 (blocks 44 to 47), the sector given to AddCardFileByMAID
            // above. ReadCard then reads the same block with no MAID.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.WriteCardByMAID(Port, ref other, 45, ref content[0], 1, out count));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadCard(Port, 45, 1, out count, out read[0]));
            Assert.Equal(content.Take(16), read.Take(16));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.WriteCard(Port, 46, ref data[0], 1, out count));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DeleteCardFileByMAID(Port, COMMON_KEY.COMMON_KEY_FF, ref other, 11));

            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DeleteCardFile(Port, COMMON_KEY.COMMON_KEY_FF, ref maid));
            // Once deleted, the file is reported as LRNOFILE.
            Assert.Equal(VELVEVO_RESULT.LRNOFILE, RDINTv2.ReadCardFile(Port, ref maid, 0, 1, out count, out read[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AddCardFile(Port, COMMON_KEY.COMMON_KEY_FF, ref maid, 1, ref content[0]));
            // DeleteAllFile removes the re-added file as well, without being given its MAID.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DeleteAllFile(Port, COMMON_KEY.COMMON_KEY_FF));
            Assert.Equal(VELVEVO_RESULT.LRNOFILE, RDINTv2.ReadCardFile(Port, ref maid, 0, 1, out count, out read[0]));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.UnformatCard(Port, COMMON_KEY.COMMON_KEY_FF, TURN_ON_OFF.TURN_ON));
            // After UnformatCard, the directory read is expected to report LRUNFORMAT.
            Assert.Equal(VELVEVO_RESULT.LRUNFORMAT, RDINTv2.ReadCardDir(Port, out s50, out s70));
        }

        [Fact]
        public void PursesCountUpDownAndBackUp()
        {
            FormattedCardWithKeys();
            MAID maid = new MAID { u8Code = 0x10, u8Cluster = 0x49 };
            // Expected arithmetic: 200 + 25 - 75 = 150 in block 0, and BackupPurse copies that 150
            // into block 1.
            uint start = 200, inc = 25, dec = 75, tooMuch = 1000, value;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AddCardPurse(Port, COMMON_KEY.COMMON_KEY_FF, ref maid, 0, ref start));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.IncrementPurse(Port, ref maid, 0, ref inc));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DecrementPurse(Port, ref maid, 0, ref dec));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadPurse(Port, ref maid, 0, out value));
            Assert.Equal(150u, value);
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.BackupPurse(Port, ref maid, 0, 1));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadPurse(Port, ref maid, 1, out value));
            Assert.Equal(150u, value);

            MAID byMaid = new MAID { u8Code = 0x11, u8Cluster = 0x49 };
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AddCardPurseByMAID(Port, COMMON_KEY.COMMON_KEY_FF, ref byMaid, 12, 1, ref start));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.IncrementPurseByMAID(Port, ref byMaid, 49, ref inc));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DecrementPurseByMAID(Port, ref byMaid, 49, ref inc));
            // Taking 1000 from a value of 200 is expected to fail with LRDECR and leave the value
            // unchanged, so the backup below still holds 200 + 25 - 25 = 200.
            Assert.Equal(VELVEVO_RESULT.LRDECR, RDINTv2.DecrementPurseByMAID(Port, ref byMaid, 49, ref tooMuch));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.BackupPurseByMAID(Port, ref byMaid, 49, 50));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadPurseByMAID(Port, ref byMaid, 50, out value));
            Assert.Equal(200u, value);
            // Block 53 is outside sector 12 (blocks 48 to 51), so the read is rejected with
            // LRPARAM.
            Assert.Equal(VELVEVO_RESULT.LRPARAM, RDINTv2.ReadPurseByMAID(Port, ref byMaid, 53, out value));
        }

        [Fact]
        public void KeyFileMustBeLoadedForCallsThatNeedTheCardKeys()
        {
            FormattedCardWithKeys();
            byte count;
            byte[] read = new byte[16];
            // With the key file deleted, key-dependent calls fail with LRACCESS, and LoadKeyFile
            // accepts only the same string used in FormattedCardWithKeys.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DeleteKeyFile(Port));
            Assert.Equal(VELVEVO_RESULT.LRACCESS, RDINTv2.ReadCard(Port, 4, 1, out count, out read[0]));
            Assert.Equal(VELVEVO_RESULT.LRACCESS, RDINTv2.LoadKeyFile(Port, "1234"));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.LoadKeyFile(Port, "0000"));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.ReadCard(Port, 4, 1, out count, out read[0]));
            Assert.Equal(1, count);
        }

        [Fact]
        public void ExplicitKeyFormsCheckTheKeysGiven()
        {
            FormattedCardWithKeys();
            // The key file is deleted so that the NS_ calls below must work from the keys they are
            // given. AddCardPurse is still expected to succeed after the deletion.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.DeleteKeyFile(Port));
            byte[] wrong = { 1, 2, 3, 4, 5, 6 }, data = Enumerable.Repeat((byte)0x33, 16).ToArray(), read = new byte[16];
            MAID maid = new MAID { u8Code = 0x20, u8Cluster = 0x4A }, s50, s70;
            uint start = 10, amount = 4, value;
            byte count;
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.AddCardPurse(Port, COMMON_KEY.COMMON_KEY_FF, ref maid, 1, ref start));

            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_ReadCardDir(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], out s50, out s70));
            Assert.Equal(VELVEVO_RESULT.LRACCESS, RDINTv2.NS_ReadCardDir(Port, CARD_KEY_TYPE.CARD_KEY_A, ref wrong[0], out s50, out s70));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_WriteCardFile(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_B, ref Key[0], ref maid, 0, ref data[0], 1, out count));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_ReadCardFile(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_B, ref Key[0], ref maid, 0, 1, out count, out read[0]));
            Assert.Equal(data, read);
            // A wrong second key alone is enough to get LRACCESS, so each key of the pair is
            // checked.
            Assert.Equal(VELVEVO_RESULT.LRACCESS, RDINTv2.NS_ReadCardFile(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_B, ref wrong[0], ref maid, 0, 1, out count, out read[0]));

            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_IncrementPurse(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], ref maid, 1, ref amount));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_DecrementPurse(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], ref maid, 1, ref amount));
            // Expected arithmetic: 10 + 4 - 4 + 4 = 14 in block 1, which NS_BackupPurse copies
            // into block 2.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_IncrementPurse(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], ref maid, 1, ref amount));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_BackupPurse(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], ref maid, 1, 2));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_ReadPurse(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], ref maid, 2, out value));
            Assert.Equal(14u, value);
            // A wrong first key is rejected as well, even when the second key is right.
            Assert.Equal(VELVEVO_RESULT.LRACCESS, RDINTv2.NS_ReadPurse(Port, CARD_KEY_TYPE.CARD_KEY_A, ref wrong[0], CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], ref maid, 2, out value));

            // Block 53 is addressed directly rather than through a MAID, so only one key type and
            // key are given.
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_WriteCard(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], 53, ref data[0], 1, out count));
            Assert.Equal(VELVEVO_RESULT.LRSUCCESS, RDINTv2.NS_ReadCard(Port, CARD_KEY_TYPE.CARD_KEY_A, ref Key[0], 53, 1, out count, out read[0]));
            Assert.Equal(data, read);
            Assert.Equal(VELVEVO_RESULT.LRACCESS, RDINTv2.NS_ReadCard(Port, CARD_KEY_TYPE.CARD_KEY_A, ref wrong[0], 53, 1, out count, out read[0]));
        }
    }
}
