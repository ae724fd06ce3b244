using System;
using System.Runtime.InteropServices;
using System.Diagnostics;

namespace VELVEVO
{
	/// <summary>
	/// VELVEVO Reader Control Class
	/// </summary>
	public class RDINTnon
	{

		#region VELVEVO.dll Extern Function


		/// <summary>
		/// Turns On Connection Key's Realtime Hardware Side Change Code function
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_GetControllerRollCode", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT GetControllerRollCode(byte u8COMPort);

		/// <summary>
		/// Set GRL Communication Device Commucation
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Type">USB, TS-232, TCP, WIFI</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SetCommucation", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT SetCommucation(byte u8COMPort, COMMUCATION_DEF u8Type);

		/// <summary>
		/// Sets Reader Module Serial Number (UID)
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8SerialNum">Reader Module Serial Number Array pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SetReaderSerialNum", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT SetReaderSerialNum(byte u8COMPort, [In]  ref byte pu8SerialNum);

		


		/// <summary>
		/// Sets New Reader Password
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8OldPasswd">Old Password Array pointer</param>
		/// <param name="pu8NewPasswd">new Password Array pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_PasswordSet", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT PasswordSet(byte u8COMPort, [In]  ref byte pu8OldPasswd, [In]  ref byte pu8NewPasswd);
		
		/// <summary>
		/// Sets App Access Code (MAX 20 characters)
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="strOldAccessCode">Old Access Code, if no need to change, set NULL</param>
		/// <param name="strNewAccessCode">New Access Code, MAX 20 characters, if set to NULL, connect to device without checks Acess Code</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_AccessCodeSetW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT AccessCodeSet(byte u8COMPort, [In, MarshalAs(UnmanagedType.LPWStr)] string strOldAccessCode, [In, MarshalAs(UnmanagedType.LPWStr)] string strNewAccessCode);

		/// <summary>
		/// Sets SAM Reset
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8SlotNo">SAM Slot No, SAM1 = 0x0A, SAM2 = 0x0B, ...</param>
		/// <param name="pu8Resp">Response Data Array pointer</param>
		/// <param name="pu16RespLen">Response Data Length pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SamReset", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT SamReset(byte u8COMPort, byte u8SlotNo, out byte pu8Resp, out ushort pu16RespLen);

		/// <summary>
		/// Sends SAM APDU Command
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8SlotNo">SAM Slot No, SAM1 = 0x0A, SAM2 = 0x0B, ...</param>
		/// <param name="pu8ApduData">SAM APDU Data Array Pointer</param>
		/// <param name="u16ApduLen">SAM APDU Data Length</param>
		/// <param name="pu8Resp">Response Data Array pointer, need free with VELVEVO_FreeReturnData</param>
		/// <param name="pu16RespLen">Response Data Length</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SamApdu", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT SamApdu(byte u8COMPort, byte u8SlotNo, [In] ref byte pu8ApduData, ushort u16ApduLen, out byte pu8Resp, out ushort pu16RespLen);

		/// <summary>
		///  Read Reader Module RC632 Register
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8RegSelect">RC632 Register No</param>
		/// <param name="pu8RegData">Register Data Pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_RC632RegRead", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT RC632RegRead(byte u8COMPort, byte u8RegSelect, out byte pu8RegData);

		/// <summary>
		/// Write Reader Module RC632 Register
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8RegSelect">RC632 Register No</param>
		/// <param name="u8RegData">Register Write Data</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_RC632RegWrite", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT RC632RegWrite(byte u8COMPort, byte u8RegSelect, byte u8RegData);


		/// <summary>
		/// Sends Mifare command to Card Directly
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8WaitTime">Waiting Response Data Timing (The unit is 500 L with Compare function of sectors)</param>
		/// <param name="u8CmdType">Mifare Command Type (ConstantVariable.h RC632_CMD_TYPE)</param>
		/// <param name="pcu8CMD">Mifare Command Data</param>
		/// <param name="u8CmdLen">Mifare Command Data Length</param>
		/// <param name="pu8Recv">Received Data Array Pointer, Reader will allocate memory and you need to call function GetReturnData to read the data</param>
		/// <param name="pu8RecvLen">Received Data Length</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_RC632Cmd", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT RC632Cmd(byte u8COMPort, byte u8WaitTime, byte u8CmdType, [In] ref byte pcu8CMD, byte u8CmdLen, out byte pu8Recv, out byte pu8RecvLen);

		/// <summary>
		/// Sends ISO15693 Command directly
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8WaitTime">Waiting Response Time (The unit is 500 L)</param>
		/// <param name="u8CmdLen">ISO15693 Command Data Length</param>
		/// <param name="pcu8CMD">ISO15693 Command Data Array</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693Cmd", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT ISO15693Cmd(byte u8COMPort, byte u8WaitTime, byte u8CmdLen, [In] ref byte pcu8CMD);

		/// <summary>
		///  Turns On/Off Connection Key's Realtime Side Change Code function
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1Enable">Turn On/Off</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_RollCodeEnable", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT RollCodeEnable(byte u8COMPort, TURN_ON_OFF u1Enable);

		/// <summary>
		/// Sends Command data to Reader
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pcu8SendCmd">Sends Command Data Array Pointer wiht Tail and Check byte</param>
		/// <param name="u8SendCmdLen">Sends Command Data length include 16bytes Tail bytes and 1 byte Check byte</param>
		/// <param name="pu8GRLCmd">Received Command Data Array Pointer back from Reader module wiht Tail and Check byte, need free with function VELVEVO_FreeReturnData</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_CmdDispatch", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT CmdDispatch(byte u8COMPort, [In] ref byte pcu8SendCmd, byte u8SendCmdLen, out byte pu8GRLCmd);


		/// <summary>
		/// Sets Reader Communication Time out value
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8TimeOut">Reader Communication Time out value (The default value is 0x03, unit is millisecond)</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ReaderRespTimeOut", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT ReaderRespTimeOut(byte u8COMPort, byte u8TimeOut);

		/// <summary>
		/// Debug funciton used in Engineer only
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8CMD">Send message array Pointer</param>
		/// <param name="pu8Recv">Received Message Array Pointer, need free with function VELVEVO_FreeReturnData</param>
		/// <param name="iDelayMs">Delay time millisecond</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_EngineerMode", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT EngineerMode(byte u8COMPort, [In] ref byte pu8CMD, out byte pu8Recv, uint iDelayMs);
		

		/// <summary>
		/// Sets Access code, need the same code as driver stored to successfully connect
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="strAccessCode">Access code, max 20 characters</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SetLibAccessCodeW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern VELVEVO_RESULT SetLibAccessCode(byte u8COMPort, [In, MarshalAs(UnmanagedType.LPWStr)] string strAccessCode);
		
		/// <summary>
		/// RFID Module control relay switch to control antenna
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Select">Antenna 0-7 select</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_AntennaControl", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT AntennaControl(byte u8COMPort, ANTENNA_SELECT u8Select);

		/// <summary>
		/// Sets Audio, LED devices Turn on/off
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Type">Device Select</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_DeviceControl", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT DeviceControl(byte u8COMPort, DEVICE_CONTROL u8Type);

		/// <summary>
		/// Controls Audio, LED devices Blink
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_DeviceBlinkControl", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT DeviceBlinkControl(byte u8COMPort, DEVICE_CONTROL u8Type, byte u8RedMs100, byte u8GreenMs100, byte u8YellowMs100, byte u8SoundMs100);

		/// <summary>
		/// Gets Reader Serial number and Firmware version
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8SerialNum">Receive Reader Module Serial Number Array pointer, after used free with FreeReturnData</param>
		/// <param name="pu8FirmwareVer">Receive Firmware version array pointer, after used free with FreeReturnData</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ReaderInfo", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ReaderInfo(byte u8COMPort, out byte pu8SerialNum, out byte pu8FirmwareVer);

		/// <summary>
		/// Open Radio Frequency Identification
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1AutoFind">Round Search card turn on or off, 1 = ON, 0 = OFF</param>
		/// <param name="pu8Uid">Received Card Uid Array Pointer needs to be allocated 10 bytes, first byte is Uid Length</param>
		/// <param name="pu8Atqa">Received Card Atqa Array Pointer needs to be allocated 3 bytes, first byte is Atqa Length</param>
		/// <param name="pu8Sak">Received Card Sak Array Pointer needs to be allocated 2 bytes, first byte is Sak Length</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_OpenCard", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT OpenCard(byte u8COMPort, TURN_ON_OFF u1AutoFind, out byte pu8Uid, out byte pu8Atqa, out byte pu8Sak);
		
		/// <summary>
		/// Closes Radio Frequency Identification
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_CloseCard", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT CloseCard(byte u8COMPort);

		/// <summary>
		/// Manually Reads Data form Mifare block
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Reads Method  key A = 0x00, Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Block">Mifare Read Block (SectorNum:0x00-0x0F, Let us know...)</param>
		/// <param name="pu8Key">Read key pointer of Mifare block</param>
		/// <param name="pu8Data">Read data pointer of Mifare block</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ReadMifareOneBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ReadMifareOneBlock(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Block, [In] ref byte pu8Key, out byte pu8Data);

		/// <summary>
		/// Manually Reads Data form Whole Mifare sector
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Reads Method  key A = 0x00, Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Sector">Mifare read sector (Range:0x00-0x0A Let us know...)</param>
		/// <param name="pu8Key">Read key pointer of mifare sector</param>
		/// <param name="pu8Data">Read data pointer of mifare sector</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ReadMifareOneSector", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ReadMifareOneSector(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Sector, [In] ref byte pu8Key, out byte pu8Data);

		/// <summary>
		/// Manually Writes Data to Mifare block
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Mifare Write Method  If (u1KeyType == A) Key A = 0x00 else Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Block">Mifare Write Block in</param>
		/// <param name="pu8Key">Write key pointer of Mifare block</param>
		/// <param name="pcu8Data">Write data pointer of Mifare block</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_WriteMifareOneBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT WriteMifareOneBlock(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Block, [In] ref byte pu8Key, [In] ref byte pcu8Data);

		/// <summary>
		/// Initializes the Mifare block value as storage value format
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Mifare Write Method  If (u1KeyType == A) Key A = 0x00 else Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Block">Mifare block that used to stores value data</param>
		/// <param name="pu8Key">Mifare operation Key pointer array, allocated 6 bytes</param>
		/// <param name="pu32WriteValue">Initialize Value Pointer, format: ValueHigh Value ValueLow ValueHigh ValueLow...</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_PurseInit", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT PurseInit(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Block, [In] ref byte pu8Key, [In] ref uint pu32WriteValue);

		/// <summary>
		/// Reads Mifare value  operation
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Mifare Write Method  If (u1KeyType == A) Key A = 0x00 else Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Block">Mifare block that used to stores value data</param>
		/// <param name="pu8Key">Mifare operation Key pointer array, allocated 6 bytes</param>
		/// <param name="pu32ReadValue">Mifare block Value</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_PurseRead", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT PurseRead(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Block, [In] ref byte pu8Key, out uint pu32ReadValue);

		/// <summary>
		/// Increases Mifare Operation
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Mifare Write Method  If (u1KeyType == A) Key A = 0x00 else Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Block">Mifare block that used to stores value data</param>
		/// <param name="pu8Key">Mifare operation Key array, allocated 6 bytes</param>
		/// <param name="pu32IncValue">Mifare Increase Value</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_PurseInc", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT PurseInc(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Block, [In] ref byte pu8Key, [In] ref uint pu32IncValue);

		/// <summary>
		/// Decreases Mifare Operation
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Mifare Write Method  If (u1KeyType == A) Key A = 0x00 else Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Block">Mifare block that used to stores value data</param>
		/// <param name="pu8Key">Mifare operation Key array, allocated 6 bytes</param>
		/// <param name="pu32DecValue">Mifare Decrease Value</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_PurseDec", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT PurseDec(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Block, [In] ref byte pu8Key, [In] ref uint pu32DecValue);

		/// <summary>
		/// Backups two Mifare Value blocks
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Mifare Write Method, Key A = 0x00, Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8SrcBlock">Mifare Backup Source Block</param>
		/// <param name="u8DestBlock">Mifare Backup Destination Block</param>
		/// <param name="pu8Key">Mifare operation key pointer array, allocated 6 bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_PurseBackup", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT PurseBackup(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8SrcBlock, byte u8DestBlock, [In] ref byte pu8Key);

		/// <summary>
		/// Changes Mifare block Key and Access condition
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1KeyType">Mifare Write Method, Key A = 0x00, Key B = 0x01</param>
		/// <param name="u1DefaultKey">Default Key, 1 = ON, 0 = OFF</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="u8Sector">Mifare operation Sector</param>
		/// <param name="pu8Key">Mifare operation key pointer array, allocated 6 bytes</param>
		/// <param name="pu8Data">Mifare Operation key and Access condition, 0-5 is Key A Value, 6-9 is Access Condition value, 10-15 is Key B Value</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_KeyChange", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT KeyChange(byte u8COMPort, CARD_KEY_TYPE u1KeyType, TURN_ON_OFF u1DefaultKey, byte u8DefaultKeyIndx, byte u8Sector, [In] ref byte pu8Key, [In] ref byte pu8Data);

		/// <summary>
		/// Default Mifare products keys write to Reader module
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8DefaultKeyIndx">Default Key Index from 0 - 15, key store in reader module system E2PROM</param>
		/// <param name="pu8DefaultKey">Default Key pointer, Products Key Value</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_WriteDefaultKey", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT WriteDefaultKey(byte u8COMPort, byte u8DefaultKeyIndx, [In] ref byte pu8DefaultKey);

		/// <summary>
		/// Manually Reads Mifare UltraLight Data
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Block">Mifare UltraLight Card Read Block (Range:0-63 Let us know...)</param>
		/// <param name="pu8Data">Read Mifare UltraLight Card Data Pointer, 16 bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ReadUltraLight", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ReadUltraLight(byte u8COMPort, byte u8Block, out byte pu8Data);

		/// <summary>
		/// Manually Writes Data to Mifare UltraLight
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Block">Mifare UltraLight Card Write Block (Range:0-63 Let us know...)</param>
		/// <param name="pu8CmdData">Write Mifare UltraLight Card Data Array, 16 bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_WriteUltraLight", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT WriteUltraLight(byte u8COMPort, byte u8Block, [In] ref byte pu8CmdData);

		/// <summary>
		/// KeyBoard status register operation, device need full reset VELVEVO_OpenCard
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_KbStart", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT KbStart(byte u8COMPort);

		/// <summary>
		/// KeyBoard recover status operation
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_KbStop", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT KbStop(byte u8COMPort);

		/// <summary>
		/// Reads and Clears KeyBoard value
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8Kb">Pointer of KeyBoard value array (1 byte for No Key pressed, 16 bytes for 1-6 keys pressed), if need to free allocate memory with VELVEVO_FreeReturnData</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_KbRead", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT KbRead(byte u8COMPort, out byte pu8Kb);

		/// <summary>
		/// Reads Reader socket connection status
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu1Status">Reader socket plug status pointer, 0x01 = OFF, 0x00 = ON</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ButtonCheck", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ButtonCheck(byte u8COMPort, out byte pu1Status);

		/// <summary>
		/// Type of Reader output serial number
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Type">SN_READER = Reader module, SN_CPU = CPU module</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_WorkingType", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT WorkingType(byte u8COMPort, WORKING_TYPE u8Type);

		/// <summary>
		/// ISO 15693 Anti-collision Card search, get all cards that exist
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Inventory flag, General = 0x26 N1 mode, Addressed = 0x36 N1 mode, General256 = 0x16 N3 mode, Addressed256 = 0x32 N3 mode</param>
		/// <param name="u8Afi">Application code retrieved from the tag, default 0xFF</param>
		/// <param name="u8MaskLen">Inventory mask array length</param>
		/// <param name="pu8Mask">Inventory mask array pointer, Value LSB FIRST</param>
		/// <param name="pu8Dsfid">Received DSFID, need Reader module firmware over v2.0.1.5</param>
		/// <param name="pu8Uid">Received UID array pointer, 9 characters long,  1 length + 8 Uid Value, LSB first</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693Inventory", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693Inventory(byte u8COMPort, byte u8Flag, byte u8Afi, byte u8MaskLen, [In] ref byte pu8Mask, out byte pu8Dsfid, out byte pu8Uid);

		/// <summary>
		/// ISO 15693 Disable Target
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Stay Quiet flag, LSB FIRST, General = 0x24 N1 mode, Addressed = 0x34 N1 mode, General256 = 0x04 N3 mode, Addressed256 = 0x30 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693StayQuiet", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693StayQuiet(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid);

		/// <summary>
		///  ISO 15693 Enable Target
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Select flag, LSB FIRST, General = 0x25 N1 mode, Addressed = 0x35 N1 mode, General256 = 0x11 N3 mode, Addressed256 = 0x39 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693Select", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693Select(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid);

		/// <summary>
		/// ISO 15693 Target quiet state to ready state
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Reset to ready flag, LSB FIRST, General = 0x26 N1 mode, Addressed = 0x36 N1 mode, General256 = 0x02 N3 mode, Addressed256 = 0x31 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693Reset2Ready", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693Reset2Ready(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid);

		/// <summary>
		/// ISO 15693 Read Data
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Read block flag, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		/// <param name="u8BlockStart">Read block address start, Value is 0x00-0xFF when (u8Flag & 0x02) == 0x02</param>
		/// <param name="u8BlockCount">Read ISO15693 block count</param>
		/// <param name="pu8Data">Received Data Pointer, need free with VELVEVO_FreeReturnData</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693Read", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693Read(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid, byte u8BlockStart, byte u8BlockCount, out byte pu8Data);

		/// <summary>
		/// ISO 15693 Write Block
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Write block flag, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		/// <param name="u8Block">Write Block address Value is 0x00-0xFF when (u8Flag & 0x02) == 0x02</param>
		/// <param name="pu8Data">Write Data Pointer, 4 bytes for each blocks</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693Write", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693Write(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid, byte u8Block, [In] ref byte pu8Data);

		/// <summary>		
		/// ISO 15693 Lock block can't change it back
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Lock point flag LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		/// <param name="u8Block">Lock Block address Value is 0x00-0xFF when (u8Flag & 0x02) == 0x02</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693LockBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693LockBlock(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid, byte u8Block);

		/// <summary>
		/// ISO 15693 Write AFI
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Write AFI flag, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		/// <param name="u8AfiValue">AFI value 0x00 - 0xFF</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693WriteAfi", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693WriteAfi(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid, byte u8AfiValue);

		/// <summary>
		/// ISO 15693 Lock AFI can't change it back
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Lock AFI flag, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693LockAfi", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693LockAfi(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid);

		/// <summary>
		/// ISO15693 Write DSFID
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Write DSFID flag, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		/// <param name="u8DsfidValue">DSFID value 0x00 - 0xFF</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693WriteDsfid", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693WriteDsfid(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid, byte u8DsfidValue);

		/// <summary>
		/// ISO15693 Lock DSFID can't change it back
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Lock DSFID flag, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693LockDsfid", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693LockDsfid(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid);

		/// <summary>
		/// ISO15693 get tag security information
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Get tag security information flag, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		/// <param name="pu8SysInf">Tag information PTR pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693GetSysInf", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693GetSysInf(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid, out byte pu8SysInf);

		/// <summary>
		/// Find some ISO15693 cards status
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Get card block lock status, LSB FIRST, General = 0x22 N1 mode, Addressed = 0x32 N1 mode, General256 = 0x23 N3 mode, Addressed256 = 0x33 N3 mode</param>
		/// <param name="pu8Uid">Destination Target Uid Array Pointer</param>
		/// <param name="u8BlockStart">Get card block lock status by start index 0x00-0xFF when (u8Flag & 0x02) == 0x02</param>
		/// <param name="u8BlockCount">Get card block lock status by read length</param>
		/// <param name="pu8SecurityData">ISO15693Block Status Pointer, need realloc with VELVEVO_FreeReturnData</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693GetBlockSecurity", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693GetBlockSecurity(byte u8COMPort, byte u8Flag, [In] ref byte pu8Uid, byte u8BlockStart, byte u8BlockCount, out byte pu8SecurityData);

		/// <summary>
		///  Find "ISO14443A 4" Type Card
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8GRLCardInf">Receive Found card information pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO14443A4Reset", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO14443A4Reset(byte u8COMPort, out byte pu8GRLCardInf);

		/// <summary>
		///  Find "ISO14443B 4" Type Card
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u1FindType">Find card method 0x00 = Index find, 0x01=AFI Find</param>
		/// <param name="u8SlotNum">if u1FindType == 0x00, u8SlotNum = Slot Number, else u8Afi = Application Family Identifier</param>
		/// <param name="u8Afi">if u1FindType == 0x00, u8SlotNum = Slot Number, else u8Afi = Application Family Identifier</param>
		/// <param name="pu8GRLCardInf">Receive Found card information pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO14443B4Reset", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO14443B4Reset(byte u8COMPort, ISO14443B_FIND_TYPE u1FindType, byte u8SlotNum, byte u8Afi, out byte pu8GRLCardInf);


		/// <summary>
		/// Dispatch COS(Chip Operation System) Command to ISO14443A or B Card
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8Cmd">COS Command Array Pointer</param>
		/// <param name="u8CmdLen">COS Command Array Length</param>
		/// <param name="pu8GRLCos">Received Cos Data Pointer, need free after used with VELVEVO_FreeReturnData</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO14443AB4COS", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO14443AB4COS(byte u8COMPort, [In] ref byte pu8Cmd, byte u8CmdLen, out byte pu8GRLCos);
		
		/// <summary>
		/// Select Shanghai Tochn Card
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8IDNum">Received Card IDNum Pointer, 4 bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_STCardSelect", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT STCardSelect(byte u8COMPort, out byte pu8IDNum);

		/// <summary>
		/// Deactivates Shanghai Tochn Card
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_STCardIntoDeactive", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT STCardIntoDeactive(byte u8COMPort);

		/// <summary>
		/// Open Reader with x antennas on
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8AntennaSwitch">x Radio Frequency identification switch 0x01 = open, 0x00 = close</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_AntennaAmount", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT AntennaAmount(byte u8COMPort, byte u8AntennaSwitch);

		/// <summary>
		/// Sets ISO15693 Auto Inventory parameters
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Flag">Inventory flag, General = 0x26 N1 mode, Addressed = 0x36 N1 mode, General256 = 0x16 N3 mode, Addressed256 = 0x32 N3 mode</param>
		/// <param name="u8Afi">Application code retrieved from the tag, default 0xFF</param>
		/// <param name="u8MaskLen">Inventory mask array length</param>
		/// <param name="pu8Mask">Inventory mask array pointer, Value LSB FIRST</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693AutoInventoryParam", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693AutoInventoryParam(byte u8COMPort, byte u8Flag, byte u8Afi, byte u8MaskLen, [In] ref byte pu8Mask);

		/// <summary>
		/// Reader with 4 antennas used to find ISO15693 cards in reading range
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8GRLUid">Card UID pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ISO15693AutoInventory4Antennas", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ISO15693AutoInventory4Antennas(byte u8COMPort, out byte pu8GRLUid);

		/// <summary>
		/// Reader with 4 antennas used to find Mifare cards in reading range
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8GRLCS">Card Information pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_MifareAutoRequest4Antennas", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT MifareAutoRequest4Antennas(byte u8COMPort, out byte pu8GRLCS);


		/// <summary>
		/// Get Current Open card UID
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8Uid">Reciptient UID array pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_GetUID", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT GetUID(byte u8COMPort, out byte pu8Uid);

		/// <summary>
		/// Get Reader type 
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8ModuleType">0xFF = Unknow, 0 = TSB_RFID_78, 1 = VELVEVO_C2</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_ReadModuleType", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT ReadModuleType(byte u8COMPort, out MODULE_TYPE pu8ModuleType);

		/// <summary>
		/// Read TI RFID 16 byte from block version 2.1.0.A
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8BlkNo">TI block, 0 - 31</param>
		/// <param name="pu8Data">16bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SR176ReadBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT SR176ReadBlock(byte u8COMPort, byte u8BlkNo, out byte pu8Data);

		/// <summary>
		/// Write TI RFID 16 byte to block version 2.1.0.A
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8BlkNo">TI block, 0 - 31</param>
		/// <param name="pu8Data">16bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SR176WriteBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT SR176WriteBlock(byte u8COMPort, byte u8BlkNo, [In] ref byte pu8Data);

		/// <summary>
		/// Lock TI 16bytes block version 2.1.0.A
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8BlkNo">TI block, 0 - 31</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SR176LockBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT SR176LockBlock(byte u8COMPort, byte u8BlkNo);

		/// <summary>
		/// Read TI RFID 4 byte from block SRIX4K version 2.1.0.A
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8BlkNo">TI block, 0 - 255</param>
		/// <param name="pu8Data">4bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SRIX4KReadBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT SRIX4KReadBlock(byte u8COMPort, byte u8BlkNo, out byte pu8Data);

		/// <summary>
		/// Write TI RFID 4 byte to block SRIX4K version 2.1.0.A
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8BlkNo">TI block, 0 - 131 or 0 - 255</param>
		/// <param name="pu8Data">4bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SRIX4KWriteBlock", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT SRIX4KWriteBlock(byte u8COMPort, byte u8BlkNo, [In] ref byte pu8Data);

		/// <summary>
		/// Set TI SRIX4K advanced authentication version 2.1.0.A
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8Auth">Password bytes</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SRIX4KAuth", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT SRIX4KAuth(byte u8COMPort, [In] ref byte pu8Auth);

		/// <summary>
		/// Read TI SRIX4K UID version 2.1.0.A
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="pu8Uid">Read 8bytes uid</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_SRIX4KReadUID", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT SRIX4KReadUID(byte u8COMPort, out byte pu8Uid);

		/// <summary>
		/// Get device return data from VELVEVO.dll APIs
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Indx">Indx of received data</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_GetReturnData", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT GetReturnData(byte u8COMPort, byte u8Indx);

		/// <summary>
		/// Get device return data array
		/// </summary>
		/// <param name="u8COMPort">Inner Index from Reader open function</param>
		/// <param name="u8Indx">Indx of received data</param>
		/// <param name="u8Offset">Array start offset</param>
		/// <param name="pu8Data">Array pointer</param>
		[DllImport("VELVEVO.dll", EntryPoint = "VELVEVO_GetReturnDataArray", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern VELVEVO_RESULT GetReturnDataArray(byte u8COMPort, byte u8Indx, byte u8Offset, out byte pu8Data);
		#endregion
	}
}
