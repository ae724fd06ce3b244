/*
 * Declares the managed side of a card reader's native library, VELVEVO.dll: every method is a
 * static extern P/Invoke stub with no managed body, so each call goes straight to the native
 * export named in its EntryPoint and hands back that export's VELVEVO_RESULT status. Every call
 * names the reader by a COM port number in its first argument. The methods form families that
 * differ in how a card area is addressed: by a MAID, by a MAID plus a sector, through a slot with
 * a GMAID, or, in the NS_ group, with key types and key bytes supplied by the caller. Block, key
 * and purse data cross the boundary as references to a single Byte or UInt32, so only the
 * block-count arguments tell the native side how much data is there.
 */
using System;
using System.Runtime.InteropServices;

namespace VELVEVO
{
    /// <summary>
    /// Has no fields or instance members; all behaviour lives in the static extern declarations.
    /// SetLastError = true on each one lets a caller read Marshal.GetLastWin32Error right after a
    /// call. ExactSpelling = true makes the runtime look up each EntryPoint exactly as written
    /// instead of also trying A or W suffixes, so the W in the string-taking entry names must stay.
    /// </summary>
    public class RDINTv2
    {
        //Private
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_OpenCardAndVer", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT OpenCardAndVer(Byte u8COMPort, out UInt32 pu32CardSerial, out UInt16 pu16Atqa);
        /// <summary>
        /// The password and command go out as null-terminated UTF-16 strings, which matches the W
        /// export and CharSet.Unicode. u32DelayMs is passed through as an unsigned millisecond
        /// count.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_EngineerModeW", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT EngineerMode(Byte u8COMPort, [In, MarshalAs(UnmanagedType.LPWStr)] String strPassword, [In, MarshalAs(UnmanagedType.LPWStr)] String strCMD, [Out, MarshalAs(UnmanagedType.LPWStr)] String strReciveData , UInt32 u32DelayMs);
        /// <summary>
        /// The argument order differs from ISO15693Cmd: u8WaitTime comes before the password here
        /// and after it there. A call cannot be copied between the two positionally without
        /// reordering.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_RC632CmdW", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT RC632Cmd(Byte u8COMPort, Byte u8WaitTime, [In, MarshalAs(UnmanagedType.LPWStr)] String strPassword, Byte u8CmdType, [In, MarshalAs(UnmanagedType.LPWStr)] String strCMD, [Out, MarshalAs(UnmanagedType.LPWStr)] String strReciveData);
        /// <summary>
        /// Takes no reply parameter, so the VELVEVO_RESULT status is the only thing returned.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ISO15693CmdW", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT ISO15693Cmd(Byte u8COMPort, [In, MarshalAs(UnmanagedType.LPWStr)] String strPassword, Byte u8WaitTime, [In, MarshalAs(UnmanagedType.LPWStr)] String strCMD);
        /// <summary>
        /// Returns the serial number and firmware through two separate string parameters marked
        /// [Out].
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReaderInfoW", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT ReaderInfo(Byte u8COMPort, [Out, MarshalAs(UnmanagedType.LPWStr)] String strSerialNum, [Out, MarshalAs(UnmanagedType.LPWStr)] String strFirmware);
        /// <summary>
        /// Has the same two MAID outputs as ReadCardDir, plus a slot number and a 16-bit u16Gid.
        /// Because the MAIDs are out parameters, their managed contents are not read before the
        /// call.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadCardDirInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT ReadCardDirInSAM(Byte u8COMPort, Byte u8SlotNo, out MAID pMadS50, out MAID pMadS70, UInt16 u16Gid);
        /// <summary>
        /// The InSAM file calls take a GMAID by [In] ref rather than a MAID. The struct goes by
        /// address and is treated as input only.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadCardFileInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT ReadCardFileInSAM(Byte u8COMPort, Byte u8SlotNo, [In] ref GMAID pGMaid, Byte u8StartBlk, Byte u8BlkNo, out Byte pu8BlkRead, out Byte pu8DataBlks);
        /// <summary>
        /// The argument order differs from the read form: the data reference comes before the block
        /// count. The written count comes back in pu8BlkWritten, separate from the requested
        /// u8BlkNo, so the two can be compared.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_WriteCardFileInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT WriteCardFileInSAM(Byte u8COMPort, Byte u8SlotNo, [In] ref GMAID pGMaid, Byte u8StartBlk, [In] ref Byte pu8DataBlks, Byte u8BlkNo, out Byte pu8BlkWritten);
        /// <summary>
        /// Takes no file identifier. The area is chosen only by slot, start block and block count.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadCardInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT ReadCardInSAM(Byte u8COMPort, Byte u8SlotNo, Byte u8StartBlk, Byte u8BlkNo, out Byte pu8BlkRead, out Byte pu8DataBlks);
        /// <summary>
        /// Like WriteCardInSAM's file counterpart, but without a GMAID. u8StartBlk and u8BlkNo are
        /// single bytes, so each is limited to 0–255.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_WriteCardInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT WriteCardInSAM(Byte u8COMPort, Byte u8SlotNo, Byte u8StartBlk, [In] ref Byte pu8DataBlks, Byte u8BlkNo, out Byte pu8BlkWritten);
        /// <summary>
        /// The amount is an unsigned UInt32 passed by address, so it cannot be negative. The
        /// direction is chosen only by which of the increment or decrement exports is called.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_IncrementPurseInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT IncrementPurseInSAM(Byte u8COMPort, Byte u8SlotNo, [In] ref GMAID pGMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Mirrors IncrementPurseInSAM with the same parameter list. Only the entry point differs,
        /// so swapping the two names reverses the effect.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DecrementPurseInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT DecrementPurseInSAM(Byte u8COMPort, Byte u8SlotNo, [In] ref GMAID pGMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// The purse value comes back through an out UInt32. The managed variable does not need to
        /// be set before the call.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadPurseInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT ReadPurseInSAM(Byte u8COMPort, Byte u8SlotNo, [In] ref GMAID pGMaid, Byte u8BlkNo, out UInt32 pu32Value);
        /// <summary>
        /// Takes a source block and a destination block within the purse area named by the GMAID,
        /// and returns no value besides the status.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_BackupPurseInSAM", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT BackupPurseInSAM(Byte u8COMPort, Byte u8SlotNo, [In] ref GMAID pGMaid, Byte u8SrcBlkNo, Byte u8DestBlkNo);
        //Extend Keyboard API
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_KbdSet", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT KbdSet(Byte u8COMPort, TURN_ON_OFF u8KbdStatus);
        /// <summary>
        /// The keypad text comes back through an [Out] LPWStr string. Its sibling KbdSet switches
        /// the keypad with a TURN_ON_OFF value.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_KbdGetStringW", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern VELVEVO_RESULT KbdGetString(Byte u8COMPort, [Out, MarshalAs(UnmanagedType.LPWStr)]String strKbd);
        //Extend External IO Control API
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_AntennaControl", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT AntennaControl(Byte u8COMPort, ANTENNA_SELECT u8Select);
        /// <summary>
        /// AntennaControl takes a single ANTENNA_SELECT value. This call instead takes an antenna
        /// number and a separate on/off flag.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_AntennaSelect", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT AntennaSelect(Byte u8COMPort, Byte u8AntennaNum, TURN_ON_OFF u1OnOff);
        /// <summary>
        /// The device is chosen through a DEVICE_CONTROL value passed as a map. The blink variant
        /// below takes the same map plus a duration.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DeviceControl", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DeviceControl(Byte u8COMPort, DEVICE_CONTROL u8DeviceMap);
        /// <summary>
        /// u8Duration is a Byte, so it ranges from 0 to 255. Its unit is decided by the native
        /// side.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DeviceBlinkControl", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DeviceBlinkControl(Byte u8COMPort, DEVICE_CONTROL u8DeviceMap, Byte u8Duration);
        
        /*Public API ---------------------*/
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_OpenCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT OpenCard(Byte u8COMPort, out UInt32 pu32CardSerial);
        /// <summary>
        /// Same as OpenCard, with an added TURN_ON_OFF flag. The card serial comes back through the
        /// same out UInt32 form.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_OpenCardReverse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT OpenCardReverse(Byte u8COMPort, out UInt32 pu32CardSerial, TURN_ON_OFF u1ReverseOn);
        /// <summary>
        /// Takes only the port, so it acts on whatever state the native library holds for that
        /// port.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_CloseCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT CloseCard(Byte u8COMPort);
        /// <summary>
        /// Fills two MAID structures. These are the same type that ReadCardFile, the purse calls
        /// and the ByMAID calls take by [In] ref.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadCardDir", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT ReadCardDir(Byte u8COMPort, out MAID pMadS50, out MAID pMadS70);
        /// <summary>
        /// The count actually read comes back in pu8BlkRead, separate from the requested u8BlkNo.
        /// Both block arguments are bytes, so each ranges from 0 to 255.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadCardFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT ReadCardFile(Byte u8COMPort, [In] ref MAID pMaid, Byte u8StartBlk, Byte u8BlkNo, out Byte pu8BlkRead, out Byte pu8DataBlks);
        /// <summary>
        /// pu8DataBlks is a single ref Byte, so the native side gets only an address. For several
        /// blocks, the data must be laid out contiguously from that byte, such as ref data[0] of a
        /// Byte array. u8BlkNo is the only size passed with it.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_WriteCardFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT WriteCardFile(Byte u8COMPort, [In] ref MAID pMaid, Byte u8StartBlk, [In] ref Byte pu8DataBlks, Byte u8BlkNo, out Byte pu8BlkWritten);
        /// <summary>
        /// Takes no MAID, so blocks are addressed by start block and count alone, with the same
        /// read-count output as ReadCardFile.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT ReadCard(Byte u8COMPort, Byte u8StartBlk, Byte u8BlkNo, out Byte pu8BlkRead, out Byte pu8DataBlks);
        /// <summary>
        /// Like WriteCardFile, but without a MAID. The data reference still carries no length of
        /// its own.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_WriteCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT WriteCard(Byte u8COMPort, Byte u8StartBlk, [In] ref Byte pu8DataBlks, Byte u8BlkNo, out Byte pu8BlkWritten);
        /// <summary>
        /// The amount is an unsigned UInt32 passed by reference and marked [In]. The native side
        /// receives its address and reads it as input.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_IncrementPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT IncrementPurse(Byte u8COMPort, [In] ref MAID pMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Has the same signature as IncrementPurse. Only the export name sets the direction of the
        /// change.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DecrementPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DecrementPurse(Byte u8COMPort, [In] ref MAID pMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// The purse identified by the MAID and block comes back through an out UInt32.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT ReadPurse(Byte u8COMPort, [In] ref MAID pMaid, Byte u8BlkNo, out UInt32 pu32Value);
        /// <summary>
        /// Takes source and destination block numbers for the purse named by the MAID.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_BackupPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT BackupPurse(Byte u8COMPort, [In] ref MAID pMaid, Byte u8srcBlkNo, Byte u8DestBlkNo);
        /// <summary>
        /// The only input besides the port is the COMMON_KEY type.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_FormatCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT FormatCard(Byte u8COMPort, COMMON_KEY u8CommonKeyType);
        /// <summary>
        /// The TURN_ON_OFF flag u1DeleteAllFile is passed along with the COMMON_KEY type in the
        /// same call.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_UnformatCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT UnformatCard(Byte u8COMPort, COMMON_KEY u8CommonKeyType, TURN_ON_OFF u1DeleteAllFile);
        /// <summary>
        /// pu8FileContact is a single ref Byte, so the native side reads from its address. u8BlkNo
        /// is the only count given.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_AddCardFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT AddCardFile(Byte u8COMPort, COMMON_KEY u8CommonKeyType, [In] ref MAID pMaid, Byte u8BlkNo, [In] ref Byte pu8FileContact);
        /// <summary>
        /// The purse's starting value goes by [In] ref UInt32, in the same way as the increment and
        /// decrement amounts.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_AddCardPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT AddCardPurse(Byte u8COMPort, COMMON_KEY u8CommonKeyType, [In] ref MAID pMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Identifies the file by MAID and uses the COMMON_KEY type. Unlike DeleteCardFileByMAID,
        /// it takes no sector.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DeleteCardFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DeleteCardFile(Byte u8COMPort, COMMON_KEY u8CommonKeyType, [In] ref MAID pMaid);
        /// <summary>
        /// Takes no MAID, only the port and the COMMON_KEY type.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DeleteAllFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DeleteAllFile(Byte u8COMPort, COMMON_KEY u8CommonKeyType);
        /// <summary>
        /// Has a parameter list identical to ReadCardFile. Only the entry point differs, so the
        /// compiler cannot catch a swap between the two.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadCardByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT ReadCardByMAID(Byte u8COMPort, [In] ref MAID pMaid, Byte u8StartBlk, Byte u8BlkNo, out Byte pu8BlkRead, out Byte pu8DataBlks);
        /// <summary>
        /// Matches WriteCardFile parameter for parameter. As there, the data reference is just an
        /// address, sized only by u8BlkNo.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_WriteCardByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT WriteCardByMAID(Byte u8COMPort, [In] ref MAID pMaid, Byte u8StartBlk, [In] ref Byte pu8DataBlks, Byte u8BlkNo, out Byte pu8BlkWritten);
        /// <summary>
        /// Has the same signature as IncrementPurse, with the amount passed by [In] ref UInt32.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_IncrementPurseByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT IncrementPurseByMAID(Byte u8COMPort, [In] ref MAID pMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Has the same signature as DecrementPurse. The direction is set only by the export name.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DecrementPurseByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DecrementPurseByMAID(Byte u8COMPort, [In] ref MAID pMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Has the same signature as ReadPurse. The value comes back through an out UInt32.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_ReadPurseByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT ReadPurseByMAID(Byte u8COMPort, [In] ref MAID pMaid, Byte u8BlkNo, out UInt32 pu32Value);
        /// <summary>
        /// Has the same signature as BackupPurse: a MAID plus source and destination block numbers.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_BackupPurseByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT BackupPurseByMAID(Byte u8COMPort, [In] ref MAID pMaid, Byte u8SrcBlkNo, Byte u8DestBlkNo);
        /// <summary>
        /// Differs from AddCardFile by a u8Sector argument placed between the MAID and the block
        /// count.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_AddCardFileByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT AddCardFileByMAID(Byte u8COMPort, COMMON_KEY u8CommonKeyType, [In] ref MAID pMaid, Byte u8Sector, Byte u8BlkNo, [In] ref Byte pu8FileContact);
        /// <summary>
        /// Differs from AddCardPurse by the same u8Sector argument, placed between the MAID and the
        /// block number.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_AddCardPurseByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT AddCardPurseByMAID(Byte u8COMPort, COMMON_KEY u8CommonKeyType, [In] ref MAID pMaid, Byte u8Sector, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Adds u8Sector after the MAID, unlike DeleteCardFile.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DeleteCardFileByMAID", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DeleteCardFileByMAID(Byte u8COMPort, COMMON_KEY u8CommonKeyType, [In] ref MAID pMaid, Byte u8Sector);
        /// <summary>
        /// The password goes as a null-terminated UTF-16 string to the W export.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_LoadKeyFileW", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT LoadKeyFile(Byte u8COMPort, [In, MarshalAs(UnmanagedType.LPWStr)] String strKeyCardPasswd);
        /// <summary>
        /// Takes only the port.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_DeleteKeyFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT DeleteKeyFile(Byte u8COMPort);
        /// <summary>
        /// Both the key type and the key bytes come from the caller. The key goes by the address of
        /// its first byte, with no length passed.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_ReadCardDir", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_ReadCardDir(Byte u8COMPort, CARD_KEY_TYPE u8MadKeyType, [In] ref Byte pu8MadKey, out MAID pMadS50, out MAID pMadS70);
        /// <summary>
        /// Takes two key pairs: u8MadKeyType with pu8MadKey, then u8KeyType with pu8Key. Neither
        /// key carries a length, and both are [In] references to a first byte.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_ReadCardFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_ReadCardFile(Byte u8COMPort, 
                                                                  CARD_KEY_TYPE u8MadKeyType, [In] ref Byte pu8MadKey, CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, 
                                                                  [In] ref MAID pMaid, Byte u8StartBlk, Byte u8BlkNo, out Byte pu8BlkRead, out Byte pu8DataBlks);
        /// <summary>
        /// Uses the same two key pairs as NS_ReadCardFile. The data buffer is likewise a bare
        /// address, sized only by u8BlkNo.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_WriteCardFile", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_WriteCardFile(Byte u8COMPort, 
                                                                  CARD_KEY_TYPE u8MadKeyType, [In] ref Byte pu8MadKey, CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, 
                                                                  [In] ref MAID pMaid, Byte u8StartBlk, [In] ref Byte pu8DataBlks, Byte u8BlkNo, out Byte pu8BlkWritten);
        /// <summary>
        /// Takes a single key pair and no MAID, so blocks are addressed directly by start block and
        /// count.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_ReadCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_ReadCard(Byte u8COMPort, 
                                                                  CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, Byte u8StartBlk, Byte u8BlkNo, out Byte pu8BlkRead, out Byte pu8DataBlks );
        /// <summary>
        /// Uses one key pair, like NS_ReadCard. The written count comes back separately in
        /// pu8BlkWritten.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_WriteCard", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_WriteCard(Byte u8COMPort, CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, Byte u8StartBlk, [In] ref Byte pu8DataBlks, Byte u8BlkNo, out Byte pu8BlkWritten);
        /// <summary>
        /// Uses both key pairs and passes the amount as an unsigned UInt32 by reference, so it
        /// cannot be negative.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_IncrementPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_IncrementPurse(Byte u8COMPort, 
                                                                  CARD_KEY_TYPE u8MadKeyType, [In] ref Byte pu8MadKey, CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, 
                                                                  [In] ref MAID pMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Has the same parameter list as NS_IncrementPurse. Only the export name decides the
        /// direction.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_DecrementPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_DecrementPurse(Byte u8COMPort, 
                                                                  CARD_KEY_TYPE u8MadKeyType, [In] ref Byte pu8MadKey, CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, 
                                                                  [In] ref MAID pMaid, Byte u8BlkNo, [In] ref UInt32 pu32Value);
        /// <summary>
        /// Uses both key pairs. The purse value comes back through an out UInt32.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_ReadPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_ReadPurse(Byte u8COMPort, 
                                                                  CARD_KEY_TYPE u8MadKeyType, [In] ref Byte pu8MadKey, CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, 
                                                                  [In] ref MAID pMaid, Byte u8BlkNo, out UInt32 pu32Value);
        /// <summary>
        /// Uses both key pairs plus source and destination block numbers, and returns only the
        /// status.
        /// </summary>
        [DllImport("VELVEVO.dll", EntryPoint = "RDINTv2_NS_BackupPurse", ExactSpelling = true, SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern VELVEVO_RESULT NS_BackupPurse(Byte u8COMPort, 
                                                                  CARD_KEY_TYPE u8MadKeyType, [In] ref Byte pu8MadKey, CARD_KEY_TYPE u8KeyType, [In] ref Byte pu8Key, 
                                                                  [In] ref MAID pMaid, Byte u8SrcBlkNo, Byte u8DestBlkNo);
        

    }
}
