Imports System.Threading
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.Win32
Imports System.IO.Ports

Public Class GNetPlus

#Region "Declarations"
    ''' <summary>
    ''' Default data size per GNetPlus package, and the fallback when the device reports 0 or sends
    ''' too short a Polling reply.
    ''' </summary>
    Private Const GNETPLUS_DEFALUT_PACKAGE_SIZE As Integer = 128

    ''' <summary>
    ''' The parser never stores the SOH or STX byte itself; those bytes only switch its state, so a
    ''' stored frame starts at the address byte.
    ''' </summary>
    Private Const GNet_SOH As Byte = &H1 'Start of host
    Private Const GNet_STX As Byte = &H2 'Start of request
    Private Const GNet_CR As Byte = &HD 'Carriage return
    Private Const GNet_ACK As Byte = &H6 'Acknowledged
    Private Const GNet_NAK As Byte = &H15 'Negative-acknowledged
    ''' <summary>
    ''' A GNetPlus frame with this function byte is an unsolicited device event: OnDataReceive
    ''' raises OnGNetPlus for it and never hands it to a waiting Query.
    ''' </summary>
    Private Const GNet_EVN As Byte = &H12 'Event

    ''' <summary>
    ''' Offsets into a GNetPlus frame as the parser stores it, with the SOH already dropped:
    ''' address, function, length, then data, with the two CRC bytes right after the data.
    ''' </summary>
    Private Const GNETPACKAGE_ADDR As Integer = 0 '0 ~ 255
    Private Const GNETPACKAGE_FUNCTION As Integer = 1
    Private Const GNETPACKAGE_LENGTH As Integer = 2 'the Data Length in Data Field
    Private Const GNETPACKAGE_DATA As Integer = 3 'the Position of Data
    ''' <summary>
    ''' Bytes in a stored frame besides its data: address, function, length and two CRC bytes. A
    ''' frame whose length byte is 4 is 9 bytes long.
    ''' </summary>
    Private Const GNETPACKAGE_NODATASIZE As Integer = 5

    ''' <summary>
    ''' Byte positions in the 7-byte payload of date-time functions 7 and 8; each byte holds two BCD
    ''' digits.
    ''' </summary>
    Private Const GNETTIME_SECOND As Integer = 0
    Private Const GNETTIME_MINUTE As Integer = 1
    Private Const GNETTIME_HOUR As Integer = 2
    Private Const GNETTIME_DAYOFWEEK As Integer = 3
    Private Const GNETTIME_DAY As Integer = 4
    Private Const GNETTIME_MONTH As Integer = 5
    Private Const GNETTIME_YEAR As Integer = 6
#End Region

#Region "Classes"
    ''' <summary>
    ''' A growable FIFO of bytes. Live data sits in Buffer from m_iLBound to m_iUBound inclusive,
    ''' and the pair 0/-1 means empty. Append writes past m_iUBound, Take reads and drops from
    ''' m_iLBound, and CopyTo reads without dropping. Buffer is public, so callers such as Query and
    ''' GetRegister write into it directly after AllocMem.
    ''' </summary>
    Private Class ByteBuffer
        Public Buffer() As Byte
        Private m_iLBound As Integer = 0 'Lower Bound
        Private m_iUBound As Integer = -1 'Upper Bound
        ''' <summary>
        ''' Set by CopyTo and GNetCopyTo when they cannot deliver every byte asked for;
        ''' CheckLostByte reads it to report IDS_GNET_ERR_LOSTBYTE. Take does not touch it.
        ''' </summary>
        Friend m_bLostByte As Boolean = False
        ''' <summary>
        ''' Shared by all instances; strings go in and out as ASCII, one byte per character.
        ''' </summary>
        Friend Shared m_oEncode As New System.Text.ASCIIEncoding()

        Friend ReadOnly Property LostByte() As Boolean
            Get
                Return m_bLostByte
            End Get
        End Property

        Friend ReadOnly Property UBound() As Integer
            Get
                Return m_iUBound
            End Get
        End Property

        Friend ReadOnly Property LBound() As Integer
            Get
                Return m_iLBound
            End Get
        End Property

        Public Sub New()
            'Allocate temp 'string' size
            ReDim Buffer(64) 'small size is good. the default value (64 = 256 / 4)
        End Sub

        ''' <summary>
        ''' Only the bounds are reset; the old bytes stay in Buffer until something overwrites them.
        ''' </summary>
        Public Sub Clear()
            m_iLBound = 0
            m_iUBound = -1
        End Sub

        ''' <summary>
        ''' Count of live bytes. It is 0 when empty, because the empty bounds are 0 and -1.
        ''' </summary>
        Public Function GetSize() As Integer
            If Buffer Is Nothing Then
                GetSize = 0
            Else
                GetSize = (m_iUBound - m_iLBound + 1)
            End If
        End Function

        ''' <summary>
        ''' Makes the buffer hold exactly iSize zeroed bytes starting at index 0, for callers that
        ''' then fill Buffer directly.
        ''' </summary>
        Public Sub AllocMem(ByVal iSize As Integer)
            Try
                'Allocate 'string' size
                If iSize < Buffer.Length Then
                    Array.Clear(Buffer, 0, Buffer.Length)
                    m_iLBound = 0
                    m_iUBound = (iSize - 1)
                Else
                    ' Grows to a multiple of 256 with at least 128 bytes spare. iSize 100 gives
                    ' (483 And Not 255) = 256, so 257 slots; iSize 200 gives 512, so 513 slots.
                    ReDim Buffer(((iSize + 383) And Not (256 - 1))) 'Round to next 256 bytes
                    m_iLBound = 0
                    m_iUBound = (iSize - 1)
                End If
            Catch oEx As Exception
                m_iLBound = 0
                m_iUBound = -1
            End Try
        End Sub

        ''' <summary>
        ''' Drops the array; GetSize then reports 0.
        ''' </summary>
        Public Sub FreeMem()
            'dealloc 
            Buffer = Nothing
            m_iLBound = 0
            m_iUBound = -1
        End Sub

        ''' <summary>
        ''' Drops iSize bytes from the front without reading them. Dropping as many bytes as are
        ''' held, or more, resets the buffer to empty so the next Append starts at index 0.
        ''' SetRegister relies on this to step through its send buffer.
        ''' </summary>
        Public Sub DumpBuffer(ByVal iSize As Integer)
            'Dump Received package
            m_iLBound += iSize
            If m_iLBound > m_iUBound Then
                m_iLBound = 0
                m_iUBound = -1
            End If
        End Sub

        ''' <summary>
        ''' Append calls this with the index one past the last byte it will write. If the array is
        ''' long enough counting from m_iLBound, nothing moves. If the live bytes fit after sliding
        ''' them to index 0, they are compacted there. Otherwise a larger array is made with the
        ''' same 256 rounding as AllocMem and the live bytes are copied in. Whenever this returns
        ''' after moving data, m_iLBound is 0.
        ''' </summary>
        Public Sub ResizeBuffer(ByVal iNewSize As Integer)
            Dim oBuffer() As Byte
            Dim iLen As Integer

            If (m_iLBound + iNewSize) < Buffer.Length Then Return

            'Dump Received package
            'Backup Buffer before resize
            iLen = GetSize()
            If iNewSize < Buffer.Length Then
                ' Array.Copy within one array copies overlapping ranges as if through a temporary,
                ' so sliding the live bytes down keeps them intact.
                Array.Copy(Buffer, m_iLBound, Buffer, 0, iLen)
                m_iLBound = 0
                m_iUBound = (iLen - 1)
            Else
                Try
                    ' The live bytes need a holding array because ReDim without Preserve wipes
                    ' Buffer.
                    ReDim oBuffer(iLen)
                    Array.Copy(Buffer, m_iLBound, oBuffer, 0, iLen)
                    'resize with round to 256
                    ReDim Buffer((iNewSize + 383) And Not (256 - 1))
                    Array.Copy(oBuffer, 0, Buffer, 0, iLen)
                    m_iLBound = 0
                    m_iUBound = (iLen - 1)
                Catch oEx As Exception
                    m_iLBound = 0
                    m_iUBound = -1
                End Try
                oBuffer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Every Append overload ends in the three-argument form; a string is appended as its ASCII
        ''' bytes.
        ''' </summary>
        Public Overloads Sub Append(ByRef Value As String)
            Dim oBuffer() As Byte

            'Alloc Data Space
            oBuffer = m_oEncode.GetBytes(Value)
            Me.Append(oBuffer, 0, oBuffer.Length)
        End Sub

        Public Overloads Sub Append(ByRef Value As Byte)
            Dim oBuffer(0) As Byte
            oBuffer(0) = Value
            Me.Append(oBuffer, 0, 1)
        End Sub

        Public Overloads Sub Append(ByRef Value() As Byte)
            Me.Append(Value, 0, Value.Length)
        End Sub

        ''' <summary>
        ''' Passing Value.Length as the count gets trimmed below to the bytes from iStart to the
        ''' end.
        ''' </summary>
        Public Overloads Sub Append(ByRef Value() As Byte, ByVal iStart As Integer)
            Me.Append(Value, iStart, Value.Length)
        End Sub

        ''' <summary>
        ''' Copies iLength bytes of Value, starting at iStart, onto the back of the queue. A count
        ''' that runs past the end of Value is cut to what is there: a 10-byte Value with iStart 6
        ''' and iLength 8 copies 4.
        ''' </summary>
        Public Overloads Sub Append(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer)
            Dim iCopySize As Integer

            If iStart + iLength > Value.Length Then
                iCopySize = Value.Length - iStart
            Else
                iCopySize = iLength
            End If

            ' Room is made first. This may compact the data to index 0, so m_iUBound has to be
            ' read again afterwards, which the copy below does.
            ResizeBuffer(m_iUBound + iCopySize + 1)
            'Dump Received package
            Array.Copy(Value, iStart, Buffer, m_iUBound + 1, iCopySize)
            m_iUBound += iCopySize
        End Sub

        ''' <summary>
        ''' Takes everything buffered as ASCII text and empties the buffer; on an empty buffer it
        ''' returns False and leaves Value as Nothing.
        ''' </summary>
        Public Overloads Function Take(ByRef Value As String) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            Value = Nothing
            If iLen > 0 Then
                ReDim oBuffer((iLen - 1))
                If Me.Take(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Takes at most iTakeSize bytes as text: with 10 buffered and iTakeSize 4, four are
        ''' removed and six remain.
        ''' </summary>
        Public Overloads Function Take(ByRef Value As String, ByVal iTakeSize As Integer) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            Value = Nothing
            If iTakeSize < iLen Then iLen = iTakeSize

            If iLen > 0 Then
                ReDim oBuffer((iLen - 1))
                If Me.Take(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' On an empty buffer Value becomes 0 and the result is False.
        ''' </summary>
        Public Overloads Function Take(ByRef Value As Byte) As Boolean
            Dim oBuffer(0) As Byte

            Take = Me.Take(oBuffer, 0, 1)
            Value = oBuffer(0)
        End Function

        ''' <summary>
        ''' iLength -1 means fill Value from iStart, or take everything when Value is Nothing.
        ''' </summary>
        Public Overloads Function Take(ByRef Value() As Byte) As Boolean
            Return Me.Take(Value, 0, -1)
        End Function

        Public Overloads Function Take(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            Return Me.Take(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Removes bytes from the front into Value, starting at Value(iStart). A Nothing Value is
        ''' allocated to the buffered count, and iLength -1 means fill Value from iStart. It is all
        ''' or nothing: if fewer bytes are buffered than asked for, the target range is zeroed,
        ''' nothing is removed and the result is False.
        ''' </summary>
        Public Overloads Function Take(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iSize As Integer
            Dim bRet As Boolean

            iSize = 0
            bRet = False
            'Check if the Value is null then buffer in buffer
            If Value Is Nothing Then 'byte[] = null
                iSize = GetSize()
                If iSize > 0 Then ReDim Value(iSize - 1)
            Else
                iSize = Value.Length
            End If

            'Check iLength
            If iLength = -1 Then iLength = iSize 'Copy all data to Value
            'Check iLength (Copy Size) and iStart ( position)
            If (iStart + iLength) > iSize Then iLength = (iSize - iStart)

            If iLength > 0 Then
                Array.Clear(Value, iStart, iLength)
                ' Enough bytes are buffered, so they are copied, m_iLBound advances, and the
                ' bounds collapse to empty once everything has been consumed.
                If (m_iLBound + iLength - 1) <= m_iUBound Then
                    'Get the reply value, then dump buffer and sync the buffer pointer
                    Array.Copy(Buffer, m_iLBound, Value, iStart, iLength)
                    m_iLBound += iLength
                    If m_iLBound > m_iUBound Then
                        m_iLBound = 0
                        m_iUBound = -1
                    End If
                    bRet = True
                End If
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' The CopyTo overloads mirror Take but only peek; the bytes stay for the next read. This
        ''' is what lets GetReplyValue be called repeatedly on one reply.
        ''' </summary>
        Public Overloads Function CopyTo(ByRef Value As String) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            Value = Nothing
            If iLen > 0 Then
                ReDim oBuffer(iLen - 1)
                If Me.CopyTo(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        Public Overloads Function CopyTo(ByRef Value As String, ByVal iCopySize As Integer) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            Value = Nothing
            If iCopySize < iLen Then iLen = iCopySize

            If iLen > 0 Then
                ReDim oBuffer(iLen - 1)
                If Me.CopyTo(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        Public Overloads Function CopyTo(ByRef Value As Byte) As Boolean
            Dim oBuffer(0) As Byte

            CopyTo = Me.CopyTo(oBuffer, 0, 1)
            Value = oBuffer(0)
        End Function

        ''' <summary>
        ''' Numbers are built with BitConverter in machine byte order from the first buffered bytes.
        ''' On a shortfall the trailing bytes of the temporary array stay 0, so the value still
        ''' comes out, but the result is False.
        ''' </summary>
        Public Overloads Function CopyTo(ByRef Value As Short) As Boolean
            Dim oBuffer(1) As Byte

            CopyTo = Me.CopyTo(oBuffer, 0, 2)
            Value = BitConverter.ToInt16(oBuffer, 0)
        End Function

        Public Overloads Function CopyTo(ByRef Value As Integer) As Boolean
            Dim oBuffer(3) As Byte

            CopyTo = Me.CopyTo(oBuffer, 0, 4)
            Value = BitConverter.ToInt32(oBuffer, 0)
        End Function

        Public Overloads Function CopyTo(ByRef Value As Long) As Boolean
            Dim oBuffer(7) As Byte

            CopyTo = Me.CopyTo(oBuffer, 0, 8)
            Value = BitConverter.ToInt64(oBuffer, 0)
        End Function

        Public Overloads Function CopyTo(ByRef Value() As Byte) As Boolean
            Return Me.CopyTo(Value, 0, -1)
        End Function

        Public Overloads Function CopyTo(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            Return Me.CopyTo(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Like Take, but leaves the bytes in place. When fewer bytes are buffered than asked for,
        ''' it copies what there is, returns False and leaves LostByte True for CheckLostByte. An
        ''' empty request returns True.
        ''' </summary>
        Public Overloads Function CopyTo(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iSize As Integer
            Dim bRet As Boolean

            iSize = 0
            bRet = False
            'Check if the Value is null then buffer in buffer
            If Value Is Nothing Then 'byte[] = null
                iSize = GetSize()
                If iSize > 0 Then ReDim Value(iSize - 1)
            Else
                iSize = Value.Length
            End If

            'Check iLength
            If iLength = -1 Then iLength = iSize 'Copy all data to Value
            'Check iLength (Copy Size) and iStart ( position)
            If (iStart + iLength) > iSize Then iLength = (iSize - iStart)

            ' A shortfall is assumed until a full copy succeeds; the empty-request branch below
            ' clears the flag again.
            m_bLostByte = True
            If iLength > 0 Then
                Array.Clear(Value, iStart, iLength)
                'Get the reply value, then dump buffer and sync the buffer pointer
                If (m_iLBound + iLength - 1) <= m_iUBound Then
                    Array.Copy(Buffer, m_iLBound, Value, iStart, iLength)
                    m_bLostByte = False
                    bRet = True
                ElseIf m_iUBound >= m_iLBound Then
                    'copy data from buffer
                    Array.Copy(Buffer, m_iLBound, Value, iStart, m_iUBound - m_iLBound + 1)
                End If
            ElseIf iLength = 0 Then 'Write Nothing
                m_bLostByte = False
                bRet = True
            End If

            Return bRet
        End Function
    End Class
#End Region

#Region "Windows Msg"
    'Windows Message constants
    Private Class clsWinMsg
        Inherits MessageWindow

        ''' <summary>
        ''' Public copies of the two DBT_ codes below, so DeviceChange can pass the action out as a
        ''' public type.
        ''' </summary>
        Public Enum DeviceChangeConstants
            DBT_DEVICEARRIVAL = &H8000
            DBT_DEVICEREMOVECOMPLETE = &H8004
        End Enum

        ''' <summary>
        ''' &amp;H400S is a Short literal widened to Integer. WM_GNET_EVENT is the private message
        ''' that PostCommEvent sends to this window.
        ''' </summary>
        Public Const WM_USER As Integer = &H400S
        Public Const WM_GNET_EVENT As Integer = (WM_USER + 1)
        Private Const WM_DEVICECHANGE As Integer = &H219
        Private Const DBT_DEVTYP_OEM As Integer = &H0
        Private Const DBT_DEVTYP_DEVNODE As Integer = &H1
        Private Const DBT_DEVTYP_VOLUME As Integer = &H2
        Private Const DBT_DEVTYP_PORT As Integer = &H3
        Private Const DBT_DEVTYP_NET As Integer = &H4
        Private Const DBT_DEVICEARRIVAL As Integer = &H8000
        Private Const DBT_DEVICEQUERYREMOVE As Integer = &H8001
        Private Const DBT_DEVICEQUERYREMOVEFAILED As Integer = &H8002
        Private Const DBT_DEVICEREMOVEPENDING As Integer = &H8003
        Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
        Private Const DBT_DEVICETYPESPECIFIC As Integer = &H8005

        ''' <summary>
        ''' Read from LParam for port notifications: three 32-bit header fields, followed by the
        ''' port name as Chars. Only seven name characters are read.
        ''' </summary>
        Private Structure DEV_BROADCAST_PORT
            Dim DBCP_Size As Integer
            Dim DBCP_DeviceType As Integer
            Dim DBCP_Reserved As Integer
            Dim DBCP_Name As Char
            Dim DBCP_Name2 As Char
            Dim DBCP_Name3 As Char
            Dim DBCP_Name4 As Char
            Dim DBCP_Name5 As Char
            Dim DBCP_Name6 As Char
            Dim DBCP_Name7 As Char
        End Structure

        Public Event DeviceChange(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)
        Public Event WindowProc(ByRef oMsg As Microsoft.WindowsCE.Forms.Message)

        ''' <summary>
        ''' Turns WM_DEVICECHANGE port arrivals and removals into DeviceChange with the port name,
        ''' then passes every message to WindowProc. WM_GNET_EVENT is kept away from the base
        ''' handler because it is this class's own message.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef oMsg As Microsoft.WindowsCE.Forms.Message)
            Dim szDevice As String = Nothing

            If oMsg.Msg = WM_DEVICECHANGE Then
                Select Case oMsg.WParam.ToInt32()
                    Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE
                        With CType(System.Runtime.InteropServices.Marshal.PtrToStructure( _
                            oMsg.LParam, GetType(DEV_BROADCAST_PORT)), DEV_BROADCAST_PORT)
                            If (.DBCP_DeviceType = DBT_DEVTYP_PORT) Then
                                Dim iPos As Integer
                                Dim chName As Char
                                Dim i As Integer
                                'get prot name
                                If .DBCP_Size > 14 Then
                                    For i = 1 To 7
                                        iPos = 11 + i
                                        If iPos >= .DBCP_Size Then Exit For
                                        ' Choose is 1-based, so i picks DBCP_Name through
                                        ' DBCP_Name7 in order.
                                        chName = Choose(i, .DBCP_Name, .DBCP_Name2, _
                                            .DBCP_Name3, .DBCP_Name4, .DBCP_Name5, .DBCP_Name6, .DBCP_Name7)
                                        If chName = vbNullChar Then Exit For
                                        szDevice = szDevice & chName
                                    Next i
                                End If

                                Select Case oMsg.WParam.ToInt32()
                                    Case DBT_DEVICEARRIVAL
                                        RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEARRIVAL)
                                    Case Else
                                        RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE)
                                End Select
                            End If
                        End With
                End Select

            End If

            ' Raised for every message before the base handler runs, so GNetPlus can pick out
            ' WM_GNET_EVENT.
            RaiseEvent WindowProc(oMsg)
            If oMsg.Msg <> WM_GNET_EVENT Then MyBase.WndProc(oMsg)
        End Sub
    End Class
#End Region

#Region "Enums"
    'GNetCMDModeConstants constants
    Private Enum GNetCMDModeConstants
        ''' <summary>
        ''' Bit flags for which kind of command is waiting for its reply. The _Mask values are the
        ''' complements, used to clear one flag while keeping the other.
        ''' </summary>
        GNetCMD_None = 0
        GNetCMD_GNetPlus = &H1
        GNetCMD_GNetPlus_Mask = Not (&H1)
        GNetCMD_GNet = &H2
        GNetCMD_GNet_Mask = Not (&H2)
    End Enum

    ''' <summary>
    ''' Parser state in OnDataReceive: outside any frame, inside a binary frame after SOH, or inside
    ''' a text frame after STX.
    ''' </summary>
    Private Enum OnReceivedConstants
        OnReceived_None
        OnReceived_SOH
        OnReceived_STX
    End Enum

    ''' <summary>
    ''' Codes below &amp;H100 come from the device's NAK data byte. Codes from &amp;H200 up are set
    ''' by this class for local failures such as timeouts and closed ports.
    ''' </summary>
    Public Enum GNetErrorConstants
        IDS_MF_ERR_OK = 0
        IDS_MF_ERR_CRCNZ
        IDS_MF_ERR_CRC
        IDS_MF_ERR_EMPTY
        IDS_MF_ERR_AUTH
        IDS_MF_ERR_PTY
        IDS_MF_ERR_CODE
        IDS_MF_ERR_UNKNOWN
        IDS_MF_ERR_SERNR
        IDS_MF_ERR_KEY
        IDS_MF_ERR_NOAUTH
        IDS_MF_ERR_BITCOUNT
        IDS_MF_ERR_BYTECOUNT
        IDS_MF_ERR_IDLE
        IDS_MF_ERR_TRANSFER
        IDS_MF_ERR_WRITE
        IDS_MF_ERR_INCR
        IDS_MF_ERR_DECR
        IDS_MF_ERR_READ
        IDS_MF_ERR_ORVERFLOW
        IDS_MF_ERR_POLLING
        IDS_MF_ERR_FRAMING
        IDS_MF_ERR_ACCESS
        IDS_MF_ERR_UNKNOWNCMD
        IDS_MF_ERR_COLLISION
        IDS_MF_ERR_INIT
        IDS_MF_ERR_INTERFACE
        IDS_MF_ERR_TIMEOUT
        IDS_MF_ERR_NOBIT
        IDS_MF_ERR_MFUNKNOWN
        IDS_MF_ERR_QUIT
        IDS_MF_ERR_NOTAG
        IDS_MF_ERR_CHKFAILED
        IDS_MF_ERR_COMP
        IDS_MF_ERR_RXBUFOVER
        IDS_MF_ERR_SENDNR
        IDS_MF_ERR_TXBUFOVER
        IDS_MF_ERR_BAUDRATE
        IDS_MF_ERR_BAUD_REQ
        IDS_MF_ERR_PARAM
        IDS_MF_ERR_BREAK
        IDS_MF_ERR_NY_IMP
        IDS_MF_ERR_NORC500
        IDS_MF_ERR_RC500NOTAUTH
        IDS_MF_ERR_DESMODE
        IDS_MF_ERR_HOSTAUTH
        IDS_MF_ERR_LOADMODE
        IDS_MF_ERR_DESKEY
        IDS_MF_ERR_KEYLOAD
        IDS_MF_ERR_FIFOBUF
        IDS_MF_ERR_ADDRESS
        IDS_MF_ERR_DES_KEYLOAD
        IDS_MF_ERR_SEL_CNT
        IDS_MF_ERR_TESTMODE
        IDS_MF_ERR_TEST
        IDS_MF_ERR_TIMEOUTCOUNT
        IDS_MF_ERR_CMDABORT
        IDS_MF_ERR_INVALID_BASE
        IDS_MF_ERR_RC500_RESET
        IDS_MF_ERR_WRONG_VALUE
        IDS_MF_ERR_VALUE
        IDS_MF_ERR_SAK
        IDS_MF_ERR_DENY = &HE0
        IDS_MF_ERR_ILLEGAL = &HE4
        IDS_MF_ERR_OVERRUN = &HE6
        IDS_MF_ERR_CRC_ERROR = &HE7
        IDS_MF_ERR_OUTOFMEM = &HED
        IDS_MF_ERR_OUTOFRANGE = &HEE
        IDS_MF_ERR_UNKNOWN_ERROR = &HEF

        ''' <summary>
        ''' The members after this count up from &amp;H200: PORTCLOSE is &amp;H201, TIMEOUT
        ''' &amp;H202, and so on to USERCANCEL at &amp;H207.
        ''' </summary>
        IDS_GNET_ERR_UNKNOWN = &H200
        IDS_GNET_ERR_PORTCLOSE
        IDS_GNET_ERR_TIMEOUT
        IDS_GNET_ERR_LOSTBYTE
        IDS_GNET_ERR_OUTOFSIZE
        IDS_GNET_ERR_GNETCHKERR
        IDS_GNET_ERR_WAITCMDDONE
        IDS_GNET_ERR_USERCANCEL
    End Enum

    ''' <summary>
    ''' Decides whether Input returns a Byte array or an ASCII String.
    ''' </summary>
    Public Enum InputModeConstants
        comInputModeText
        comInputModeBinary
    End Enum

    ''' <summary>
    ''' Which unsolicited frames the parser looks for. Both is 3, so testing it with And against
    ''' GNetPlus (1) or GNet (2) works. With None, every received byte also goes to the Input
    ''' buffer.
    ''' </summary>
    Public Enum GNetEventConstants
        GNetEvent_None
        GNetEvent_GNetPlus
        GNetEvent_GNet
        GNetEvent_Both
    End Enum

    ''' <summary>
    ''' The values line up with System.IO.Ports.Handshake (None, XOnXOff, RequestToSend,
    ''' RequestToSendXOnXOff), so Handshaking can cast between the two.
    ''' </summary>
    Public Enum HandshakeConstants
        comNone
        comXonXoff
        comRtsCts
        comBoth
    End Enum

    ''' <summary>
    ''' CommEvent holds one of these when OnComm fires. OnDataReceive uses comEvReceive and
    ''' comEventRxOver, and the port handlers post the rest. Counting up gives comEventRxParity 1009
    ''' and comEventTxFull 1010.
    ''' </summary>
    Public Enum CommEventConstants
        comEvSend = 1
        comEvReceive
        comEvCTS
        comEvDSR
        comEvCD
        comEvRing
        comEvEOF
        comEvPower = &H100
        comEventBreak = 1001
        comEventFrame = 1004
        comEventOverrun = 1006
        comEventRxOver = 1008
        comEventRxParity
        comEventTxFull

    End Enum

    Public Enum GNetDataTypeConstants
        gnetByte   'shouldn't be used!
        gnetByteArray
        gnetString
    End Enum

    ''' <summary>
    ''' Passed together with the port number in OnPort by the device-change handler.
    ''' </summary>
    Public Enum CommPortEventConstants
        comEvRemove 'Sent to the form when a com port disappears 
        comEvPlugin 'Sent to the form when a com port reappears 
        comEvRemoveClosed 'Sent if the com port was open at the time of removal 
    End Enum

    ''' <summary>
    ''' Bit flags that can be combined. Each set bit makes the matching send or receive path raise
    ''' OnMonitor with a copy of the bytes.
    ''' </summary>
    Public Enum CommMonitorTypeConstants
        comMonitorNone = 0
        comMonitorRAW = 1
        comMonitorGNetPlus = 2
        comMonitorGNet = 4
    End Enum

    Public Enum CommMonitorEventConstants
        comEvOutput
        comEvInput
    End Enum
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised after OnDataReceive leaves data in the Input buffer or overflows it, and for serial
    ''' errors and pin changes; read CommEvent to tell which.
    ''' </summary>
    Public Event OnComm()
    ''' <summary>
    ''' Carries the data of an unsolicited GNetPlus event frame, read as an Integer.
    ''' </summary>
    Public Event OnGNetPlus(ByVal iEvent As Integer)
    ''' <summary>
    ''' Carries the body of a text frame that arrived while no SendGNetCMD was waiting.
    ''' </summary>
    Public Event OnGNetEvent(ByVal szEvent As String)
    Public Event OnPort(ByVal iAction As CommPortEventConstants, ByVal CommPort As Short)
    ''' <summary>
    ''' bBuffer is a fresh copy for each event: either the raw bytes, or a whole frame with its SOH,
    ''' or its STX and CR, put back.
    ''' </summary>
    Public Event OnMonitor(ByVal iType As CommMonitorTypeConstants, ByVal iEvent As CommMonitorEventConstants, ByRef bBuffer() As Byte)
#End Region

    Public InputMode As InputModeConstants = InputModeConstants.comInputModeBinary
    Public RThreshold As Integer = 0 'depend on serial device read buffer size (You may set it same as read buffer size)
    Public CommLastError As String = Nothing
    Public GNetEvent As GNetEventConstants = GNetEventConstants.GNetEvent_Both
    ''' <summary>
    ''' Milliseconds of silence a command waits for reply bytes. It is also the port's read and
    ''' write timeout, and the gap after which the parser drops a half-received frame. It is applied
    ''' to the port at construction and at each open.
    ''' </summary>
    Public GNetTimeout As Integer = 1000

    ''' <summary>
    ''' Port numbers found by the last NumOfPorts call, sorted ascending in the first m_iPortsCount
    ''' slots.
    ''' </summary>
    Private m_nPorts(256) As Short
    ''' <summary>
    ''' Class name per port, indexed directly by port number from 1 to 256.
    ''' </summary>
    Private m_szPortClass() As String
    Private m_iPortsCount As Integer = 0
    ''' <summary>
    ''' Set by a NumOfPorts call that finds ports, and cleared by the next EnumCommPort or
    ''' EnumCommPortNum call with Index 0. An enumeration right after NumOfPorts therefore does not
    ''' scan the registry again.
    ''' </summary>
    Private m_bSkipListPorts As Boolean = False
    Private m_oEncode As New System.Text.ASCIIEncoding()
    ''' <summary>
    ''' Exception behind the last IDS_GNET_ERR_UNKNOWN, shown by GNetErrorCodeStr; several
    ''' operations clear it before they run.
    ''' </summary>
    Private m_oLastError As Exception

    Private m_iCommEvent As CommEventConstants = 0
    Private m_bCDHolding As Boolean = False
    Private m_bCTSHolding As Boolean = False
    Private m_bDSRHolding As Boolean = False
    Private m_bRingHolding As Boolean = False
    Private m_iHandshaking As HandshakeConstants = HandshakeConstants.comNone
    Private m_iInBufferSize As Integer = 1024
    Private m_iOutBufferSize As Integer = 1024
    ''' <summary>
    ''' A second guard counter, raised around the read-and-parse step of OnDataReceive.
    ''' </summary>
    Private m_iEnterDataReceived As Integer = 0
    ''' <summary>
    ''' Counts OnDataReceive calls modulo 65536. The command wait loops watch it and restart their
    ''' timeout whenever data has been handled.
    ''' </summary>
    Private m_iDataReceivedCount As Integer = 0
    Private m_iInputLen As Integer = 0
    ''' <summary>
    ''' Reentry guard. A handler raised from inside OnDataReceive that reads Input or InBufferCount
    ''' calls OnDataReceive again, and that inner call returns at once.
    ''' </summary>
    Private m_bIsOnDataReceived As Boolean = False
    ''' <summary>
    ''' Parser state, kept between calls so that a frame can span several reads.
    ''' </summary>
    Private m_iReceiveAction As OnReceivedConstants = OnReceivedConstants.OnReceived_None
    ''' <summary>
    ''' Bytes outside any frame, waiting for Input.
    ''' </summary>
    Private m_oRxBuffer As New ByteBuffer()
    ''' <summary>
    ''' The frame being assembled, without its SOH or STX.
    ''' </summary>
    Private m_oGNetBuffer As New GNetBuffer()
    ''' <summary>
    ''' Data field of the last good Query reply, or the assembled result of GetRegister;
    ''' GetReplyValue reads from here.
    ''' </summary>
    Private m_oGNetPlusReply As New ByteBuffer

    ''' <summary>
    ''' The last complete GNetPlus and GNet frames. These are structure fields, so a member
    ''' assignment such as m_tGNetPlus.bReceived = True changes the stored value in place.
    ''' </summary>
    Private m_tGNetPlus As t_GNetPackage
    Private m_tGNet As t_GNetPackage

    Private m_bRxBuffer() As Byte
    Private m_iRxBufferCount As Integer

    ''' <summary>
    ''' Declared WithEvents so the DataReceived, ErrorReceived and PinChanged handlers at the end
    ''' are wired to it. It stays on COM1 until CommPort or PortName changes it.
    ''' </summary>
    Private WithEvents m_oSerialPort As New SerialPort("COM1")
    ''' <summary>
    ''' Result of the last operation. Query and SendGNetCMD reset it to OK on entry; other members
    ''' only write it on failure.
    ''' </summary>
    Private m_iGNetErrorCode As GNetErrorConstants = GNetErrorConstants.IDS_MF_ERR_OK
    ''' <summary>
    ''' Address put into each GNetPlus request. Every good reply overwrites it with the address
    ''' found in that reply.
    ''' </summary>
    Private m_bCurAddr As Byte = 0
    ''' <summary>
    ''' Number of sends per command; GNetRetry keeps it between 1 and 10.
    ''' </summary>
    Private m_iGNetRetry As Integer = 3
    Private m_iGNetCMDMode As GNetCMDModeConstants = GNetCMDModeConstants.GNetCMD_None
    ''' <summary>
    ''' Seconds since midnight, from DateAndTime.Timer, at the end of the last OnDataReceive read
    ''' step.
    ''' </summary>
    Private m_dblLastReceivedTime As Double = DateAndTime.Timer
    ''' <summary>
    ''' Set before each command send so the next read starts the parser outside any frame, dropping
    ''' what is left of an earlier frame.
    ''' </summary>
    Private m_bReSyncGNetPackage As Boolean = False
    ''' <summary>
    ''' Depth of Query and SendGNetCMD calls in progress, counting nested calls made from event
    ''' handlers during DoEvents.
    ''' </summary>
    Private m_iBusy As Integer = 0
    ''' <summary>
    ''' Cancel requests checked by the wait loops. Each command clears its own flag when it starts,
    ''' so a cancel issued before a command begins has no effect on it.
    ''' </summary>
    Private m_bGNetPlus_Cancel As Boolean = False
    Private m_bGNet_Cancel As Boolean = False

    ' an empty window used to receive the WM_DEVICCHANGE message
    'Allowing sending the users form windowproc event
    Private WithEvents m_oWinMsg As clsWinMsg

    ''' <summary>
    ''' The caller's preferred data size per package. GetRegister and SetRegister use the smaller of
    ''' this and m_iMaxGNetPlusBufferSize.
    ''' </summary>
    Private m_iGNetPlusBufferSize As Integer = GNETPLUS_DEFALUT_PACKAGE_SIZE
    ''' <summary>
    ''' Largest package the device accepts, as learned by Polling.
    ''' </summary>
    Private m_iMaxGNetPlusBufferSize As Integer = GNETPLUS_DEFALUT_PACKAGE_SIZE

    Private m_iCommMonitorType As CommMonitorTypeConstants = CommMonitorTypeConstants.comMonitorNone

#Region "Misc Functions"
    ''' <summary>
    ''' Defaults to 19200 baud, no parity, 8 data bits, 1 stop bit and no handshake. The structure
    ''' fields need their own GNetBuffer objects because a structure's reference fields start as
    ''' Nothing. A failure while setting the timeouts is recorded, not thrown.
    ''' </summary>
    Public Sub New()
        Me.Settings = "19200,N,8,1"
        Me.Handshaking = HandshakeConstants.comNone
        Me.InBufferSize = 1024
        Me.OutBufferSize = 1024

        'setup GNet package buffer object
        m_tGNetPlus.oPackage = New GNetBuffer()
        m_tGNet.oPackage = New GNetBuffer()

        m_oWinMsg = New clsWinMsg()
        ReDim m_szPortClass(256)
        Try
            m_oSerialPort.ReadTimeout = GNetTimeout
            m_oSerialPort.WriteTimeout = GNetTimeout
        Catch oEx As Exception
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
            m_oLastError = oEx
        End Try
    End Sub

    ''' <summary>
    ''' CRC-16 with start value &amp;HFFFF and reflected polynomial &amp;HA001, over iLength bytes
    ''' from iStart; iLength -1, or a length that is too large, means up to the end. Query and the
    ''' parser both leave the SOH out of the span and place the result high byte first.
    ''' </summary>
    Private Function GNetCRC16(ByRef bBuffer() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Integer
        Dim i, j As Integer
        Dim CRC As Integer = &HFFFF

        j = (bBuffer.Length - iStart)
        If iLength = -1 Or iLength > j Then iLength = j

        For i = iStart To (iStart + iLength - 1)
            CRC = CRC Xor bBuffer(i)
            For j = 0 To 7
                If (CRC And &H1) Then
                    CRC = ((CRC >> 1) Xor &HA001)
                Else
                    CRC = CRC >> 1
                End If
            Next
        Next

        GNetCRC16 = CRC
    End Function

    ''' <summary>
    ''' Sum of the bytes modulo 256, so &amp;H80 and &amp;H90 give &amp;H10. Used for the optional
    ''' GNet text checksum.
    ''' </summary>
    Private Function GNetChkSum(ByRef bBuffer() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Byte
        Dim i, iRet As Integer
        Dim j As Integer

        j = (bBuffer.Length - iStart)
        If iLength = -1 Or iLength > j Then iLength = j

        For i = iStart To (iStart + iLength - 1)
            iRet = iRet + bBuffer(i)
            iRet = (iRet And &HFF)
        Next
        GNetChkSum = iRet
    End Function

    ''' <summary>
    ''' Returns the port number at Index in the sorted list, or 0 past its end. Index 0 rescans with
    ''' PortFilter unless NumOfPorts has just run, so enumerate from 0 upward.
    ''' </summary>
    Public Function EnumCommPortNum(ByVal Index As Integer, ByVal PortFilter As String) As Short
        Dim iRet As Short = 0
        If Index = 0 Then
            If m_bSkipListPorts = False Then Me.NumOfPorts(PortFilter)
            m_bSkipListPorts = False
        End If
        If Index < m_iPortsCount Then iRet = m_nPorts(Index)
        Return iRet
    End Function

    ''' <summary>
    ''' Same as the filtered overload, but the rescan uses no filter.
    ''' </summary>
    Public Function EnumCommPortNum(ByVal Index As Integer) As Short
        Dim iRet As Short = 0
        If Index = 0 Then
            If m_bSkipListPorts = False Then Me.NumOfPorts()
            m_bSkipListPorts = False
        End If
        If Index < m_iPortsCount Then iRet = m_nPorts(Index)
        Return iRet
    End Function

    ''' <summary>
    ''' Like EnumCommPortNum but formats the number, so 3 becomes "COM3"; returns Nothing past the
    ''' end.
    ''' </summary>
    Public Function EnumCommPort(ByVal Index As Integer, ByVal PortFilter As String) As String
        Dim szRet As String = Nothing
        If Index = 0 Then
            If m_bSkipListPorts = False Then Me.NumOfPorts(PortFilter)
            m_bSkipListPorts = False
        End If
        If Index < m_iPortsCount Then szRet = Format(m_nPorts(Index), "COM0")
        Return szRet
    End Function

    Public Function EnumCommPort(ByVal Index As Integer) As String
        Dim szRet As String = Nothing
        If Index = 0 Then
            If m_bSkipListPorts = False Then Me.NumOfPorts()
            m_bSkipListPorts = False
        End If
        If Index < m_iPortsCount Then szRet = Format(m_nPorts(Index), "COM0")
        Return szRet
    End Function

    ''' <summary>
    ''' Class recorded by the last scan for that port number; Nothing for numbers outside 1 to 256
    ''' or for ports that were not found.
    ''' </summary>
    Public Function CommPortClass(ByVal CommPort As Integer) As String
        Dim szClass As String = Nothing
        Select Case CommPort
            Case 1 To 256 : szClass = m_szPortClass(CommPort)
        End Select
        Return szClass
    End Function

    ''' <summary>
    ''' Accepts a name such as "COM3:" or "COM3". The characters after the first three must form a
    ''' number, otherwise the result is Nothing.
    ''' </summary>
    Public Function CommPortClass(ByVal CommPort As String) As String
        Dim iPort As Integer
        Dim szClass As String = Nothing

        CommPort = Replace(CommPort, ":", "")
        Try
            iPort = Convert.ToInt16(CommPort.Substring(3))
        Catch oEx As Exception
            iPort = -1
        End Try
        Select Case iPort
            Case 1 To 256 : szClass = m_szPortClass(iPort)
        End Select
        Return szClass
    End Function

    ''' <summary>
    ''' Scans the active driver keys under HKEY_LOCAL_MACHINE\Drivers\Active and lists every entry
    ''' whose Name starts with COM. It records each port's class, sorts the list and returns the
    ''' count.
    ''' </summary>
    Public Function NumOfPorts() As Integer
        Dim i, j As Integer
        Dim iPos As Integer
        Dim iIndex As Integer
        Dim nPortNum As Short
        Dim oRegKey As Microsoft.Win32.RegistryKey
        Dim oSubKey As Microsoft.Win32.RegistryKey
        Dim sRegKey As String
        Dim sRegName As String
        Dim szClass As String

        m_iPortsCount = 0
        ' CreateSubKey opens the key, creating it if it is absent.
        oRegKey = Registry.LocalMachine.CreateSubKey("Drivers\Active")
        ReDim m_szPortClass(256)
        If Not (oRegKey Is Nothing) Then
            Dim sSubKey() As String
            sSubKey = oRegKey.GetSubKeyNames()
            For j = 0 To (sSubKey.Length - 1)
                oSubKey = oRegKey.CreateSubKey(sSubKey(j))
                If Not (oSubKey Is Nothing) Then
                    Try
                        sRegName = oSubKey.GetValue("Name")
                        sRegKey = oSubKey.GetValue("Key")
                    Catch oEx As Exception
                        sRegName = Nothing
                        sRegKey = Nothing
                    End Try
                    oSubKey.Close()
                Else
                    sRegName = Nothing
                    sRegKey = Nothing
                End If

                If sRegName IsNot Nothing AndAlso sRegKey IsNot Nothing Then
                    szClass = Nothing
                    ' The class is the text between the first and second backslash of the Key
                    ' value: for "Drivers\BuiltIn\Serial", InStr gives 8 and 16, and Substring(8,
                    ' 7) is "BuiltIn". A Key with fewer than two backslashes gives no class.
                    iPos = InStr(sRegKey, "\")
                    If iPos <> -1 Then
                        iIndex = InStr((iPos + 1), sRegKey, "\")
                    End If
                    If ((iPos <> 0) And iIndex > iPos) Then
                        szClass = sRegKey.Substring(iPos, iIndex - iPos - 1)
                    End If

                    nPortNum = -1
                    ' Names look like "COM3:"; the colon is dropped and the rest is parsed as the
                    ' port number.
                    If (sRegName.Substring(0, 3) = "COM") Then
                        sRegName = sRegName.Replace(":", "")
                        nPortNum = Convert.ToInt16(sRegName.Substring(3))
                        m_nPorts(m_iPortsCount) = nPortNum
                        m_iPortsCount += 1
                    End If
                    If nPortNum > 0 And nPortNum <= 256 Then
                        m_szPortClass(nPortNum) = szClass
                    End If
                End If
            Next j
            oRegKey.Close()
        End If

        ' Exchange sort into ascending port order.
        If (m_iPortsCount > 0) Then
            For j = 0 To (m_iPortsCount - 1)
                For i = (j + 1) To (m_iPortsCount - 1)
                    If (m_nPorts(j) > m_nPorts(i)) Then
                        nPortNum = m_nPorts(j)
                        m_nPorts(j) = m_nPorts(i)
                        m_nPorts(i) = nPortNum
                    End If
                Next i
            Next j

            ' Lets the next EnumCommPort or EnumCommPortNum call with Index 0 reuse this scan.
            m_bSkipListPorts = True
        End If
        Return m_iPortsCount
    End Function

    ''' <summary>
    ''' Like NumOfPorts, but lists only ports whose class passes PortFilter: a semicolon list of
    ''' class names in which a leading ! excludes. Matching is a case-insensitive substring test
    ''' against the joined list. Example: "Serial;!USB" builds ";Serial;" and ";!USB;". Class "USB"
    ''' is excluded, "Serial" is listed, and a class not found in ";Serial;" is left out because an
    ''' include list exists. Classes are still recorded for filtered-out ports.
    ''' </summary>
    Public Function NumOfPorts(ByVal PortFilter As String) As Integer
        Dim bMatch As Boolean = False
        Dim i, j As Integer
        Dim iPos As Integer
        Dim iIndex As Integer
        Dim nPortNum As Short
        Dim oRegKey As Microsoft.Win32.RegistryKey
        Dim oSubKey As Microsoft.Win32.RegistryKey
        Dim sRegKey As String
        Dim sRegName As String
        Dim szIDLine As String = ""
        Dim szMatchPort As String = ""
        Dim szNotMatchPort As String = ""

        ReDim m_szPortClass(256)

        PortFilter &= ";"
        szIDLine = PortFilter

        Dim sList() As String = Split(szIDLine, ";")
        For i = 0 To sList.Length - 1
            If Left(sList(i), 1) = "!" Then
                szNotMatchPort += ";" + sList(i)
            ElseIf sList(i).Length > 0 Then
                szMatchPort += ";" + sList(i)
            End If
        Next i

        ' bMatch is True when either list has an entry; with an empty filter, every COM port is
        ' listed.
        If szMatchPort.Length > 0 Then
            szMatchPort = szMatchPort + ";"
            bMatch = True
        End If
        If szNotMatchPort.Length > 0 Then
            szNotMatchPort = szNotMatchPort + ";"
            bMatch = True
        End If

        m_iPortsCount = 0
        oRegKey = Registry.LocalMachine.CreateSubKey("Drivers\Active")
        If ( _
          Not (oRegKey Is Nothing)) Then
            Dim sSubKey() As String
            sSubKey = oRegKey.GetSubKeyNames()
            For j = 0 To (sSubKey.Length - 1)
                oSubKey = oRegKey.CreateSubKey(sSubKey(j))

                If Not (oSubKey Is Nothing) Then
                    Try
                        sRegName = oSubKey.GetValue("Name").ToString
                        sRegKey = oSubKey.GetValue("Key").ToString
                    Catch ex As Exception
                        sRegName = Nothing
                        sRegKey = Nothing
                    End Try

                    oSubKey.Close()
                Else
                    sRegName = Nothing
                    sRegKey = Nothing
                End If

                If Not (sRegName Is Nothing Or sRegKey Is Nothing) Then
                    Dim sClass As String
                    Dim bEnable As Boolean

                    sClass = Nothing
                    iPos = InStr(sRegKey, "\")
                    If iPos <> -1 Then
                        iIndex = InStr((iPos + 1), sRegKey, "\")
                        If (iIndex > iPos) Then
                            sClass = sRegKey.Substring(iPos, iIndex - iPos - 1)
                        End If
                    End If

                    bEnable = False
                    If (sRegName.Substring(0, 3) = "COM") Then
                        If bMatch Then
                            If szNotMatchPort.Length = 0 OrElse _
                                    (InStr(szNotMatchPort, "!" + sClass, CompareMethod.Text) <= 0) Then
                                If szMatchPort.Length > 0 Then
                                    bEnable = InStr(szMatchPort, sClass, CompareMethod.Text) > 0
                                Else
                                    bEnable = True
                                End If

                            End If

                        Else
                            bEnable = True
                        End If
                    End If

                    nPortNum = -1
                    If (sRegName.Substring(0, 3) = "COM") Then
                        sRegName = sRegName.Replace(":", "")
                        nPortNum = Convert.ToInt16(sRegName.Substring(3))
                    End If

                    If bEnable Then
                        m_nPorts(m_iPortsCount) = nPortNum
                        m_iPortsCount += 1
                    End If

                    If nPortNum > 0 And nPortNum <= 256 Then
                        m_szPortClass(nPortNum) = sClass
                    End If
                End If
            Next j

            oRegKey.Close()
        End If

        If (m_iPortsCount > 0) Then
            For j = 0 To (m_iPortsCount - 1)
                For i = (j + 1) To (m_iPortsCount - 1)
                    If (m_nPorts(j) > m_nPorts(i)) Then
                        nPortNum = m_nPorts(j)
                        m_nPorts(j) = m_nPorts(i)
                        m_nPorts(i) = nPortNum
                    End If
                Next i
            Next j

            m_bSkipListPorts = True
        End If

        Return m_iPortsCount
    End Function

    ''' <summary>
    ''' Text for the current error code. IDS_MF_ERR_OK gives Nothing, and the generic unknown cases
    ''' append the stored exception's text when there is one.
    ''' </summary>
    Public Function GNetErrorCodeStr() As String
        Dim szError As String
        Select Case m_iGNetErrorCode
            Case GNetErrorConstants.IDS_MF_ERR_OK : szError = Nothing
            Case GNetErrorConstants.IDS_MF_ERR_CRCNZ : szError = "CRC Not Zero"
            Case GNetErrorConstants.IDS_MF_ERR_CRC : szError = "CRC Error"
            Case GNetErrorConstants.IDS_MF_ERR_EMPTY : szError = "Empty"
            Case GNetErrorConstants.IDS_MF_ERR_AUTH : szError = "Authentication Error"
            Case GNetErrorConstants.IDS_MF_ERR_PTY : szError = "Parity Error"
            Case GNetErrorConstants.IDS_MF_ERR_CODE : szError = "Code Error"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWN : szError = "Unknown"
            Case GNetErrorConstants.IDS_MF_ERR_SERNR : szError = "Sernr Error"
            Case GNetErrorConstants.IDS_MF_ERR_KEY : szError = "Key Error"
            Case GNetErrorConstants.IDS_MF_ERR_NOAUTH : szError = "Not Authenticate Error"
            Case GNetErrorConstants.IDS_MF_ERR_BITCOUNT : szError = "Bit Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_BYTECOUNT : szError = "Byte Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_IDLE : szError = "Idle"
            Case GNetErrorConstants.IDS_MF_ERR_TRANSFER : szError = "Transfer Error"
            Case GNetErrorConstants.IDS_MF_ERR_WRITE : szError = "Write Error"
            Case GNetErrorConstants.IDS_MF_ERR_INCR : szError = "Increment Error"
            Case GNetErrorConstants.IDS_MF_ERR_DECR : szError = "Decrement Error"
            Case GNetErrorConstants.IDS_MF_ERR_READ : szError = "Read Error"
            Case GNetErrorConstants.IDS_MF_ERR_ORVERFLOW : szError = "Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_POLLING : szError = "Polling"
            Case GNetErrorConstants.IDS_MF_ERR_FRAMING : szError = "Framing Error"
            Case GNetErrorConstants.IDS_MF_ERR_ACCESS : szError = "Access Error"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWNCMD : szError = "Unknown Command"
            Case GNetErrorConstants.IDS_MF_ERR_COLLISION : szError = "Collision Error"
            Case GNetErrorConstants.IDS_MF_ERR_INIT : szError = "Initialize Error"
            Case GNetErrorConstants.IDS_MF_ERR_INTERFACE : szError = "Interface Error"
            Case GNetErrorConstants.IDS_MF_ERR_TIMEOUT : szError = "Access Timeout"
            Case GNetErrorConstants.IDS_MF_ERR_NOBIT : szError = "No Bit Wise Anticollision"
            Case GNetErrorConstants.IDS_MF_ERR_MFUNKNOWN : szError = "Unknown"
            Case GNetErrorConstants.IDS_MF_ERR_QUIT : szError = "Quit"
            Case GNetErrorConstants.IDS_MF_ERR_NOTAG : szError = "No Tag Error"
            Case GNetErrorConstants.IDS_MF_ERR_CHKFAILED : szError = "Check Failed"
            Case GNetErrorConstants.IDS_MF_ERR_COMP : szError = "Check Comp Error"
            Case GNetErrorConstants.IDS_MF_ERR_RXBUFOVER : szError = "Receive Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_SENDNR : szError = "Send Byte NR"
            Case GNetErrorConstants.IDS_MF_ERR_TXBUFOVER : szError = "Transmit Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_BAUDRATE : szError = "Baudrate Not Support"
            Case GNetErrorConstants.IDS_MF_ERR_BAUD_REQ : szError = "Same Baudrate Required"
            Case GNetErrorConstants.IDS_MF_ERR_PARAM : szError = "Wrong Parameter Value"
            Case GNetErrorConstants.IDS_MF_ERR_BREAK : szError = "Break"
            Case GNetErrorConstants.IDS_MF_ERR_NY_IMP : szError = "NY Implemented"
            Case GNetErrorConstants.IDS_MF_ERR_NORC500 : szError = "No Mifare RC500"
            Case GNetErrorConstants.IDS_MF_ERR_RC500NOTAUTH : szError = "Mifrare RC500 Not Authenticate"
            Case GNetErrorConstants.IDS_MF_ERR_DESMODE : szError = "Wrong DES Mode"
            Case GNetErrorConstants.IDS_MF_ERR_HOSTAUTH : szError = "Host Authenticate Failed"
            Case GNetErrorConstants.IDS_MF_ERR_LOADMODE : szError = "Wrong Load Mode"
            Case GNetErrorConstants.IDS_MF_ERR_DESKEY : szError = "Wrong DES Key"
            Case GNetErrorConstants.IDS_MF_ERR_KEYLOAD : szError = "Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_FIFOBUF : szError = "FIFO Buffer Error"
            Case GNetErrorConstants.IDS_MF_ERR_ADDRESS : szError = "Address Error"
            Case GNetErrorConstants.IDS_MF_ERR_DES_KEYLOAD : szError = "DES Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_SEL_CNT : szError = "Wrong Select CNT"
            Case GNetErrorConstants.IDS_MF_ERR_TESTMODE : szError = "Wrong Test Mode"
            Case GNetErrorConstants.IDS_MF_ERR_TEST : szError = "Test Failed"
            Case GNetErrorConstants.IDS_MF_ERR_TIMEOUTCOUNT : szError = "Timeout Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_CMDABORT : szError = "Command Abort"
            Case GNetErrorConstants.IDS_MF_ERR_INVALID_BASE : szError = "Invalid Base"
            Case GNetErrorConstants.IDS_MF_ERR_RC500_RESET : szError = "Mifare RC500 Reset"
            Case GNetErrorConstants.IDS_MF_ERR_WRONG_VALUE : szError = "Wrong Value"
            Case GNetErrorConstants.IDS_MF_ERR_VALUE : szError = "Value Error"
            Case GNetErrorConstants.IDS_MF_ERR_SAK : szError = "SAK Error"
            Case GNetErrorConstants.IDS_MF_ERR_DENY : szError = "Deny"
            Case GNetErrorConstants.IDS_MF_ERR_ILLEGAL : szError = "Illegal"
            Case GNetErrorConstants.IDS_MF_ERR_OVERRUN : szError = "Overrun"
            Case GNetErrorConstants.IDS_MF_ERR_CRC_ERROR : szError = "CRC Error"
            Case GNetErrorConstants.IDS_MF_ERR_OUTOFMEM : szError = "Out of memory"
            Case GNetErrorConstants.IDS_MF_ERR_OUTOFRANGE : szError = "Out of range"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWN_ERROR : szError = "Unknown"
            Case GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                If m_oLastError Is Nothing Then
                    szError = "Unknown Error"
                Else
                    szError = "Unknown Error(" & m_oLastError.ToString & ")"
                End If
            Case GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE : szError = "Port Closed"
            Case GNetErrorConstants.IDS_GNET_ERR_TIMEOUT : szError = "Communication Timeout"
            Case GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE : szError = "Lost Bytes"
            Case GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE : szError = "Out Of Size"
            Case GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR : szError = "GNetPlus CRC16/GNet CheckSum Error"
            Case GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE : szError = "Waiting the Command Finish"
            Case GNetErrorConstants.IDS_GNET_ERR_USERCANCEL : szError = "User Cancel"
            Case Else
                If m_oLastError Is Nothing Then
                    szError = "Unknown"
                Else
                    szError = "Unknown(" & m_oLastError.ToString & ")"
                End If
        End Select

        Return szError
    End Function

    Public Function GNetErrorCode() As GNetErrorConstants
        Return m_iGNetErrorCode
    End Function

    ''' <summary>
    ''' Reverses the byte order by shifting each low byte out of Value and into the bottom of the
    ''' result: &amp;H1122334455667788 becomes &amp;H8877665544332211.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Long) As Long
        Dim i As Integer
        Dim iSwapValue As Long = 0

        For i = 0 To 7
            iSwapValue <<= 8
            iSwapValue = iSwapValue Or (Value And &HFF)
            Value >>= 8
        Next

        Return iSwapValue
    End Function

    ''' <summary>
    ''' Same for four bytes: &amp;H11223344 becomes &amp;H44332211.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Integer) As Integer
        Dim i As Integer
        Dim iSwapValue As Integer = 0

        For i = 0 To 3
            iSwapValue <<= 8
            iSwapValue = iSwapValue Or (Value And &HFF)
            Value >>= 8
        Next

        Return iSwapValue
    End Function

    ''' <summary>
    ''' Two bytes: &amp;H1234 becomes &amp;H3412.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Short) As Short
        Dim i As Integer
        Dim iSwapValue As Short = 0

        For i = 0 To 1
            iSwapValue <<= 8
            iSwapValue = iSwapValue Or (Value And &HFFS)
            Value >>= 8
        Next
        Return (iSwapValue)
    End Function

    Public Property CommMonitorType() As CommMonitorTypeConstants
        Get
            Return m_iCommMonitorType
        End Get
        Set(ByVal Value As CommMonitorTypeConstants)
            m_iCommMonitorType = Value
        End Set
    End Property

    ''' <summary>
    ''' A failure in this setter is recorded in m_iGNetErrorCode and m_oLastError instead of being
    ''' thrown; the same holds for DTREnable, RTSEnable, PortName and the timeout setters.
    ''' </summary>
    Public Property Break() As Boolean
        Get
            Return m_oSerialPort.BreakState
        End Get
        Set(ByVal [Value] As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.BreakState = Value
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The holding states are cached by the PinChanged handler, so they change only when the driver
    ''' reports a pin change.
    ''' </summary>
    Public ReadOnly Property CDHolding() As Boolean
        Get
            Return m_bCDHolding
        End Get
    End Property

    Public ReadOnly Property CommEvent() As CommEventConstants
        Get
            Return m_iCommEvent
        End Get
    End Property

    ''' <summary>
    ''' The getter parses the number out of the port name: "COM3:" gives 3, and a name that does not
    ''' start with COM gives -1.
    ''' </summary>
    Public Property CommPort() As Short
        Get
            Dim sPortName As String
            Dim nCommPort As Short = -1
            sPortName = m_oSerialPort.PortName
            If (sPortName.Substring(0, 3) = "COM") Then
                sPortName = sPortName.Replace(":", "")
                nCommPort = Convert.ToInt16(sPortName.Substring(3))
            End If
            Return (nCommPort)
        End Get
        Set(ByVal Value As Short)
            ' An open port is closed first, because SerialPort refuses a new name while it is
            ' open; the format "COM0:" turns 3 into "COM3:".
            Dim bChangePort As Boolean = True
            'Close Port before set Comm port
            If m_oSerialPort.IsOpen Then
                m_oSerialPort.Close()
                bChangePort = Not (m_oSerialPort.IsOpen)
            End If
            'Setup new port name;
            If bChangePort Then
                m_oSerialPort.PortName = Format(Value, "COM0:")
            End If
        End Set
    End Property

    Public Property PortName() As String
        Get
            Return m_oSerialPort.PortName
        End Get
        Set(ByVal Value As String)
            ' Adds the colon when it is missing, so "COM3" and "COM3:" set the same name.
            If Right(Value, 1) <> ":" Then Value += ":"

            'Close Port before set Comm port
            If m_oSerialPort.IsOpen Then m_oSerialPort.Close()

            'Setup new port name;
            Try
                m_oSerialPort.PortName = Value
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
        End Set
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return m_bCTSHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean
        Get
            Return m_bDSRHolding
        End Get
    End Property

    Public Property DTREnable() As Boolean
        Get
            Return m_oSerialPort.DtrEnable
        End Get
        Set(ByVal [Value] As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.DtrEnable = Value
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
        End Set
    End Property

    Public Property Handshaking() As HandshakeConstants
        Get
            Return m_iHandshaking
        End Get
        Set(ByVal [Value] As HandshakeConstants)
            ' The cast works because HandshakeConstants matches the Handshake values one for one.
            m_oSerialPort.Handshake = CType(Value, Handshake)
            m_iHandshaking = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the parser first so bytes still held by the driver are counted. The count is what Input
    ''' would return, which excludes frame bytes the parser took.
    ''' </summary>
    Public Property InBufferCount() As Integer
        Get
            Try
                With m_oSerialPort
                    If (.IsOpen AndAlso .BytesToRead > 0) Then Me.OnDataReceive()
                End With
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try

            Return m_oRxBuffer.GetSize
        End Get
        Set(ByVal [Value] As Integer)
            ' Only 0 does anything: it empties both the driver's input buffer and the local one.
            If ([Value] = 0) Then 'this is for clear buffer
                m_oSerialPort.DiscardInBuffer()
                m_oRxBuffer.Clear()
            End If
            'Else not support
        End Set
    End Property

    Public Property InBufferSize() As Integer
        Get
            Return m_iInBufferSize
        End Get
        Set(ByVal [Value] As Integer)
            ' Reopening through PortOpen also clears all parser state and received frames.
            If (m_oSerialPort.IsOpen) Then
                'Close Port
                Me.PortOpen = False
                m_iInBufferSize = [Value] 'Setup the buffer size
                Me.PortOpen = True
            Else
                m_iInBufferSize = [Value] 'Setup the buffer size
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the port's ReadTimeout directly; PortOpen overwrites it with GNetTimeout on
    ''' every open, and the same applies to OutputTimeout.
    ''' </summary>
    Public Property InputTimeout() As Integer
        Get
            Return m_oSerialPort.ReadTimeout
        End Get
        Set(ByVal [Value] As Integer)
            Try
                m_oSerialPort.ReadTimeout = [Value]
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the buffered non-frame bytes and removes them: a Byte array in binary mode, an ASCII
    ''' String in text mode. InputLen 0 takes everything, otherwise at most InputLen bytes are
    ''' taken. Returns Nothing when the buffer is empty.
    ''' </summary>
    Public ReadOnly Property Input() As Object
        Get
            Dim oInput As Object = Nothing
            Dim bDataBuff() As Byte

            m_oLastError = Nothing

            'by force receive if Ring Byte > 0 to fixed the bad serial driver( i mean some TinnCore/FemtoCore devices)
            Try
                With m_oSerialPort
                    If (.IsOpen AndAlso .BytesToRead > 0) Then Me.OnDataReceive()
                End With
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try

            Try
                If (InputMode = InputModeConstants.comInputModeBinary) Then
                    bDataBuff = Nothing
                    If m_iInputLen = 0 Then
                        m_oRxBuffer.Take(bDataBuff)
                    Else
                        ' The array is sized to min(InputLen, buffered) so that Take, which is all
                        ' or nothing, can succeed with fewer than InputLen bytes. With 3 buffered
                        ' and InputLen 10, the array has 3 slots and Take copies 3.
                        If m_oRxBuffer.GetSize() > 0 Then ReDim bDataBuff(Math.Min(m_iInputLen, m_oRxBuffer.GetSize()) - 1)
                        m_oRxBuffer.Take(bDataBuff, 0, m_iInputLen)
                    End If
                    oInput = bDataBuff
                Else
                    Dim str As String = Nothing
                    If m_iInputLen = 0 Then
                        m_oRxBuffer.Take(str)
                    Else
                        m_oRxBuffer.Take(str, m_iInputLen)
                    End If
                    oInput = str
                End If
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
            Return oInput
        End Get
    End Property

    Public Property InputLen() As Integer
        Get
            InputLen = m_iInputLen
        End Get
        Set(ByVal [Value] As Integer)
            m_iInputLen = [Value]
        End Set
    End Property

    Public Property NullDiscard() As Boolean
        Get
            NullDiscard = m_oSerialPort.DiscardNull
        End Get
        Set(ByVal [Value] As Boolean)
            m_oSerialPort.DiscardNull = [Value]
        End Set
    End Property

    ''' <summary>
    ''' Reads the driver's pending output count; setting 0 discards that output, and other values
    ''' are ignored.
    ''' </summary>
    Public Property OutBufferCount() As Integer
        Get
            OutBufferCount = m_oSerialPort.BytesToWrite
        End Get
        Set(ByVal [Value] As Integer)
            If ([Value] = 0) Then
                'this is for clear buffer
                m_oSerialPort.DiscardOutBuffer()
            End If
        End Set
    End Property

    Public Property OutBufferSize() As Integer
        Get
            Return m_iOutBufferSize
        End Get
        Set(ByVal [Value] As Integer)
            If (m_oSerialPort.IsOpen) Then
                'Close Port
                Me.PortOpen = False
                m_iOutBufferSize = [Value] 'Setup the buffer size
                Me.PortOpen = True
            Else
                m_iOutBufferSize = [Value] 'Setup the buffer size
            End If
        End Set
    End Property

    Public Property OutputTimeout() As Integer
        Get
            Return m_oSerialPort.WriteTimeout
        End Get
        Set(ByVal [Value] As Integer)
            Try
                m_oSerialPort.WriteTimeout = [Value]
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Writes a Byte array, a String as ASCII, or a single Byte; a value of any other type is
    ''' dropped without an error. A closed port sets IDS_GNET_ERR_PORTCLOSE.
    ''' </summary>
    Public WriteOnly Property Output() As Object
        Set(ByVal [Value] As Object)
            Dim bOutValue() As Byte = Nothing
            Dim bEnable As Boolean = True

            m_oLastError = Nothing

            If TypeOf [Value] Is Byte() Then
                bOutValue = CType([Value], Byte())
            ElseIf TypeOf [Value] Is String Then
                bOutValue = m_oEncode.GetBytes(CType([Value], String))
            ElseIf TypeOf [Value] Is Byte Then
                ReDim bOutValue(0)
                bOutValue(0) = CType([Value], Byte)
            Else
                bEnable = False
            End If

            If m_oSerialPort.IsOpen Then
                Try
                    If bEnable Then
                        m_oSerialPort.Write(bOutValue, 0, bOutValue.Length)
                        If ( _
                            (m_iCommMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0) Then
                            RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, _
                                CommMonitorEventConstants.comEvOutput, bOutValue)
                        End If
                    End If
                Catch oEx As Exception
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = oEx
                End Try
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
            End If
        End Set
    End Property

    ''' <summary>
    ''' The port stores this as a byte, so only characters with a one-byte code round-trip.
    ''' </summary>
    Public Property ParityReplace() As Char
        Get
            ParityReplace = Chr(m_oSerialPort.ParityReplace)
        End Get
        Set(ByVal [Value] As Char)
            m_oSerialPort.ParityReplace = CByte(Asc([Value]))
        End Set
    End Property

    ''' <summary>
    ''' Closing throws away every partly or fully received frame and waits 150 ms before any reopen.
    ''' Opening sets ReceivedBytesThreshold to 1, so DataReceived fires as soon as any byte arrives.
    ''' </summary>
    Public Property PortOpen() As Boolean
        Get
            Return m_oSerialPort.IsOpen
        End Get
        Set(ByVal [Value] As Boolean)
            m_oLastError = Nothing
            Try
                'Close it before open or restart
                If m_oSerialPort.IsOpen Then
                    m_oSerialPort.Close()
                    m_oGNetBuffer.Clear() 'Clear RxBuffer
                    m_oRxBuffer.Clear() 'Clear RxBuffer
                    m_oGNetBuffer.Clear()
                    m_tGNetPlus.bCheckSum = False
                    m_tGNetPlus.bReceived = False
                    m_tGNetPlus.oPackage.Clear()
                    m_tGNet.bCheckSum = False
                    m_tGNet.bReceived = False
                    m_tGNet.oPackage.Clear()
                    Thread.Sleep(150)
                End If

                If [Value] Then
                    ReDim m_bRxBuffer((m_iInBufferSize + 1151) And Not (256 - 1)) 'Round to next 256 bytes
                    With m_oSerialPort
                        .Open()

                        ' The guards and the parser state start fresh for the new session.
                        m_iEnterDataReceived = 0

                        m_iReceiveAction = OnReceivedConstants.OnReceived_None
                        m_bIsOnDataReceived = False

                        .ReceivedBytesThreshold = 1
                        Try
                            .ReadTimeout = GNetTimeout
                            .WriteTimeout = GNetTimeout
                        Catch oEx As Exception
                        End Try
                    End With
                End If
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
        End Set
    End Property

    Public Property RTSEnable() As Boolean
        Get
            Return m_oSerialPort.RtsEnable
        End Get
        Set(ByVal [Value] As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.RtsEnable = [Value]
            Catch oEx As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = oEx
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Builds the "baud,parity,data,stop" form, such as "19200,N,8,1".
    ''' </summary>
    Public Property Settings() As String
        Get
            Dim sBuffer As New System.Text.StringBuilder()
            Dim bError As Boolean = False
            With m_oSerialPort
                sBuffer.Append(.BaudRate)
                Select Case .Parity
                    Case Parity.Even : sBuffer.Append(",E,")
                    Case Parity.Mark : sBuffer.Append(",M,")
                    Case Parity.None : sBuffer = sBuffer.Append(",N,")
                    Case Parity.Odd : sBuffer = sBuffer.Append(",O,")
                    Case Parity.Space : sBuffer = sBuffer.Append(",S,")
                    Case Else : bError = True
                End Select
                sBuffer.Append(.DataBits)
                Select Case .StopBits
                    Case StopBits.One : sBuffer.Append(",1")
                    Case StopBits.OnePointFive : sBuffer.Append(",1.5")
                    Case StopBits.Two : sBuffer.Append(",2")
                    Case Else : bError = True
                End Select
            End With
            Return sBuffer.ToString()
        End Get
        Set(ByVal [Value] As String)
            ' Each comma-separated item is classed by its value, not its position: 1, 1.5 and 2
            ' set stop bits, 4 to 8 set data bits, any other number sets the baud rate, and text
            ' sets parity by its first letter. So "8,N,1,9600" also works, while baud rates of 1,
            ' 2, or 4 to 8 cannot be set.
            If ([Value] IsNot Nothing AndAlso [Value].Length > 0) Then
                Dim d As Double
                Dim i As Integer
                Dim s() As String = Split([Value], ",")

                With m_oSerialPort
                    For i = 0 To s.Length - 1
                        If IsNumeric(s(i)) Then
                            d = Convert.ToDouble(s(i))
                            Select Case d
                                Case 1.0 : .StopBits = StopBits.One
                                Case 1.5 : .StopBits = StopBits.OnePointFive
                                Case 2.0 : .StopBits = StopBits.Two
                                Case 4.0 To 8.0 : .DataBits = CByte(d) 'since most of port can run 8 data bit
                                Case Else : .BaudRate = CInt(d)
                            End Select
                        Else
                            Dim sParity As String
                            sParity = Left(s(i).ToUpper(), 1)
                            Select Case sParity
                                Case "E" : .Parity = Parity.Even
                                Case "M" : .Parity = Parity.Mark
                                Case "N" : .Parity = Parity.None
                                Case "O" : .Parity = Parity.Odd
                                Case "S" : .Parity = Parity.Space
                            End Select
                        End If
                    Next i
                End With
            End If
        End Set
    End Property

    Public Property SThreshold() As Integer
        Get
            Return 0
        End Get
        Set(ByVal [Value] As Integer)
            'Do nothing
        End Set
    End Property

#Region "User Commands"
    'GNET COMMAND construction
    '<STX> + Optional Fields() + <CR>
    '<SOH> + Address Field(1 byte) + Function Code(1 byte) + Length Field(1 byte) + Data Field(0..255 bytes) + CRC16 Field(2 bytes)

    Private Structure t_GNetPackage
        ''' <summary>
        ''' Result slot for one protocol. The parser sets bReceived when a frame completes, and the
        ''' command clears it before each send. For GNetPlus, bCheckSum is the CRC result; for GNet,
        ''' the command first sets it to ask for a checksum and the parser replaces it with the
        ''' result of the check.
        ''' </summary>
        Public bReceived As Boolean
        Public bCheckSum As Boolean
        Public oPackage As GNetBuffer
    End Structure

    ''' <summary>
    ''' A ByteBuffer that holds one stored GNetPlus frame. Its readers take the data field at fixed
    ''' offset 3 regardless of LBound, and they never remove bytes.
    ''' </summary>
    Private Class GNetBuffer
        Inherits ByteBuffer

        Public Overloads Function GNetCopyTo(ByRef Value As String) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            ' The size beyond the 5 framing bytes is the data length. A frame with no data keeps
            ' iLen at 5, the copy below then fails, and Value stays Nothing.
            If iLen > GNETPACKAGE_NODATASIZE Then iLen = iLen - GNETPACKAGE_NODATASIZE
            Value = Nothing
            If iLen > 0 Then
                ReDim oBuffer(iLen - 1)
                If Me.GNetCopyTo(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        Public Overloads Function GNetCopyTo(ByRef Value As String, ByVal iCopySize As Integer) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            Value = Nothing
            If iCopySize < iLen Then iLen = iCopySize

            If iLen > 0 Then
                ReDim oBuffer(iLen - 1)
                If Me.GNetCopyTo(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        Public Overloads Function GNetCopyTo(ByRef Value As Byte) As Boolean
            Dim oBuffer(0) As Byte

            GNetCopyTo = Me.GNetCopyTo(oBuffer, 0, 1)
            Value = oBuffer(0)
        End Function

        Public Overloads Function GNetCopyTo(ByRef Value As Short) As Boolean
            Dim oBuffer(1) As Byte

            GNetCopyTo = Me.GNetCopyTo(oBuffer, 0, 2)
            Value = BitConverter.ToInt16(oBuffer, 0)
        End Function

        Public Overloads Function GNetCopyTo(ByRef Value As Integer) As Boolean
            Dim oBuffer(3) As Byte

            GNetCopyTo = Me.GNetCopyTo(oBuffer, 0, 4)
            Value = BitConverter.ToInt32(oBuffer, 0)
        End Function

        Public Overloads Function GNetCopyTo(ByRef Value As Long) As Boolean
            Dim oBuffer(7) As Byte

            GNetCopyTo = Me.GNetCopyTo(oBuffer, 0, 8)
            Value = BitConverter.ToInt64(oBuffer, 0)
        End Function

        Public Overloads Function GNetCopyTo(ByRef Value() As Byte) As Boolean
            Return Me.GNetCopyTo(Value, 0, -1)
        End Function

        Public Overloads Function GNetCopyTo(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            Return Me.GNetCopyTo(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Copies the data field into Value. Success requires iLength to be no more than the data
        ''' length: with length byte 4, UBound is 8, and 3 + 4 &lt; 8 holds for a request of 4 but
        ''' not of 5. A longer request copies the whole data field, leaves the rest zero, sets
        ''' LostByte and returns False.
        ''' </summary>
        Public Overloads Function GNetCopyTo(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iSize As Integer
            Dim bRet As Boolean

            iSize = 0
            bRet = False
            'Check if the Value is null then buffer in buffer
            If Value Is Nothing Then 'byte[] = null
                'just copy data in replay buffer
                iSize = Me.GetSize()
                If iSize > GNETPACKAGE_NODATASIZE Then iSize -= GNETPACKAGE_NODATASIZE
                If iSize > 0 Then ReDim Value(iSize - 1)
            Else
                iSize = Value.Length
            End If

            'Check iLength
            If (iLength = -1) Then iLength = iSize 'Copy all data to Value
            'Check iLength (Copy Size) and iStart ( position)
            If (iStart + iLength) > iSize Then iLength = (iSize - iStart)

            m_bLostByte = True
            If iLength > 0 Then
                Array.Clear(Value, iStart, iLength)
                'Get the reply value, then dump buffer and sync the buffer pointer
                If (GNETPACKAGE_DATA + iLength) < UBound Then
                    'Get Reply command
                    Array.Copy(Buffer, GNETPACKAGE_DATA, Value, iStart, iLength)
                    m_bLostByte = False
                    bRet = True
                ElseIf UBound >= 5 Then
                    Array.Copy(Buffer, GNETPACKAGE_DATA, Value, iStart, UBound - GNETPACKAGE_DATA - 1)
                End If
            ElseIf iLength = 0 Then 'Write Nothing
                m_bLostByte = False
                bRet = True
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' Like GNetCopyTo, but reverses the bytes so a big-endian field reads correctly through
        ''' BitConverter. The number of bytes reversed is the frame's length byte less iStart. A
        ''' 4-byte data field read into an Integer reverses all four, so device bytes 00 00 01 02
        ''' become &amp;H102.
        ''' </summary>
        Public Overloads Function GNetRevCopyTo(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim bRet As Boolean = False
            Dim iLen As Integer

            bRet = Me.GNetCopyTo(Value, iStart, iLength)
            iLen = Buffer(GNETPACKAGE_LENGTH) - iStart
            If iLen > 1 Then Array.Reverse(Value, iStart, iLen)

            Return bRet
        End Function

        ''' <summary>
        ''' The text comes back in reverse character order.
        ''' </summary>
        Public Overloads Function GNetRevCopyTo(ByRef Value As String) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            If iLen > GNETPACKAGE_NODATASIZE Then iLen = iLen - GNETPACKAGE_NODATASIZE
            Value = Nothing
            If iLen > 0 Then
                ReDim oBuffer(iLen - 1)
                If Me.GNetRevCopyTo(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        Public Overloads Function GNetRevCopyTo(ByRef Value As String, ByVal iCopySize As Integer) As Boolean
            Dim iLen As Integer
            Dim oBuffer() As Byte

            iLen = GetSize()
            Value = Nothing
            If iCopySize < iLen Then iLen = iCopySize

            If iLen > 0 Then
                ReDim oBuffer(iLen - 1)
                If Me.GNetRevCopyTo(oBuffer, 0, iLen) Then
                    Value = m_oEncode.GetString(oBuffer, 0, iLen)
                    Return True
                End If
            End If
        End Function

        Public Overloads Function GNetRevCopyTo(ByRef Value As Byte) As Boolean
            Dim oBuffer(0) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(oBuffer, 0, 1)
            Value = oBuffer(0)
        End Function

        Public Overloads Function GNetRevCopyTo(ByRef Value As Short) As Boolean
            Dim oBuffer(1) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(oBuffer, 0, 2)
            Value = BitConverter.ToInt16(oBuffer, 0)
        End Function

        Public Overloads Function GNetRevCopyTo(ByRef Value As Integer) As Boolean
            Dim oBuffer(3) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(oBuffer, 0, 4)
            Value = BitConverter.ToInt32(oBuffer, 0)
        End Function

        Public Overloads Function GNetRevCopyTo(ByRef Value As Long) As Boolean
            Dim oBuffer(7) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(oBuffer, 0, 8)
            Value = BitConverter.ToInt64(oBuffer, 0)
        End Function

        Public Overloads Function GNetRevCopyTo(ByRef Value() As Byte) As Boolean
            Return Me.GNetRevCopyTo(Value, 0, -1)
        End Function

        Public Overloads Function GNetRevCopyTo(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            Return Me.GNetRevCopyTo(Value, iStart, -1)
        End Function

    End Class

    'For Mobile
    Public Sub GNetCancel()
        ' Only raises flags. The wait loops see them within about a millisecond and stop retrying.
        ' Both loops pump messages, so a UI handler can call this while a command waits.
        m_bGNet_Cancel = True
        m_bGNetPlus_Cancel = True
    End Sub

    ''' <summary>
    ''' True while any command is in progress, including one held up by a nested call through
    ''' DoEvents.
    ''' </summary>
    Public ReadOnly Property GNetBusy() As Boolean
        Get
            Return (m_iBusy <> 0)
        End Get
    End Property

    Public Property GNetPlusBufferSize() As Integer
        Get
            Return m_iGNetPlusBufferSize
        End Get
        Set(ByVal [Value] As Integer)
            ' Values 1 to 255 fit the one-byte length field; any other value resets to 128.
            Select Case [Value]
                'Package size is 1 to "MaxBuffer size" bytes
                Case 1 To 255 : m_iGNetPlusBufferSize = [Value]
                Case Else : m_iGNetPlusBufferSize = GNETPLUS_DEFALUT_PACKAGE_SIZE
            End Select
        End Set
    End Property

    Public Property GNetRetry() As Integer
        Get
            Return m_iGNetRetry
        End Get
        Set(ByVal [Value] As Integer)
            If ([Value] < 1) Then
                m_iGNetRetry = 1
            ElseIf ([Value] > 10) Then
                m_iGNetRetry = 10
            Else
                m_iGNetRetry = [Value]
            End If
        End Set
    End Property
#End Region

#Region "User Query Communciation Overloads"
    'Query
    Public Function Query(ByVal bFunction As Byte) As Boolean
        ' The Query overloads package one value as the data field: numbers in BitConverter's
        ' machine byte order, strings as ASCII, and no data at all for the bare function overload.
        Dim bParams As Byte() = Nothing
        Return Query(bFunction, bParams, -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParams() As Byte = New Byte(0) {}
        bParams(0) = Param
        Return Query(bFunction, bParams, -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return Query(bFunction, System.BitConverter.GetBytes(Param), -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return Query(bFunction, System.BitConverter.GetBytes(Param), -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return Query(bFunction, System.BitConverter.GetBytes(Param), -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return Query(bFunction, m_oEncode.GetBytes(Param), -1, 0)
    End Function
#End Region

#Region "User Query Communication"

    ''' <summary>
    ''' Sends one GNetPlus request to m_bCurAddr and waits for the reply, trying up to GNetRetry
    ''' times. The reply's data lands in m_oGNetPlusReply, and the full frame stays in m_tGNetPlus
    ''' for the device functions. The result is True only for a reply with a good CRC and function
    ''' byte ACK; a NAK puts the device's error byte in m_iGNetErrorCode. While another Query waits,
    ''' this fails with IDS_GNET_ERR_WAITCMDDONE.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByRef Params() As Byte, _
    Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean

        Dim i As Integer
        Dim bData As Byte()
        Dim bMonData As Byte()
        Dim bResult As Boolean = False

        'Start communication routine
        m_iBusy += 1
        ' Reset first, so a caller that reads GNetErrorCode after a success sees OK.
        m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
        m_oLastError = Nothing

        If ( _
            m_oSerialPort.IsOpen) Then
            m_bGNetPlus_Cancel = False
            ' A Query started from an event handler during another Query's DoEvents ends up here
            ' and fails at once, instead of mixing its reply with the first one's.
            If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) = 0 Then
                m_iGNetCMDMode = (m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus)

                'Prepare GNet Package
                If Params Is Nothing Then
                    iLength = 0
                    iStart = 0
                Else
                    ' An iStart past the end sends no data instead of failing.
                    If iStart >= Params.Length Then
                        iLength = 0
                        iStart = 0
                    Else
                        If iLength = -1 Then iLength = Params.Length
                        If (iStart + iLength) > Params.Length Then iLength = (Params.Length - iStart)
                    End If
                End If
                ' Only the low byte is kept, so a length of 300 becomes 44 and just 44 bytes are
                ' copied.
                iLength = (iLength And &HFF) 'the length must between 0...255

                ' The frame size is the data length plus 6: SOH, address, function, length, data
                ' and two CRC bytes. Three data bytes give 9.
                ReDim bData(iLength + 5)
                bData(0) = GNet_SOH 'Start of Host
                bData(1) = m_bCurAddr 'slave address
                bData(2) = bFunction 'function id
                bData(3) = iLength 'Data length of package
                'Copy Data
                If iLength > 0 Then Array.Copy(Params, iStart, bData, 4, iLength)

                'Calculate CRC16
                Dim iCRC16 As Integer

                ' The CRC covers address, function, length and data, starting after the SOH; this
                ' matches the receiver's check over the stored frame.
                iCRC16 = GNetCRC16(bData, iLength + 3, 1) 'iStar Include Length value
                bData(4 + iLength) = CByte(iCRC16 >> 8)
                bData(4 + iLength + 1) = CByte(iCRC16 And &HFF)
                ' The monitor setting is read once, so one command reports consistently even if
                ' CommMonitorType changes while it runs.
                Dim iCommMonitor As CommMonitorTypeConstants = m_iCommMonitorType
                For i = 1 To m_iGNetRetry
                    'Do Retry if require
                    m_tGNetPlus.bReceived = False

                    ' Set on each attempt so the next read starts the parser outside any frame.
                    m_bReSyncGNetPackage = True
                    If Not m_oSerialPort.IsOpen Then Exit For

                    Try
                        'SendPackaget
                        m_oSerialPort.Write(bData, 0, bData.Length)

                        ' One array serves both monitor events and is refilled before each, so a
                        ' change a handler makes to it does not reach the second event.
                        If (iCommMonitor <> CommMonitorTypeConstants.comMonitorNone) Then
                            bMonData = New Byte((iLength + 5)) {}
                            If (iCommMonitor And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                                Array.Copy(bData, bMonData, bData.Length)
                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, _
                                    CommMonitorEventConstants.comEvOutput, bMonData)
                            End If
                            If (iCommMonitor And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
                                Array.Copy(bData, bMonData, bData.Length)
                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNetPlus, _
                                    CommMonitorEventConstants.comEvOutput, bMonData)
                            End If
                            bMonData = Nothing 'free Monitor Data
                        End If
                    Catch oEx As Exception
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        m_oLastError = oEx
                        ' A failed write ends the retries; its error is kept, because the timeout
                        ' branch below does not overwrite it.
                        Exit For
                    End Try

                    'Wait for reply until receive all data or timeout
                    Dim iPrevTick As Integer
                    Dim iTimeOut As Integer
                    Dim iPrevCount As Integer

                    iPrevTick = Environment.TickCount
                    iTimeOut = Me.GNetTimeout
                    iPrevCount = m_iDataReceivedCount
                    ' The timeout restarts each time new bytes arrive, so it bounds the silence
                    ' between bytes rather than the whole reply. The elapsed time is taken modulo
                    ' 2^32, so the test keeps working when TickCount wraps.
                    Do While (((CLng(Environment.TickCount) - iPrevTick) And &HFFFFFFFFL) <= iTimeOut) _
                        AndAlso Not m_bGNetPlus_Cancel
                        ' Sleeps, then polls the driver directly, because DataReceived only posts
                        ' a message, which runs only when this thread pumps messages.
                        Thread.Sleep(1)
                        'Force to check if ReceiveData
                        'Buffer Slack Issue
                        'Patched 1.30
                        Try
                            With m_oSerialPort
                                If (.IsOpen AndAlso .BytesToRead > 0) Then Me.OnDataReceive()
                            End With
                        Catch oEx As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = oEx
                        End Try
                        If iPrevCount <> m_iDataReceivedCount Then
                            iPrevTick = Environment.TickCount
                            iPrevCount = m_iDataReceivedCount
                        Else
                            ' DoEvents runs only while no new data has come. It keeps the UI
                            ' responsive and lets posted WM_GNET_EVENT messages and GNetCancel
                            ' calls run.
                            Application.DoEvents()
                        End If

                        ' Exit For leaves the retry loop, not just the wait, so any stored frame
                        ' ends the command, even one with a bad CRC.
                        If m_tGNetPlus.bReceived Then Exit For
                    Loop

                    If m_bGNetPlus_Cancel Then Exit For 'cancel Retry

                    'Retry Delay if not NDRE
                    If i < m_iGNetRetry Then Thread.Sleep(50)
                Next

                If m_bGNetPlus_Cancel Then
                    bResult = False
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                ElseIf m_tGNetPlus.bReceived Then
                    If (m_tGNetPlus.bCheckSum) Then
                        Dim iErrCode As Integer 'unknown type due to more data type feature

                        'Process Data Query
                        m_bCurAddr = m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_ADDR)

                        m_oGNetPlusReply.Clear() 'clear last reply value
                        ' The data length is the frame size less the 5 framing bytes: a reply with
                        ' length byte 2 is 7 bytes long, which gives 2.
                        Dim iDataSize As Integer = m_tGNetPlus.oPackage.GetSize - GNETPACKAGE_NODATASIZE
                        If iDataSize > 0 Then
                            ' AllocMem sizes the reply buffer so GNetCopyTo can write into its
                            ' array starting at index 0.
                            m_oGNetPlusReply.AllocMem(iDataSize)
                            m_tGNetPlus.oPackage.GNetCopyTo(m_oGNetPlusReply.Buffer, m_oGNetPlusReply.LBound, iDataSize)
                        End If

                        If m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_FUNCTION) = GNet_ACK Then 'check ACK
                            bResult = True 'Success
                        ElseIf (m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_FUNCTION) = GNet_NAK) Then 'check NAK
                            ' GNetCopyTo into an Integer reads up to four data bytes. A one-byte
                            ' NAK such as &H0A copies only that byte into the low position, which
                            ' gives 10, IDS_MF_ERR_NOAUTH.
                            m_tGNetPlus.oPackage.GNetCopyTo(iErrCode)
                            m_iGNetErrorCode = iErrCode
                        Else
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        End If
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                    End If

                Else
                    'Change Timeout if port is closed
                    If m_oSerialPort.IsOpen Then
                        ' An error recorded on the way, such as a failed write, is kept.
                        If m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK Then m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                    End If
                End If
                'End of GNetPlus Cmd Mode
                m_iGNetCMDMode = (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask)
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
        End If

        ' Matches the increment on entry; the function has a single exit, so every path passes
        ' here.
        m_iBusy -= 1
        Return bResult
    End Function

    ''' <summary>
    ''' Turns a failed copy into IDS_GNET_ERR_LOSTBYTE when no other error is recorded and the
    ''' buffer that made the copy, m_tGNetPlus.oPackage or m_oGNetPlusReply, reports LostByte.
    ''' Always returns bResult unchanged.
    ''' </summary>
    Private Function CheckLostByte(ByVal bResult As Boolean) As Boolean
        If ((Not bResult) _
        And m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK _
        And (m_tGNetPlus.oPackage.LostByte Or m_oGNetPlusReply.LostByte)) Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' The GetReplyValue overloads peek at the last reply's data without consuming it, so repeated
    ''' calls return the same bytes. A short reply makes them return False, with
    ''' IDS_GNET_ERR_LOSTBYTE when no other error is set.
    ''' </summary>
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    ''' <summary>
    ''' iLength -1 copies as much as Value holds from iStart, or all the reply data when Value is
    ''' Nothing.
    ''' </summary>
    Public Function GetReplyValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value, iStart, iLength))
    End Function

    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    ''' <summary>
    ''' The String overload returns all the reply data as ASCII.
    ''' </summary>
    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    ''' <summary>
    ''' Counts the reply bytes; peeking never lowers it.
    ''' </summary>
    Public Function GetReplyValueSize() As Integer
        Return m_oGNetPlusReply.GetSize()
    End Function
#End Region

#Region "Device function"
    'GNetPlus Function list 
    Public Function Polling(ByVal Addr As Byte) As Short
        ' Function 0 with Addr as its single data byte; through Query, the replying address
        ' becomes m_bCurAddr. On success, the first two data bytes form the version as a Short in
        ' BitConverter order. The second data byte is also taken as the device's largest package
        ' size, with 0 meaning the default 128. Returns -1 when the query fails.
        Dim iVersion As Short = -1

        If Query(0, Addr) Then
            iVersion = 0
            CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(iVersion))
            If m_oGNetPlusReply.GetSize() > 1 Then 'There is reply value
                Dim b() As Byte = New Byte(1) {}
                m_oGNetPlusReply.CopyTo(b)
                m_iMaxGNetPlusBufferSize = b(1)
                If m_iMaxGNetPlusBufferSize = 0 Then
                    m_iMaxGNetPlusBufferSize = GNETPLUS_DEFALUT_PACKAGE_SIZE
                End If
            Else
                m_iMaxGNetPlusBufferSize = GNETPLUS_DEFALUT_PACKAGE_SIZE
            End If
        End If

        Return iVersion
    End Function

    Public Function GetVersion() As String
        Dim chLast As Char
        Dim szVersion As String = Nothing
        ' Function 1 returns the version text, and a failed query returns Nothing. Appending a NUL
        ' and then stripping it turns a Nothing from an empty reply into an empty string.
        If Query(1) Then
            m_tGNetPlus.oPackage.GNetCopyTo(szVersion)
            szVersion = szVersion & vbNullChar 'Fixed bug on FB100/200/500. it doesn't send version NULL char in end.
            Try
                If szVersion.Length > 0 Then
                    chLast = szVersion.Substring(szVersion.Length - 1, 1)
                    If chLast = vbNullChar Then szVersion = szVersion.Remove(szVersion.Length - 1, 1)
                End If
            Catch ex As Exception
            End Try
        End If
        Return szVersion
    End Function

    ''' <summary>
    ''' Setting this sends later queries to another address without talking to the device.
    ''' </summary>
    Public Property CurrentSlaveAddr() As Byte
        Get
            CurrentSlaveAddr = m_bCurAddr
        End Get
        Set(ByVal [Value] As Byte)
            m_bCurAddr = [Value]
        End Set
    End Property

    ''' <summary>
    ''' Function 2 with the new address. It succeeds only when the reply comes from that address,
    ''' which Query has then stored as the current one.
    ''' </summary>
    Public Function SetSlaveAddr(ByVal Addr As Byte) As Boolean
        SetSlaveAddr = False

        If Query(2, Addr) Then
            If (m_bCurAddr = Addr) Then SetSlaveAddr = True
        End If
    End Function

    ''' <summary>
    ''' Function 8 returns seven BCD bytes, seconds first. Hex of a BCD byte spells its decimal
    ''' digits, so &amp;H59 gives "59", and adding &amp;H2000 to the year byte makes a four-digit
    ''' year. The day-of-week byte is not used. Convert.ToDateTime parses the built text using the
    ''' current culture.
    ''' </summary>
    Public Function GetDateTime(ByRef dtValue As Date) As Boolean
        Dim bTime() As Byte
        Dim szTime As String
        GetDateTime = False
        'Call function 8
        If Query(8) Then
            ReDim bTime(6) 'Time define
            If CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(bTime)) Then
                szTime = Hex(&H2000 + CInt(bTime(GNETTIME_YEAR))) & "/" _
                            & Hex(bTime(GNETTIME_MONTH)) & "/" & Hex(bTime(GNETTIME_DAY)) & " " _
                            & Hex(bTime(GNETTIME_HOUR)) & ":" & Hex(bTime(GNETTIME_MINUTE)) & ":" & Hex(bTime(GNETTIME_SECOND))
                dtValue = Convert.ToDateTime(szTime)
                GetDateTime = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Function 7 with seven BCD bytes. Val("&amp;H" &amp; n) reads a decimal number's digits as
    ''' hex, turning 59 into &amp;H59. Years outside 2000 to 2099 do not fit in two BCD digits, so
    ''' they set IDS_GNET_ERR_OUTOFSIZE and nothing is sent. Day of week counts from 1 for Sunday.
    ''' </summary>
    Public Function SetDateTime(ByRef dtValue As DateTime) As Boolean
        Dim bTime() As Byte

        SetDateTime = False
        ReDim bTime(6) 'Time define
        Dim iYear As Integer
        iYear = Year(dtValue)
        If iYear >= 2000 AndAlso iYear <= 2099 Then
            bTime(GNETTIME_YEAR) = CType(Val("&H" & CStr((Year(dtValue) - 2000))), Byte)
            bTime(GNETTIME_MONTH) = CType(Val("&H" & CStr((Month(dtValue)))), Byte)
            bTime(GNETTIME_DAY) = CType(Val("&H" & CStr((Day(dtValue)))), Byte)
            bTime(GNETTIME_DAYOFWEEK) = CType(Val("&H" & CStr((Weekday(dtValue, FirstDayOfWeek.Sunday)))), Byte)
            bTime(GNETTIME_HOUR) = CType(Val("&H" & CStr((Hour(dtValue)))), Byte)
            bTime(GNETTIME_MINUTE) = CType(Val("&H" & CStr((Minute(dtValue)))), Byte)
            bTime(GNETTIME_SECOND) = CType(Val("&H" & CStr((Second(dtValue)))), Byte)

            If Query(7, bTime, -1, 0) Then
                'Call function 7, time is defined by bTime
                SetDateTime = True
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
    End Function
#End Region

#Region "User Access Register Overlaods"

    ''' <summary>
    ''' The typed GetRegister overloads read the given byte count through the array overload with
    ''' Value Nothing, so the data ends up only in m_oGNetPlusReply; they then peek it into the
    ''' typed value.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False 'Default is failed

        If Me.GetRegister(iAddr, Nothing, 1, 0) Then
            bResult = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
        Return bResult
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Short) As Boolean
        Dim bResult As Boolean = False 'Default is failed

        If Me.GetRegister(iAddr, Nothing, 2, 0) Then
            bResult = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
        Return bResult
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Integer) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, 4, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Long) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, 8, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    ''' <summary>
    ''' The string's current length sets how many bytes are read, so pass a string of that length.
    ''' Nothing reads 0 bytes and fails with IDS_GNET_ERR_OUTOFSIZE.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String) As Boolean
        Dim iLen As Integer
        GetRegister = False
        If (Value Is Nothing) Then iLen = 0 Else iLen = Value.Length
        If Me.GetRegister(iAddr, Nothing, iLen, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String, ByVal iLength As Integer) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, iLength, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    ''' <summary>
    ''' Reads iRegLen bytes starting at register address iAddr using function 9, in blocks no larger
    ''' than m_iGNetPlusBufferSize or the device maximum. Each request holds the block address, high
    ''' byte first, then the block size. Example: 300 bytes with a limit of 128 sends blocks at
    ''' offsets 0, 128 and 256, of 128, 128 and 44 bytes. Any failed block stops the loop and
    ''' returns False.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value() As Byte, _
    Optional ByVal iRegLen As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean

        Dim oGNetPlusReply As New ByteBuffer
        Dim oBuffer() As Byte = New Byte(2) {}
        Dim bResult As Boolean = False

        If iRegLen = -1 And Not Value Is Nothing Then iRegLen = Value.Length

        If iRegLen > 0 Then
            ' Sized first so each block's data can be copied straight into Buffer at its offset.
            oGNetPlusReply.AllocMem(iRegLen)
            bResult = True
            'Split register read (receive) package
            Dim iBlockSize As Integer
            Dim iMaxBlockSize As Integer
            iMaxBlockSize = m_iGNetPlusBufferSize
            If iMaxBlockSize > m_iMaxGNetPlusBufferSize Then iMaxBlockSize = m_iMaxGNetPlusBufferSize

            Dim iLoopBlock As Integer
            Dim iLoopRegAddr As Integer

            'Loop All Block
            For iLoopBlock = 0 To (iRegLen - 1) Step iMaxBlockSize
                'Split to block read
                iBlockSize = iRegLen - iLoopBlock
                If iBlockSize > iMaxBlockSize Then iBlockSize = iMaxBlockSize
                'Calculate Address block position
                iLoopRegAddr = iAddr + iLoopBlock

                'Read Register From BlockAddress to + 
                oBuffer(0) = CByte((iLoopRegAddr >> 8) And &HFF) 'H
                oBuffer(1) = CByte(iLoopRegAddr And &HFF) 'L
                oBuffer(2) = CByte(iBlockSize And &HFF)
                If Query(9, oBuffer, -1, 0) Then
                    If CheckLostByte( _
                        m_tGNetPlus.oPackage.GNetCopyTo(oGNetPlusReply.Buffer, (iLoopBlock), iBlockSize) _
                    ) Then
                        'CopyToBlock To reply Value
                    Else
                        bResult = False
                        Exit For
                    End If
                Else
                    bResult = False
                    Exit For
                End If
            Next iLoopBlock

            If bResult Then
                'Copy value to 
                If Not (Value Is Nothing) Then oGNetPlusReply.CopyTo(Value, iStart, iRegLen)

                m_oGNetPlusReply.Clear() 'clear last reply value
                ' The assembled bytes replace the last reply, so GetReplyValue returns all of them
                ' rather than only the last block.
                m_oGNetPlusReply.Append(oGNetPlusReply.Buffer, oGNetPlusReply.LBound, oGNetPlusReply.GetSize) 'Setup reply buffe

            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If

        Return bResult
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Byte) As Boolean
        Return SetRegister(iAddr, New Byte() {Value})
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Short) As Boolean
        Return SetRegister(iAddr, System.BitConverter.GetBytes(Value))
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Integer) As Boolean
        Return SetRegister(iAddr, System.BitConverter.GetBytes(Value))
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Long) As Boolean
        Return SetRegister(iAddr, System.BitConverter.GetBytes(Value))
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As String) As Boolean
        Return SetRegister(iAddr, m_oEncode.GetBytes(Value))
    End Function

    ''' <summary>
    ''' Writes iRegLen bytes of Value, from iStart, to register address iAddr using function 10.
    ''' Each request holds a two-byte address followed by the data, and the loop stops at the first
    ''' failed block.
    ''' </summary>
    Public Function SetRegister(ByVal iAddr As Integer, ByRef Value() As Byte, _
    Optional ByVal iRegLen As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean

        Dim oGNetPlusSendData As New ByteBuffer
        Dim oBuffer() As Byte = New Byte(1) {}
        Dim bResult As Boolean = False

        If iRegLen = -1 And Not Value Is Nothing Then iRegLen = Value.Length

        If iRegLen > 0 Then 'Need check check data size after add Addr into Buffer
            Dim iMaxBufferSize As Integer = m_iGNetPlusBufferSize
            ' Two of the device's package bytes carry the address, so the data per request is
            ' capped at the device maximum less 2: 126 with the default 128.
            If iMaxBufferSize > (m_iMaxGNetPlusBufferSize - 2) Then iMaxBufferSize = (m_iMaxGNetPlusBufferSize - 2)

            Dim iBlockSize As Integer
            Dim iLoopBlock, iLoopRegAddr, iLBound As Integer

            'Loop All Block
            oGNetPlusSendData.Append(oBuffer)
            oGNetPlusSendData.Append(Value, iStart, iRegLen)

            For iLoopBlock = 0 To (iRegLen - 1) Step iMaxBufferSize
                'Split to block read
                iBlockSize = iRegLen - iLoopBlock
                If iBlockSize > iMaxBufferSize Then iBlockSize = iMaxBufferSize
                'Calculate Address block position
                iLoopRegAddr = iAddr + iLoopBlock
                If ( _
                    oGNetPlusSendData.GetSize() = 0 _
                    ) Then
                    bResult = False
                    Exit For
                End If

                iLBound = oGNetPlusSendData.LBound
                oGNetPlusSendData.Buffer(iLBound) = CType((iLoopRegAddr >> 8) And &HFF, Byte)
                oGNetPlusSendData.Buffer(iLBound + 1) = CByte(iLoopRegAddr And &HFF)

                bResult = Query(10, oGNetPlusSendData.Buffer, iBlockSize + 2, iLBound)
                If bResult Then
                    ' Dropping iMaxBufferSize bytes moves LBound onto the last two bytes already
                    ' sent, which the next block overwrites with its address. With a 126-byte
                    ' limit, the first request uses indexes 0 to 127; LBound then becomes 126, and
                    ' the next block's data starts at 128. After the last block, the drop empties
                    ' the buffer.
                    oGNetPlusSendData.DumpBuffer(iMaxBufferSize)
                Else
                    Exit For
                End If
            Next iLoopBlock
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If

        Return bResult
    End Function
#End Region

#Region "EventLog(Record) Table operation(SO-410 only)"
    ''' <summary>
    ''' Function 11. The count arrives big-endian in the reply and is reversed into an Integer; the
    ''' result is -1 when the query fails.
    ''' </summary>
    Public Function GetRecordCount() As Integer
        Dim iCount As Integer = -1

        'Send CMD
        If Query(11) Then
            CheckLostByte(m_tGNetPlus.oPackage.GNetRevCopyTo(iCount))
        End If
        Return iCount
    End Function

    ''' <summary>
    ''' Functions 12 and 13 step through the stored records. The record bytes wait in
    ''' m_oGNetPlusReply for GetReplyValue.
    ''' </summary>
    Public Function GetFirstRecord() As Boolean
        'Asking First Item
        Return Query(12)
    End Function

    ''' <summary>
    ''' The result reflects only the query; a short copy shows up only in the error code.
    ''' </summary>
    Public Function GetFirstRecord(ByRef Value As String) As Boolean
        Dim bResult As Boolean = Query(12)
        If (bResult) Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function

    Public Function GetFirstRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = Query(12)
        If (bResult) Then
            GetReplyValue(Value, iLength, iStart)
        End If
        Return bResult
    End Function

    Public Function GetNextRecord() As Boolean
        'Asking Next Item
        Return Query(13)
    End Function

    Public Function GetNextRecord(ByRef Value As String) As Boolean
        Dim bResult As Boolean = Query(13)
        If (bResult) Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function

    Public Function GetNextRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = Query(13)
        If (bResult) Then
            GetReplyValue(Value, iLength, iStart)
        End If
        Return bResult
    End Function

    Public Function EraseRecords() As Boolean
        'Erase All Event
        Return Query(14)
    End Function

    Public Function RecoverRecords() As Boolean
        Return Query(16)
    End Function

    Public Function AddRecord(ByVal Value As String) As Boolean
        Return AddRecord(m_oEncode.GetBytes(Value))
    End Function

    ''' <summary>
    ''' Function 15 with the record bytes. An empty or Nothing record is refused with
    ''' IDS_GNET_ERR_OUTOFSIZE before anything is sent.
    ''' </summary>
    Public Function AddRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        AddRecord = False

        If (iLength = -1 And Not Value Is Nothing) Then iLength = Value.Length

        If iLength > 0 Then
            AddRecord = Query(15, Value, iLength, iStart)
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
    End Function
#End Region

#Region "Special Function"
    'Special Function
    Public Function Reset() As Boolean
        Return Query(30)
    End Function

    Public Function GoToISP() As Boolean
        Return Query(31)
    End Function
#End Region

#Region "Bootloader Functions"
    ''' <summary>
    ''' Sends a GNet text command framed as STX, text, optional checksum and CR, and waits for a
    ''' text reply under the same retry and timeout rules as Query. It returns the reply text, or
    ''' Nothing on cancel, on failure, on a checksum mismatch, or when no reply arrives. bTxChkSum
    ''' appends two hex digits of the byte sum; bRxChkSum makes the parser check and strip the
    ''' reply's last two characters.
    ''' </summary>
    Public Function SendGNetCMD(ByVal szCMD As String, Optional ByVal bRxChkSum As Boolean = False, Optional ByVal bTxChkSum As Boolean = False) As String
        Dim bDataBuffer() As Byte
        Dim bMonData() As Byte
        Dim i As Integer
        Dim szRet As String = Nothing
        Dim iCommMonitor As CommMonitorTypeConstants

        m_iBusy += 1
        m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK

        If ( _
            m_oSerialPort.IsOpen _
            ) Then
            m_bGNet_Cancel = False
            If ( _
                (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 _
                ) Then
                m_iGNetCMDMode = (m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNet)
                If ( _
                    bTxChkSum _
                    ) Then
                    'Append 

                    Dim bCheckSum As Byte
                    Dim oTmpBuffer() As Byte = m_oEncode.GetBytes(szCMD)
                    bCheckSum = GNetChkSum(oTmpBuffer, -1, 0)
                    ' Taking the right two characters of Hex(256 + sum) pads to two digits: a sum
                    ' of 5 gives "105", and so "05".
                    szCMD = Chr(GNet_STX) & szCMD & Right(Hex(256 + bCheckSum), 2) & vbCr
                Else
                    szCMD = Chr(GNet_STX) & szCMD & vbCr
                End If
                'Send Out
                bDataBuffer = m_oEncode.GetBytes(szCMD)

                'Get Monitor type 

                iCommMonitor = m_iCommMonitorType
                For i = 1 To m_iGNetRetry
                    m_tGNet.bReceived = False
                    ' Set on each attempt, because the parser reads this as the request for a
                    ' checksum and overwrites it with the check result when the CR arrives.
                    m_tGNet.bCheckSum = bRxChkSum

                    m_bReSyncGNetPackage = True
                    If m_oSerialPort.IsOpen Then
                        Try
                            m_oSerialPort.Write(bDataBuffer, 0, bDataBuffer.Length)
                            If (iCommMonitor <> CommMonitorTypeConstants.comMonitorNone) Then
                                bMonData = New Byte((bDataBuffer.Length - 1)) {}
                                If (iCommMonitor And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                                    Array.Copy(bDataBuffer, bMonData, bDataBuffer.Length)
                                    RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, _
                                        CommMonitorEventConstants.comEvOutput, bMonData)
                                End If
                                If (iCommMonitor And CommMonitorTypeConstants.comMonitorGNet) <> 0 Then
                                    Array.Copy(bDataBuffer, bMonData, bDataBuffer.Length)
                                    RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNet, _
                                        CommMonitorEventConstants.comEvOutput, bMonData)
                                End If
                                bMonData = Nothing
                            End If

                        Catch oEx As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = oEx
                        End Try
                    Else
                        ' A port closed between attempts ends the command with
                        ' IDS_GNET_ERR_PORTCLOSE.
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                        Exit For
                    End If

                    Dim iPrevTick As Integer
                    Dim iTimeOut As Integer
                    Dim iPrevCount As Integer

                    iPrevTick = Environment.TickCount
                    iTimeOut = Me.GNetTimeout
                    iPrevCount = m_iDataReceivedCount
                    Do While ( _
                        ((CLng(Environment.TickCount) - iPrevTick) And &HFFFFFFFFL) <= iTimeOut) _
                        AndAlso Not m_bGNet_Cancel
                        Thread.Sleep(1)
                        'Force to check if ReceiveData
                        'Buffer Slack Issue
                        'Patched 1.30
                        Try
                            With m_oSerialPort
                                If ( _
                                    .IsOpen AndAlso .BytesToRead > 0 _
                                ) Then
                                    Me.OnDataReceive()
                                End If
                            End With

                        Catch oEx As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = oEx
                        End Try

                        If (iPrevCount <> m_iDataReceivedCount) Then
                            iPrevTick = Environment.TickCount
                            iPrevCount = m_iDataReceivedCount
                        Else
                            Application.DoEvents()
                        End If

                        If ( _
                            m_tGNet.bReceived _
                            ) Then
                            ' Exit For leaves the retry loop as soon as a text frame completes.
                            Exit For
                        End If
                    Loop

                    If m_bGNet_Cancel Then Exit For 'cancel Retry

                    If ( _
                        i < m_iGNetRetry _
                        ) Then
                        Thread.Sleep(50)
                    End If
                Next

                If m_bGNet_Cancel Then
                    szRet = Nothing
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                ElseIf ( _
                    m_tGNet.bReceived _
                    ) Then
                    ' With bRxChkSum, only a matching checksum yields the text; a mismatch leaves
                    ' szRet as Nothing and sets IDS_GNET_ERR_GNETCHKERR.
                    If ( _
                        bRxChkSum _
                    ) Then
                        If ( _
                            m_tGNet.bCheckSum _
                        ) Then
                            'check checksum
                            m_tGNet.oPackage.CopyTo(szRet)
                        Else
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                        End If
                    Else
                        'CopyOut;
                        m_tGNet.oPackage.CopyTo(szRet)
                    End If

                    If Not (bRxChkSum And (Not m_tGNet.bCheckSum)) Then
                        m_tGNet.oPackage.CopyTo(szRet)
                    End If
                End If
                'End of Cmd Mode
                m_iGNetCMDMode = (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet_Mask)
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
        End If

        m_iBusy -= 1
        Return szRet
    End Function
#End Region

#Region "Port Event Handle (ISR)"

    ''' <summary>
    ''' Reads everything the driver holds and feeds it byte by byte through a three-state parser.
    ''' Bytes outside frames go to m_oRxBuffer for Input. A completed GNetPlus frame becomes
    ''' m_tGNetPlus whatever its CRC, except event frames, which raise OnGNetPlus. A text frame
    ''' ending in CR becomes m_tGNet. Frames of a kind are looked for only when GNetEvent enables
    ''' them or a command of that kind is waiting.
    ''' </summary>
    Private Sub OnDataReceive()
        Dim bRxData() As Byte
        Dim bGNet, bGNetPlus As Boolean
        Dim bMonData() As Byte
        Dim bSkipRx As Boolean
        Dim bRxOverflow As Boolean = False
        Dim i, iBytes As Integer
        Dim iCommMonitor As CommMonitorTypeConstants
        Dim iMaxRxSize, iSize As Integer
        Dim bCRCOK As Boolean
        Dim iCRC16, iDataLen, iEvent As Integer
        Dim bChkSum As Byte
        Dim szChkSum, szEvent As String

        If Not m_bIsOnDataReceived Then
            m_bIsOnDataReceived = True
            ' The Finally blocks free both guards even when a handler throws, or every later batch
            ' would be ignored.
            Try
            ' The Input buffer holds at least 4096 bytes; bytes past the limit are dropped and
            ' flagged as RxOver.
            If m_iInBufferSize < 4096 Then
                iMaxRxSize = 4096
            Else
                iMaxRxSize = m_iInBufferSize
            End If
            ' Wraps at 65536; the wait loops only check it for a change.
            m_iDataReceivedCount = (m_iDataReceivedCount + 1) And &HFFFF
            m_oLastError = Nothing

            With m_oSerialPort
                Try
                    iBytes = .BytesToRead
                Catch oEx As Exception
                    iBytes = 0
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = oEx
                End Try

                ' Nothing is read when the driver is empty, though the call still counts in
                ' m_iDataReceivedCount.
                If iBytes > 0 And m_iEnterDataReceived = 0 Then
                    m_iEnterDataReceived += 1
                    Try
                    ' A pending resync, or a silence of GNetTimeout ms since the last read, drops
                    ' any half frame, so one lost byte cannot shift every later frame. Timer
                    ' counts seconds since midnight; the Abs makes the midnight wrap look like a
                    ' long gap, which forces a reset.
                    If m_bReSyncGNetPackage OrElse _
                        (Math.Abs(m_dblLastReceivedTime - DateAndTime.Timer) * 1000 >= GNetTimeout) Then
                        m_bReSyncGNetPackage = False
                        m_iReceiveAction = OnReceivedConstants.OnReceived_None
                    End If

                    ReDim bRxData(iBytes - 1)
                    Try
                        .Read(bRxData, 0, iBytes)
                    Catch oEx As Exception
                        iBytes = 0
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        m_oLastError = oEx
                    End Try

                    If iBytes > 0 Then
                        iCommMonitor = m_iCommMonitorType
                        If (iCommMonitor And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                            ReDim bMonData(iBytes - 1)
                            Array.Copy(bRxData, bMonData, iBytes)
                            RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, _
                                CommMonitorEventConstants.comEvInput, bMonData)
                            bMonData = Nothing
                        End If

                        bGNetPlus = False
                        ' A frame kind is parsed when GNetEvent enables its events or a command of
                        ' that kind is waiting; otherwise its start byte is treated as ordinary
                        ' data.
                        If (GNetEvent And GNetEventConstants.GNetEvent_GNetPlus) <> 0 Then
                            bGNetPlus = True
                        ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) <> 0 Then
                            bGNetPlus = True
                        End If

                        bGNet = False
                        If (GNetEvent And GNetEventConstants.GNetEvent_GNet) <> 0 Then
                            bGNet = True
                        ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) <> 0 Then
                            bGNet = True
                        End If

                        For i = 0 To bRxData.Length - 1
                            If m_oRxBuffer.GetSize() < iMaxRxSize Then
                                bSkipRx = False
                            Else
                                bRxOverflow = True
                                bSkipRx = True
                            End If

                            ' With GNetEvent None, every byte goes to the Input buffer here, even
                            ' if a waiting command also parses it below; bSkipRx then prevents a
                            ' second copy.
                            If GNetEvent = GNetEventConstants.GNetEvent_None AndAlso Not bSkipRx Then
                                m_oRxBuffer.Append(bRxData(i))
                                bSkipRx = True
                            End If

                            Select Case m_iReceiveAction
                                Case OnReceivedConstants.OnReceived_None
                                    Select Case bRxData(i)
                                        Case GNet_SOH
                                            If bGNetPlus Then
                                                m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                                m_oGNetBuffer.Clear()
                                            ElseIf Not bSkipRx Then
                                                m_oRxBuffer.Append(bRxData(i))
                                            End If
                                        Case GNet_STX
                                            If bGNet Then
                                                m_iReceiveAction = OnReceivedConstants.OnReceived_STX
                                                m_oGNetBuffer.Clear()
                                            ElseIf Not bSkipRx Then
                                                m_oRxBuffer.Append(bRxData(i))
                                            End If
                                        Case Else
                                            If Not bSkipRx Then m_oRxBuffer.Append(bRxData(i))
                                    End Select

                                Case OnReceivedConstants.OnReceived_SOH
                                    m_oGNetBuffer.Append(bRxData(i))
                                    iSize = m_oGNetBuffer.GetSize()
                                    ' The length byte is known once three bytes are stored. The
                                    ' frame completes at its length plus 5 bytes, so a length of 2
                                    ' completes at 7.
                                    If iSize > GNETPACKAGE_LENGTH Then
                                        iDataLen = m_oGNetBuffer.Buffer(GNETPACKAGE_LENGTH)
                                        If iSize >= iDataLen + GNETPACKAGE_NODATASIZE Then
                                            ' The CRC sits high byte first right after the data
                                            ' and is checked over all the bytes before it, the
                                            ' same span Query computes.
                                            iCRC16 = (CInt(m_oGNetBuffer.Buffer(GNETPACKAGE_DATA + iDataLen)) << 8) + m_oGNetBuffer.Buffer(iDataLen + GNETPACKAGE_DATA + 1)
                                            bCRCOK = False
                                            If GNetCRC16(m_oGNetBuffer.Buffer, iSize - 2, 0) = iCRC16 Then bCRCOK = True

                                            ' Event frames raise OnGNetPlus only with a good CRC,
                                            ' with their data read as an Integer of up to four
                                            ' bytes, the missing ones 0. They never set bReceived,
                                            ' so a waiting Query keeps waiting.
                                            If m_oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION) = GNet_EVN Then
                                                If bCRCOK Then
                                                    m_oGNetBuffer.GNetCopyTo(iEvent)
                                                    RaiseEvent OnGNetPlus(iEvent)
                                                End If
                                            Else
                                                ' Other frames are stored even with a bad CRC, so
                                                ' Query ends at once and reports the checksum error
                                                ' instead of timing out.
                                                m_tGNetPlus.oPackage.Clear()
                                                m_tGNetPlus.oPackage.Append(m_oGNetBuffer.Buffer, 0, iSize)
                                                m_tGNetPlus.bCheckSum = bCRCOK
                                                m_tGNetPlus.bReceived = True
                                            End If

                                            If (iCommMonitor And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
                                                ' The monitor copy is the stored frame with the SOH
                                                ' put back in front: iSize + 1 bytes.
                                                ReDim bMonData(iSize)
                                                m_oGNetBuffer.CopyTo(bMonData, 1)
                                                bMonData(0) = GNet_SOH
                                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNetPlus, _
                                                    CommMonitorEventConstants.comEvInput, bMonData)
                                                bMonData = Nothing
                                            End If

                                            m_oGNetBuffer.Clear()
                                            m_iReceiveAction = OnReceivedConstants.OnReceived_None
                                        End If
                                    End If

                                Case OnReceivedConstants.OnReceived_STX
                                    iSize = m_oGNetBuffer.GetSize()
                                    Select Case bRxData(i)
                                        ' An SOH inside a text frame abandons the text and starts
                                        ' a binary frame.
                                        Case GNet_SOH
                                            m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                            m_oGNetBuffer.Clear()
                                        Case GNet_CR
                                            m_tGNet.oPackage.Clear()
                                            ' When a checksum is expected, the last two characters
                                            ' are read as hex and compared with the byte sum of
                                            ' the text before them, and only that text is stored.
                                            ' With two or fewer characters, nothing is stored and
                                            ' the check fails.
                                            If m_tGNet.bCheckSum Then
                                                m_tGNet.bCheckSum = False
                                                If iSize > 2 Then
                                                    szChkSum = "&H" & Chr(m_oGNetBuffer.Buffer(iSize - 2)) & Chr(m_oGNetBuffer.Buffer(iSize - 1))
                                                    If IsNumeric(szChkSum) Then
                                                        bChkSum = CByte(szChkSum)
                                                        If bChkSum = GNetChkSum(m_oGNetBuffer.Buffer, iSize - 2, 0) Then
                                                            m_tGNet.bCheckSum = True
                                                        End If
                                                    End If
                                                    m_tGNet.oPackage.Append(m_oGNetBuffer.Buffer, 0, iSize - 2)
                                                End If
                                            Else
                                                m_tGNet.oPackage.Append(m_oGNetBuffer.Buffer, 0, iSize)
                                            End If

                                            ' OnGNetEvent gets the raw body, including any
                                            ' checksum digits, and only when no SendGNetCMD is
                                            ' waiting; bReceived is set either way.
                                            If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 Then
                                                szEvent = Nothing
                                                If m_oGNetBuffer.CopyTo(szEvent) Then
                                                    RaiseEvent OnGNetEvent(szEvent)
                                                End If
                                            End If

                                            If (iCommMonitor And CommMonitorTypeConstants.comMonitorGNet) <> 0 Then
                                                ' The monitor copy wraps the body in STX and CR:
                                                ' iSize + 2 bytes.
                                                ReDim bMonData(iSize + 1)
                                                m_oGNetBuffer.CopyTo(bMonData, 1)
                                                bMonData(0) = GNet_STX
                                                bMonData(UBound(bMonData)) = GNet_CR
                                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNet, _
                                                    CommMonitorEventConstants.comEvInput, bMonData)
                                                bMonData = Nothing
                                            End If

                                            m_oGNetBuffer.Clear()
                                            m_tGNet.bReceived = True
                                            m_iReceiveAction = OnReceivedConstants.OnReceived_None
                                        Case Else
                                            m_oGNetBuffer.Append(bRxData(i))
                                    End Select
                            End Select
                        Next

                        ' RxOver is raised before Receive, so a handler sees the overflow first.
                        ' Receive is raised whenever unread Input data remains, not only when new
                        ' bytes came.
                        If bRxOverflow Then
                            m_iCommEvent = CommEventConstants.comEventRxOver
                            RaiseEvent OnComm()
                        End If
                        If m_oRxBuffer.GetSize() > 0 Then
                            m_iCommEvent = CommEventConstants.comEvReceive
                            RaiseEvent OnComm()
                        End If
                    End If

                    Finally
                    m_dblLastReceivedTime = DateAndTime.Timer
                    m_iEnterDataReceived -= 1
                    End Try
                End If
            End With
            Finally
            m_bIsOnDataReceived = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on the thread that owns the message window. A receive message runs the parser, which
    ''' raises OnComm itself; any other code is stored in CommEvent and raised directly.
    ''' </summary>
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As Microsoft.WindowsCE.Forms.Message) Handles m_oWinMsg.WindowProc
        If oMsg.Msg = clsWinMsg.WM_GNET_EVENT Then
            Dim iCommEvent As Integer = oMsg.WParam.ToInt32()
            Select Case iCommEvent
                Case CommEventConstants.comEvReceive
                    OnDataReceive()
                Case Else
                    m_iCommEvent = CType(iCommEvent, CommEventConstants)
                    RaiseEvent OnComm()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Posts rather than sends, so the serial port's event thread returns at once and the work
    ''' happens later, in message order, on the window's thread.
    ''' </summary>
    Private Sub PostCommEvent(ByVal iCommEvent As CommEventConstants)
        Dim msg As Microsoft.WindowsCE.Forms.Message

        msg.HWnd = m_oWinMsg.Hwnd
        msg.Msg = clsWinMsg.WM_GNET_EVENT
        msg.WParam = New IntPtr(CType(iCommEvent, Integer))

        MessageWindow.PostMessage(msg)
    End Sub

    ''' <summary>
    ''' Each DataReceived becomes one posted message; a message that finds the driver empty makes
    ''' OnDataReceive return with nothing read.
    ''' </summary>
    Private Sub m_oSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles m_oSerialPort.DataReceived
        PostCommEvent(CommEventConstants.comEvReceive)
    End Sub

    Private Sub m_oSerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles m_oSerialPort.ErrorReceived
        Select Case e.EventType
            Case SerialError.Frame : PostCommEvent(CommEventConstants.comEventFrame)
            Case SerialError.Overrun : PostCommEvent(CommEventConstants.comEventOverrun)
            Case SerialError.RXOver : PostCommEvent(CommEventConstants.comEventRxOver)
            Case SerialError.RXParity : PostCommEvent(CommEventConstants.comEventRxParity)
            Case SerialError.TXFull : PostCommEvent(CommEventConstants.comEventTxFull)
        End Select
    End Sub

    ''' <summary>
    ''' Pin states are cached before posting, so the holding properties are current when OnComm
    ''' runs. Ring has no state to read and is tracked by toggling; Break and other changes post
    ''' nothing.
    ''' </summary>
    Private Sub m_oSerialPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles m_oSerialPort.PinChanged
        Select Case e.EventType
            Case SerialPinChange.Break 'comEventBreak = 1001 
            Case SerialPinChange.CDChanged : m_bCDHolding = m_oSerialPort.CDHolding : PostCommEvent(CommEventConstants.comEvCD)
            Case SerialPinChange.CtsChanged : m_bCTSHolding = m_oSerialPort.CtsHolding : PostCommEvent(CommEventConstants.comEvCTS)
            Case SerialPinChange.DsrChanged : m_bDSRHolding = m_oSerialPort.DsrHolding : PostCommEvent(CommEventConstants.comEvDSR)
            Case SerialPinChange.Ring
                m_bRingHolding = Not (m_bRingHolding)
                PostCommEvent(CommEventConstants.comEvRing)
            Case Else  'comEvEOF = 7 'NO DEFINE
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Parses the port number from names like "COM3:", and an arrival raises comEvPlugin. Removal
    ''' of the port this object has open closes it first and raises comEvRemoveClosed; any other
    ''' removal raises comEvRemove. Names that do not start with COM are ignored.
    ''' </summary>
    Private Sub m_oWinMsg_DeviceChange(ByVal szDevice As String, ByVal iAction As clsWinMsg.DeviceChangeConstants) Handles m_oWinMsg.DeviceChange
        Dim iPort As Integer

        ' Check if it is a 'COM' port
        If (Mid(szDevice, 1, 3) = "COM") Then
            szDevice = szDevice.Replace(":", "")
            iPort = Convert.ToInt32(szDevice.Substring(3))

            If iAction = clsWinMsg.DeviceChangeConstants.DBT_DEVICEARRIVAL Then
                RaiseEvent OnPort(CommPortEventConstants.comEvPlugin, CType(iPort, Short))
            ElseIf iAction = clsWinMsg.DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE Then
                If Me.PortOpen AndAlso _
                       Me.CommPort = CType(iPort, Short) Then
                    Me.PortOpen = False
                    RaiseEvent OnPort(CommPortEventConstants.comEvRemoveClosed, _
                        CType(iPort, Short))

                Else
                    RaiseEvent OnPort(CommPortEventConstants.comEvRemove, _
                        CType(iPort, Short))
                End If
            End If
        End If
    End Sub
End Class
