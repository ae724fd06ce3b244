Imports CYTEREN.NCF
Imports KeyType = CYTEREN.NCF.MifareReader.bKeyTypeConstants

' Example: finds the card on the reader at the port named on the command line (COM7 if none),
' writes and reads a block, and keeps a value block.
Module Program
    Sub Main(ByVal args() As String)
        Dim oReader As New MifareReader()
        oReader.PortName = If(args.Length > 0, args(0), "COM7")
        oReader.PortOpen = True
        Console.WriteLine("Reader: " & oReader.GetVersion())

        oReader.mfRequest()
        Dim iSerial As Integer = oReader.mfAnticollision()
        oReader.mfSelectCard(iSerial)
        Console.WriteLine("Card: " & oReader.mfCurrentClassStr & ", serial " & Hex(iSerial))

        If oReader.mfAuthenticate(1, KeyType.KEY_A, "FF FF FF FF FF FF") Then
            Dim abData() As Byte = System.Text.Encoding.ASCII.GetBytes("Hello, MIFARE 1K")
            Dim abRead() As Byte = Nothing
            oReader.mfWrite(5, abData)
            oReader.mfRead(5, abRead)
            Console.WriteLine("Block 5: " & System.Text.Encoding.ASCII.GetString(abRead))

            Dim iValue As Integer
            oReader.mfSetValue(4, 100)
            oReader.mfValueOpt(4, MifareReader.bMifareOptConstants.MIFARE_OPT_DEC, 25)
            oReader.mfGetValue(4, iValue)
            Console.WriteLine("Value block 4: 100 - 25 = " & iValue)
        Else
            Console.WriteLine("Authentication failed: " & oReader.GNetErrorCodeStr())
        End If
        oReader.PortOpen = False
    End Sub
End Module
