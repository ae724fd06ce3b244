/*
 * Runs one card session on reader index 0. OpenCard fills the UID, ATQA and SAK buffers, block 4
 * is written and read back with key A, and block 5 is set up as a purse, decremented and read.
 * Each native call gets the first element of an array by reference and uses the bytes that follow
 * it in the same array.
 */
using System;
using System.Text;
using VELVEVO;

// Example: opens the card on reader 0, writes and reads back a block, and runs a purse.
static class Program
{
    static void Main()
    {
        const byte port = 0;
        byte[] uid = new byte[(int)OPENCARD_DEF.UID_LEN], atqa = new byte[3], sak = new byte[2];
        byte[] key = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };
        Console.WriteLine("OpenCard: " + RDINTnon.OpenCard(port, TURN_ON_OFF.TURN_ON, out uid[0], out atqa[0], out sak[0]));
        // The first UID byte holds the length, so printing starts at index 1; a length of 4 prints
        // uid[1] to uid[4].
        Console.WriteLine("UID: " + BitConverter.ToString(uid, 1, uid[0]));

        // The string has 16 ASCII characters, so the write supplies a full 16-byte block.
        byte[] data = Encoding.ASCII.GetBytes("Hello, reader 16"), read = new byte[(int)MIFARE_ONE_DEF.BLOCK_LEN];
        // TURN_OFF makes the call use the key passed here instead of the stored default key at
        // index 0.
        RDINTnon.WriteMifareOneBlock(port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 4, ref key[0], ref data[0]);
        Console.WriteLine("Read block 4: " + RDINTnon.ReadMifareOneBlock(port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 4, ref key[0], out read[0])
            + " \"" + Encoding.ASCII.GetString(read) + "\"");

        uint value = 500, amount = 120, balance;
        RDINTnon.PurseInit(port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 5, ref key[0], ref value);
        RDINTnon.PurseDec(port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 5, ref key[0], ref amount);
        RDINTnon.PurseRead(port, CARD_KEY_TYPE.CARD_KEY_A, TURN_ON_OFF.TURN_OFF, 0, 5, ref key[0], out balance);
        // The text is fixed, but balance is whatever the card reports; 500 minus 120 should give
        // 380.
        Console.WriteLine("Purse in block 5: 500 - 120 = " + balance);
        RDINTnon.CloseCard(port);
    }
}
