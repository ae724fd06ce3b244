namespace VELVEVO
{
    // 摘要: For TI (Texas Instrument) RFID card operation.
    public class TI
    {
        // 摘要: Get all TI cards's UID and DSFID (their serial number) and how mouch
        //     cards in magentic field.
        //
        // 参数:
        //   u8Afi:
        //     Desired Application Family Identifier (0x00=All Families,..., 0xFF=Only
        //     Family 0xFF.
        //
        //   u8MaskLen:
        //     Length of mask in bits, contains the number of bits of the mask value.
        //
        //   pu8Mask:
        //     Specifies the bit pattern(Mask) on which to compare, see param u8MaskLen.
        //
        //   pu8Dsfid:
        //     [Output parameter] All TI cards DSFID(Data Storage Format Indintificator)
        //     installed in magnetic field.
        //
        //   pu8Uid:
        //     [Output paramete] All TI cards UID,8 bytes less significant byte(LSB) is always
        //     first(The UID length is not included).
        [System.Runtime.InteropServices.DllImport("VELVEVO.dll", EntryPoint = "TI_ISO15693Inventory", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        public static extern VELVEVO_RESULT ISO15693Inventory(byte u8COMPort, byte u8Afi, byte u8MaskLen, [System.Runtime.InteropServices.In] ref byte pu8Mask, out byte pu8Dsfid, out byte pu8Uid);
        //
        // 参数:
        //   u8COMPort:
        //     Connectted PC's COM port.
        [System.Runtime.InteropServices.DllImport("VELVEVO.dll", EntryPoint = "TI_ISO15693StayQuiet", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        public static extern VELVEVO_RESULT ISO15693StayQuiet(byte u8COMPort);
        //
        // 参数:
        //   u8COMPort:
        //     Connectted PC's COM port.
        //
        //   u8BlockStart:
        //     Start block address.
        //
        //   u8BlockCount:
        //     How many blocks need to be read.
        //
        //   pu8Data:
        //     [Output parameter] The addess of memory for saving read data,memory size
        //     is u8BlockCount*4.
        [System.Runtime.InteropServices.DllImport("VELVEVO.dll", EntryPoint = "TI_ISO15693Read", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        public static extern VELVEVO_RESULT ISO15693Read(byte u8COMPort, byte u8BlockStart, byte u8BlockCount, out byte pu8Data);
        //
        // 参数:
        //   u8COMPort:
        //     Connectted PC's COM port.
        //
        //   u8Block:
        //     Designated block address.
        //
        //   pu8Data:
        //     [Input parameter] The writed data,length is 4 bytes.
        [System.Runtime.InteropServices.DllImport("VELVEVO.dll", EntryPoint = "TI_ISO15693Write", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        public static extern VELVEVO_RESULT ISO15693Write(byte u8COMPort, byte u8Block, [System.Runtime.InteropServices.In] ref byte pu8Data);
        //
        // 参数:
        //   u8COMPort:
        //     Connectted PC's COM port.
        //
        //   u8Block:
        //     Designated block address.
        [System.Runtime.InteropServices.DllImport("VELVEVO.dll", EntryPoint = "TI_ISO15693LockBlock", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        public static extern VELVEVO_RESULT ISO15693LockBlock(byte u8COMPort, byte u8Block);
        //
        // 参数:
        //   u8COMPort:
        //     Connectted PC's COM port.
        //
        //   pcu8CardPassword:
        //     Designated the TI card's PASSWORD for killing operation.
        [System.Runtime.InteropServices.DllImport("VELVEVO.dll", EntryPoint = "TI_ISO15693Kill", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        public static extern VELVEVO_RESULT ISO15693Kill(byte u8COMPort, [System.Runtime.InteropServices.In] ref byte pcu8CardPassword);
        //
        // 参数:
        //   u8COMPort:
        //     Connectted PC's COM port.
        //
        //   pcu8CardPassword:
        //     Designated the TI card's PASSWORD.
        //
        //   u8Block:
        //     Designated block address.
        //
        //   pcu8NewCardPassword:
        //     Designated the NEW PASSWORD.
        [System.Runtime.InteropServices.DllImport("VELVEVO.dll", EntryPoint = "TI_ISO15693WriteSingleBlockPwd", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        public static extern VELVEVO_RESULT ISO15693WriteSingleBlockPwd(byte u8COMPort, [System.Runtime.InteropServices.In] ref byte pcu8CardPassword, byte u8Block, [System.Runtime.InteropServices.In] ref byte pcu8NewCardPassword);
    }

    // 摘要: Definition of action on/off in specified area.
    [System.Flags]
    public enum ANTENNA_SELECT
    {
        ANTENNA_SELECT_POWER_LOW = 16,
        ANTENNA_SELECT_AUTO_POWER_LOW = 8,
        ANTENNA_SELECT_ON = 1,
        ANTENNA_SELECT_OFF = 0,
    }

    // 摘要: Definition of a four antenna adapter.
    [System.Flags]
    public enum ANTENNA_SWITCH
    {
        ANTENNA4 = 8,
        ANTENNA3 = 4,
        ANTENNA2 = 2,
        ANTENNA1 = 1,
        ANTENNA_CLOSE_ALL = 0,
    }

    // 摘要: The answer of ISO14443 Request(ATQA).
    [System.Flags]
    public enum ATQA
    {
        ATQA_ULTRA_LIGHT = 17408,
        ATQA_MIFAER_S70 = 512,
        ATQA_MIFAER_S50 = 1024,
    }

    // 摘要: Definition of open a MIFARE one card.For MIFARE One cards,VELVEVO SDK support
    //     KeyA and KeyB.
    [System.Flags]
    public enum CARD_KEY_TYPE
    {
        CARD_KEY_NONE_OR_FAIL = 3,
        // 摘要: Set KeyB for open.
        CARD_KEY_B = 1,
        // 摘要: Set KeyA for open.
        CARD_KEY_A = 0,
    }

    // 摘要: Definition of ICODE22/ICODE23 keypad.For ICODE22/ICODE23 cards,VELVEVO SDK
    //     support keypad 0xff and 0xAB.
    [System.Flags]
    public enum COMMON_KEY
    {
        COMMON_KEY_AB = 1,
        COMMON_KEY_FF = 0,
    }

    // 摘要: The option value for ChangeReaderComDefault function.
    [System.Flags]
    public enum COMMUCATION_DEF
    {
        R_WEI_KEYPAD = 16,
        R_BAUD_38400 = 12,
        R_BAUD_19200 = 8,
        R_BAUD_9600 = 4,
        R_BAUD_115200 = 0,
        R_WEI_EN = 2,
        R_WEI_34 = 1,
        R_WEI_26 = 0,
    }

    // 摘要: Definition of LED and Beep on/off.
    [System.Flags]
    public enum DEVICE_CONTROL
    {
        SOUND_FLASH = 128,
        SOUND_ON = 64,
        SOUND_OFF = 0,
        YELLOW_FLASH = 32,
        YELLOW_ON = 16,
        YELLOW_OFF = 0,
        GREEN_FLASH = 8,
        GREEN_ON = 4,
        GREEN_OFF = 0,
        RED_FLASH = 2,
        RED_ON = 1,
        RED_OFF = 0,
    }

    // 摘要: Structure of MAID with GMAID flag to a reader.
    [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 8)]
    public struct GMAID
    {
        public VELVEVO.MAID Aid;
        public ushort ui6Gid;
    }

    // 摘要: For ISO14443 typeb card token commands.
    [System.Flags]
    public enum ISO14443B_FIND_TYPE
    {
        FT_WUPB = 1,
        FT_REQB = 0,
    }

    // 摘要: For ISO15693 cards operation with SendDirectCommand function.
    [System.Flags]
    public enum ISO15693_DFE
    {
        ISO15693_SYSINF_LEN = 14,
        ISO15693_BLOCK_LEN = 4,
        ISO15693_BLOCK_SECRUTY_LEN = 1,
        ISO15693_MASK_LEN = 8,
        ISO15693_UID_LEN = 8,
    }

    // 摘要: The structure of a MAID(MIFARE Application dirctory).
    [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 8)]
    public struct MAID
    {
        public byte u8Code;
        public byte u8Cluster;
    }

    // 摘要: The value of MAID type.
    [System.Flags]
    public enum MAID_TYPE
    {
        MAID_TYPE_P = 1,
        MAID_TYPE_A = 0,
    }

    // 摘要: Definition of MIFARE One card lengths and key counts.
    [System.Flags]
    public enum MIFARE_ONE_DEF
    {
        KEY_S70_TOTAL = 24,
        KEY_S50_TOTAL = 16,
        KEY_TOTAL = 16,
        SECTOR_LEN = 64,
        BLOCK_LEN = 16,
        CARD_KEY_LEN = 6,
    }

    // 摘要: The value of GetModuleType function.
    [System.Flags]
    public enum MODULE_TYPE
    {
        MODULE_TYPE_RC632 = 3,
        MODULE_TYPE_HIDICLASS = 2,
        MODULE_TYPE_EMID = 1,
        MODULE_TYPE_HID125K = 0,
    }

    // 摘要: The lengths used when opening a card.
    [System.Flags]
    public enum OPENCARD_DEF
    {
        UID_END = 77,
        ATQA_LEN = 2,
        UID_LEN = 11,
    }

    internal delegate void PRINT_ERROR([System.Runtime.InteropServices.In] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)] string strErrStr);

    // 摘要: Reader's result enumeration list.
    [System.Flags]
    public enum VELVEVO_RESULT
    {
        LRSAMUNKNOWN = 237,
        LRRDNORESP = 240,
        LRERRSELREADER = 241,
        LRSECURE = 242,
        LRBOXNOKEYS = 243,
        LRBOXWRITE = 244,
        LRBOXREAD = 245,
        LRNOMAIDFILE = 246,
        LRBADRDACCESS = 247,
        LRBADAPPACCESS = 248,
        LRNOCRYPTBOX = 249,
        LRRDNOINIT = 255,
        LRBADCOMPORT = 254,
        LRRDLINKLOST = 253,
        LRAPPLICERR = 252,
        LRINUSE = 251,
        LRCRDNOTOPEN = 250,
        LRRDUNKNOWN = 239,
        LRCHANGEWROKTYPE = 238,
        LRCCRBUSY = 187,
        LRUNKNOWN = 128,
        LRNOTIMPL = 127,
        LRAPIREAD = 34,
        LRAPIWRITE = 33,
        LRNOKBDCHAR = 32,
        LRUNFORMAT = 30,
        LRKEYCARD = 29,
        LRAPPKEYLOAD = 28,
        LRMSTRKEYLOAD = 27,
        LRALREADCLOSED = 26,
        LRALREADOPEN = 25,
        LRDELETE = 24,
        LRCREATE = 23,
        LRFORMAT = 22,
        LRMANYCARD = 21,
        LRABORTED = 20,
        LRBADSIZE = 19,
        LRNOFILE = 18,
        LRNOTOPEN = 17,
        LRFIXED = 16,
        LRFIXERR = 15,
        LRMADERR = 14,
        LRPURSE = 13,
        LRRESTORE = 12,
        LRTRANSFER = 11,
        LRDECR = 10,
        LRINCR = 9,
        LRWRITE = 8,
        LRREAD = 7,
        LRACCESS = 6,
        LRPARAM = 5,
        LRCTYPE = 4,
        LRNOCARD = 3,
        LRLASTCARD = 2,
        LRSYSTEM = 1,
        LRSUCCESS = 0,
    }

    // 摘要: The value of ReaderInformationQuery function .
    [System.Flags]
    public enum READER_DEF
    {
        DEVICE_CLOSE_ALL = 0,
        FIRMWARE_VER_LEN = 4,
        READER_SERIAL_LEN = 8,
        KB_LEN = 8,
        PASSWD_LEN = 4,
    }

    // 摘要: Select ISO14443 Type A SAK.
    [System.Flags]
    public enum SAK
    {
        SAK_ISO14443_4 = 32,
        SAK_ISO14443_3 = 0,
    }

    // 摘要: The declare of reader enter security mode.
    [System.Flags]
    public enum SECUR_MODE
    {
        SECUR_MODE_READER_SEL_DES = 4,
        SECUR_MODE_READER_SEL_ROLLCODE = 3,
        SECUR_MODE_READER_SEL_NONE = 2,
        SECUR_MODE_DEFAULT = 1,
        SECUR_MODE_NONE = 0,
    }

    // 摘要: For SR176 cards operation.
    [System.Flags]
    public enum SR176_DEF
    {
        SR176_BLOCK_LEN = 2,
    }

    // 摘要: For SRIX4K cards operation.
    [System.Flags]
    public enum SRIX4K_DEF
    {
        SRIX4K_UID_LEN = 10,
        SRIX4K_RND_LEN = 8,
        SRIX4K_BLOCK_LEN = 4,
    }

    // 摘要: Declare the sub-function of reader options.
    [System.Flags]
    public enum TURN_ON_OFF
    {
        TURN_ON = 1,
        TURN_OFF = 0,
    }

    // 摘要: For MIFARE Ultra light cards Read and Write command.
    [System.Flags]
    public enum ULTRA_LIGHT
    {
        ULTRA_LIGHT_READ_LEN = 16,
        ULTRA_LIGHT_WRITE_LEN = 4,
    }

    // 摘要: The value of GetWorkingType function.
    [System.Flags]
    public enum WORKING_TYPE
    {
        WT_SR176_SRIX4K = 115,
        WT_ISO15693 = 49,
        WT_ISO14443_TypeB = 66,
        WT_ISO14443_TypeA = 65,
    }
}
