' Enumerates the device's network adapters through the IP Helper GetAdaptersInfo call, and reads
' or changes their power state through the Windows CE device power functions in coredll.dll. The
' shared GetAdaptersInfo fills one unmanaged buffer with a linked list of IP_ADAPTER_INFO records.
' The nested wrapper classes read fields from that buffer at fixed byte offsets and follow its
' Next pointers through oNext. Power calls name each adapter by a registry subkey under the
' Suspend power state followed by the adapter's short name. Each shared helper walks the list from
' the first record, acts on each adapter, then frees the buffer through the first record's
' m_pBuffer, so no wrapper may be used after that.
Imports Microsoft.Win32

Public Class clsNetworkAdapters
    ''' <summary>
    ''' Value returned by GetAdaptersInfo when the supplied buffer is too small; the sizing call in
    ''' the shared GetAdaptersInfo relies on it to learn the needed length.
    ''' </summary>
    Private Const ERROR_BUFFER_OVERFLOW As Integer = 111

    ''' <summary>
    ''' Byte sizes of the fixed arrays inside IP_ADAPTER_INFO, from which the field offsets below
    ''' follow: AdapterName at 8 plus 260 gives Description at 268, and 268 plus 132 gives
    ''' AddressLength at 400.
    ''' </summary>
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 260
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8
    Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 132

    ''' <summary>
    ''' Tells the device power functions that the name argument is a device name; it is passed with
    ''' every power call below.
    ''' </summary>
    Private Const POWER_NAME As Integer = &H1&
    Private Const POWER_FORCE As Integer = &H1000&

    Private Const ERROR_SUCCESS As Integer = &H0

    Private m_pBuffer As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Called once with a null buffer to learn the required size, then again with a buffer of that
    ''' size; the parameterless shared GetAdaptersInfo below is a separate overload.
    ''' </summary>
    Private Declare Function GetAdaptersInfo Lib "Iphlpapi" ( _
                             ByVal pAdapterInfo As IntPtr, ByRef pOutBufLen As Integer) As Integer
    ''' <summary>
    ''' Tells the power manager which state the device should be in; SetPowerState calls it before
    ''' SetDevicePower and ignores its result.
    ''' </summary>
    Private Declare Function DevicePowerNotify Lib "coredll.dll" ( _
                             ByVal szName As String, ByVal iState As iPowerState, _
                             ByVal iFlags As Integer) As Integer
    Private Declare Function SetDevicePower Lib "coredll.dll" ( _
                             ByVal szName As String, ByVal iDeviceFlags As Integer, _
                             ByVal iState As iPowerState) As Integer
    Private Declare Function GetDevicePower Lib "coredll.dll" ( _
                             ByVal szName As String, ByVal iDeviceFlags As Integer, _
                             ByRef iState As iPowerState) As Integer
    ''' <summary>
    ''' Read-only view over one IP_ADDR_STRING record: a 4-byte Next pointer at 0, a 16-byte address
    ''' string at 4, a 16-byte mask string at 20 and a 4-byte context at 36, which assumes 4-byte
    ''' pointers. It does not own the memory, so it is usable only while the GetAdaptersInfo buffer
    ''' is alive.
    ''' </summary>
    Public Class IP_ADDR_STRING

        Private m_pBuffer As IntPtr

        ''' <summary>
        ''' Copies iMaxLength bytes from pData, keeps the bytes before the first zero byte and
        ''' decodes them as ASCII; a zero pointer yields Nothing. For example, the bytes '1', '0', 0
        ''' give "10".
        ''' </summary>
        Private Function PtrToString( _
                             ByRef pData As IntPtr, ByVal iMaxLength As Integer) As String

            Dim szRetStr As String = Nothing
            Dim bData() As Byte
            Dim i As Integer
            Dim iStrLength As Integer             ' Length of Null Terminated String

            If pData <> IntPtr.Zero Then

                ReDim bData(iMaxLength - 1)

                Runtime.InteropServices.Marshal.Copy(pData, bData, 0, iMaxLength)

                For i = 0 To iMaxLength - 1
                    If bData(i) = 0 Then
                        iStrLength = i
                        Exit For
                    End If
                Next

                szRetStr = System.Text.Encoding.ASCII.GetString(bData, 0, iStrLength)

            End If

            Return szRetStr

        End Function

        ''' <summary>
        ''' Adds iOffset to the address with 32-bit arithmetic before reading, which matches the
        ''' 4-byte pointer layout all offsets assume.
        ''' </summary>
        Private Function PtrToString( _
                             ByRef pData As IntPtr, ByVal iOffset As Integer, _
                             ByVal iMaxLength As Integer) As String

            Return PtrToString((New IntPtr(pData.ToInt32 + iOffset)), iMaxLength)

        End Function

        ''' <summary>
        ''' Follows the Next pointer in the first four bytes and returns Nothing at the end of the
        ''' list, so callers loop until Nothing.
        ''' </summary>
        Public ReadOnly Property oNext() As IP_ADDR_STRING
            Get

                Dim pNext As IntPtr
                Dim o As IP_ADDR_STRING

                o = Nothing
                pNext = Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 0)

                ' Is there another one.
                If pNext <> IntPtr.Zero Then
                    o = New IP_ADDR_STRING(pNext)
                End If

                Return o

            End Get
        End Property

        Public ReadOnly Property szIpAddress() As String
            Get
                Return PtrToString(m_pBuffer, 4, 16)
            End Get
        End Property


        Public ReadOnly Property szIpMask() As String
            Get
                Return PtrToString(m_pBuffer, 20, 16)
            End Get
        End Property


        ''' <summary>
        ''' The context follows the two 16-byte strings: 4 + 16 + 16 = 36.
        ''' </summary>
        Public ReadOnly Property iContext() As Integer
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 36)
            End Get
        End Property


        ''' <summary>
        ''' Only stores the pointer; nothing is read until a property is accessed.
        ''' </summary>
        Public Sub New(ByRef pBuffer As IntPtr)
            m_pBuffer = pBuffer
        End Sub

    End Class

    ''' <summary>
    ''' Read-only view over one IP_ADAPTER_INFO record inside the buffer filled by GetAdaptersInfo.
    ''' Each property reads its field at a fixed byte offset on every access. Embedded address lists
    ''' come back as IP_ADDR_STRING wrappers that point into the same buffer.
    ''' </summary>
    Public Class IP_ADAPTER_INFO

        ''' <summary>
        ''' Friend so the shared helpers can free the buffer through the first record. Records
        ''' reached through oNext point into that same allocation and must not be freed separately.
        ''' </summary>
        Friend m_pBuffer As IntPtr = IntPtr.Zero
        ''' <summary>
        ''' Set True by the Integer constructor, which oNext uses, and False by the IntPtr one.
        ''' </summary>
        Private m_bIsNext As Boolean = False


        ''' <summary>
        ''' Reads the Next pointer at offset 0 and wraps it through the Integer constructor; a zero
        ''' value ends the list and returns Nothing.
        ''' </summary>
        Public ReadOnly Property oNext() As IP_ADAPTER_INFO
            Get

                Dim pNext As Integer
                Dim o As IP_ADAPTER_INFO

                o = Nothing
                pNext = Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 0)

                ' Is there another one.
                If pNext Then
                    o = New IP_ADAPTER_INFO(pNext)
                End If

                Return o

            End Get
        End Property


        Public ReadOnly Property iComboIndex() As Integer
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 4)
            End Get
        End Property

        Private Function PtrToString( _
                             ByRef pData As IntPtr, ByVal iMaxLength As Integer) As String

            Dim szRetStr As String = Nothing
            Dim bData() As Byte
            Dim i As Integer
            Dim iStrLength As Integer             ' Length of Null Terminated String

            If pData <> IntPtr.Zero Then

                ReDim bData(iMaxLength - 1)

                Runtime.InteropServices.Marshal.Copy(pData, bData, 0, iMaxLength)

                For i = 0 To iMaxLength - 1
                    If bData(i) = 0 Then
                        iStrLength = i
                        Exit For
                    End If
                Next

                szRetStr = System.Text.Encoding.ASCII.GetString(bData, 0, iStrLength)

            End If

            Return szRetStr

        End Function

        Private Function PtrToString( _
                             ByRef pData As IntPtr, ByVal iOffset As Integer, _
                             ByVal iMaxLength As Integer) As String

            Return PtrToString((New IntPtr(pData.ToInt32 + iOffset)), iMaxLength)

        End Function

        ''' <summary>
        ''' Wraps an IP_ADDR_STRING embedded in this record at iOffset; the wrapper points into this
        ''' record's buffer rather than copying it.
        ''' </summary>
        Private Function PtrToIPString( _
                             ByRef pData As IntPtr, _
                             ByVal iOffset As Integer) As IP_ADDR_STRING

            Return New IP_ADDR_STRING((New IntPtr(pData.ToInt32 + iOffset)))

        End Function

        ''' <summary>
        ''' Builds the prefix for power names by listing the subkeys of
        ''' HKLM\System\CurrentControlSet\Control\Power\State\Suspend. If any subkey name contains
        ''' the fixed GUID string (compared case-insensitively), that string is kept; otherwise the
        ''' first subkey name is used. With no subkeys the fixed string is returned unchanged. The
        ''' registry is read again on every call.
        ''' </summary>
        Private Function GetWiFiKeyName() As String
            Dim bFind As Boolean
            Dim iIndex As Integer
            Dim oPWiFiKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine
            Dim szPWiFiKey As String = "{98C5250D-C29A-4985-AE5F-AFE5367E5006}"
            Dim strSubKeys() As String
            oPWiFiKey = oPWiFiKey.OpenSubKey("System\CurrentControlSet\Control\Power\State\Suspend")
            strSubKeys = oPWiFiKey.GetSubKeyNames
            ' The names are already copied into strSubKeys, so the key can be closed before the
            ' search.
            oPWiFiKey.Close()
            If strSubKeys IsNot Nothing AndAlso strSubKeys.Length > 0 Then
                bFind = False
                For iIndex = 0 To UBound(strSubKeys)
                    If InStr(strSubKeys(iIndex), szPWiFiKey, CompareMethod.Text) <> 0 Then
                        bFind = True
                    End If
                Next
                If bFind = False Then
                    szPWiFiKey = strSubKeys(0)
                End If
            End If
            Return szPWiFiKey
        End Function

        ''' <summary>
        ''' Strips everything up to the last backslash of the AdapterName field at offset 8. For
        ''' example, "A\B1" has its backslash at position 2, so Mid from 3 gives "B1"; names without
        ''' a backslash are returned whole.
        ''' </summary>
        Public ReadOnly Property szAdapterName() As String
            Get
                Dim pos As Integer
                Dim szName As String
                szName = PtrToString(m_pBuffer, 8, MAX_ADAPTER_NAME_LENGTH)
                pos = InStrRev(szName, "\")
                If pos > 0 Then
                    szName = Mid(szName, pos + 1)
                End If
                Return szName
            End Get
        End Property


        ''' <summary>
        ''' Device name passed to the power functions: the GetWiFiKeyName prefix, a backslash, then
        ''' the short adapter name. Each access repeats the registry lookup.
        ''' </summary>
        Public ReadOnly Property szAdapterFullName() As String
            Get
                Return GetWiFiKeyName() & "\" & szAdapterName
            End Get
        End Property


        Public ReadOnly Property szDescription() As String
            Get
                Return PtrToString(m_pBuffer, 268, MAX_ADAPTER_DESCRIPTION_LENGTH)
            End Get
        End Property


        ''' <summary>
        ''' Number of meaningful bytes in bAddress, which always returns all eight bytes of the
        ''' Address field at 404.
        ''' </summary>
        Public ReadOnly Property iAddressLength() As Integer
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 400)
            End Get
        End Property

        Public ReadOnly Property bAddress() As Byte()
            Get

                Dim i As Integer
                Dim bRetAddr(MAX_ADAPTER_ADDRESS_LENGTH - 1) As Byte
                For i = 0 To MAX_ADAPTER_ADDRESS_LENGTH - 1
                    bRetAddr(i) = Runtime.InteropServices.Marshal.ReadByte(m_pBuffer, 404 + i)
                Next
                Return bRetAddr

            End Get
        End Property


        ''' <summary>
        ''' Index sits right after the 8-byte address array: 404 + 8 = 412.
        ''' </summary>
        Public ReadOnly Property Index() As Integer
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 412)
            End Get
        End Property

        ''' <summary>
        ''' Interface type codes stored in the Type field; the shared helpers test only
        ''' MIB_IF_TYPE_ETHERNET.
        ''' </summary>
        Public Enum iIP_AdapterTypeConstants
            MIB_IF_TYPE_OTHER = 1
            MIB_IF_TYPE_ETHERNET = 6
            MIB_IF_TYPE_TOKENRING = 9
            MIB_IF_TYPE_FDDI = 15
            MIB_IF_TYPE_PPP = 23
            MIB_IF_TYPE_LOOPBACK = 24
            MIB_IF_TYPE_SLIP = 28
        End Enum
        ''' <summary>
        ''' The integer read from offset 416 converts implicitly to the enum, so codes not listed
        ''' here come through as plain numbers.
        ''' </summary>
        Public ReadOnly Property iType() As iIP_AdapterTypeConstants
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 416)
            End Get
        End Property

        Public ReadOnly Property bDhcpEnabled() As Boolean
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 420) <> 0
            End Get
        End Property

        ''' <summary>
        ''' CurrentIpAddress at 424 holds a pointer, not an embedded record, so its value is read
        ''' and wrapped directly, unlike the list properties that go through PtrToIPString.
        ''' </summary>
        Public ReadOnly Property iCurrentIpAddress() As IP_ADDR_STRING
            Get
                Return New IP_ADDR_STRING(Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 424))
            End Get
        End Property

        ''' <summary>
        ''' Each embedded IP_ADDR_STRING takes 40 bytes, so the lists start at 428, 468, 508, 552
        ''' and 592, with HaveWins filling the 4 bytes at 548.
        ''' </summary>
        Public ReadOnly Property oIpAddressList() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 428)
            End Get
        End Property

        Public ReadOnly Property oGatewayList() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 468)
            End Get
        End Property

        Public ReadOnly Property oDhcpServer() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 508)
            End Get
        End Property

        Public ReadOnly Property bHaveWins() As Boolean
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 548) <> 0
            End Get
        End Property

        Public ReadOnly Property oPrimaryWinsServer() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 552)
            End Get
        End Property

        Public ReadOnly Property oSecondaryWinsServer() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 592)
            End Get
        End Property

        ''' <summary>
        ''' Lease times are read as 32-bit values at 632 and 636, right after the secondary WINS
        ''' record: 592 + 40 = 632.
        ''' </summary>
        Public ReadOnly Property iLeaseObtained() As Integer
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 632)
            End Get
        End Property

        Public ReadOnly Property iLeaseExpires() As Integer
            Get
                Return Runtime.InteropServices.Marshal.ReadInt32(m_pBuffer, 636)
            End Get
        End Property


        ''' <summary>
        ''' Used for the head of the list, whose pointer is the allocation itself.
        ''' </summary>
        Public Sub New(ByVal pBuffer As IntPtr)
            m_pBuffer = pBuffer
            m_bIsNext = False
        End Sub

        ''' <summary>
        ''' Used by oNext, which reads the Next pointer as an Integer; the value is converted to an
        ''' IntPtr on assignment.
        ''' </summary>
        Public Sub New(ByVal iBuffer As Integer)
            m_pBuffer = iBuffer
            m_bIsNext = True
        End Sub

        ''' <summary>
        ''' Queries the power state by the full device name. iState is meaningful only when True is
        ''' returned, which requires ERROR_SUCCESS.
        ''' </summary>
        Public Function GetPowerState(ByRef iState As iPowerState) As Boolean
            Dim bRet As Boolean = False
            If GetDevicePower(szAdapterFullName, POWER_NAME, iState) = ERROR_SUCCESS Then
                bRet = True
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' Notifies the power manager of the requested state first, then sets it directly; success
        ''' depends only on SetDevicePower returning ERROR_SUCCESS.
        ''' </summary>
        Public Function SetPowerState(ByVal iState As iPowerState) As Boolean
            Dim bRet As Boolean = False
            Call DevicePowerNotify(szAdapterFullName, iState, POWER_NAME)
            If SetDevicePower( _
                    szAdapterFullName, POWER_NAME, iState) = ERROR_SUCCESS Then
                bRet = True
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' Counts every state other than PwrDeviceUnspecified and PwrPowerOff as on, including
        ''' standby and sleep; a failed query gives False.
        ''' </summary>
        Public Function IsAdaptersPowerOn() As Boolean
            Dim bRet As Boolean = False
            Dim iState As iPowerState
            If GetPowerState(iState) Then
                Select Case iState
                    ' The empty cases leave bRet False.
                    Case iPowerState.PwrDeviceUnspecified
                    Case iPowerState.PwrPowerOff
                    Case Else
                        bRet = True
                End Select
            End If
            Return bRet
        End Function

    End Class
    ''' <summary>
    ''' By the language's rules the implicit values are PwrLowerPowerOn 1, PwrStandby 2, PwrSleep 3,
    ''' PwrPowerOff 4 and PwrDeviceMaximum 5; these numbers go straight to the device power
    ''' functions.
    ''' </summary>
    Public Enum iPowerState
        PwrDeviceUnspecified = -1
        PwrFullPowerOn = 0
        PwrLowerPowerOn
        PwrStandby
        PwrSleep
        PwrPowerOff
        PwrDeviceMaximum
    End Enum

    ''' <summary>
    ''' Immutable snapshot of one adapter's short name, full name and power state, produced by
    ''' GetAdaptersState and consumed by SetAdaptersState to restore states.
    ''' </summary>
    Public Class clsAdapterState
        Private m_szAdapterName As String
        Private m_szAdapterFullName As String
        Private m_iState As iPowerState

        Public Sub New(ByRef szAdapterName As String, ByRef szAdapterFullName As String, ByVal iState As iPowerState)
            m_szAdapterName = szAdapterName
            m_szAdapterFullName = szAdapterFullName
            m_iState = iState
        End Sub

        Public ReadOnly Property szAdapterName() As String
            Get
                Return m_szAdapterName
            End Get
        End Property

        Public ReadOnly Property szAdapterFullName() As String
            Get
                Return m_szAdapterFullName
            End Get
        End Property

        Public ReadOnly Property iState() As iPowerState
            Get
                Return m_iState
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Asks for the required size with a null buffer and zero length, and allocates and fills a
    ''' buffer only when that call returns ERROR_BUFFER_OVERFLOW. No adapters, or any other result,
    ''' yields Nothing. The caller owns the buffer and must free it through the returned record's
    ''' m_pBuffer once every record is no longer needed.
    ''' </summary>
    Public Shared Function GetAdaptersInfo() As IP_ADAPTER_INFO

        Dim pBuffer As IntPtr = IntPtr.Zero
        Dim oInfo As IP_ADAPTER_INFO
        Dim lBufLen As Integer

        oInfo = Nothing
        lBufLen = 0
        If GetAdaptersInfo( _
                            IntPtr.Zero, lBufLen) = ERROR_BUFFER_OVERFLOW Then

            pBuffer = Runtime.InteropServices.Marshal.AllocHGlobal(lBufLen)
            Call GetAdaptersInfo(pBuffer, lBufLen)
            oInfo = New IP_ADAPTER_INFO(pBuffer)

        End If

        Return oInfo

    End Function
    ''' <summary>
    ''' Records the state of each adapter whose power query succeeds, in list order. It then frees
    ''' the adapter buffer and returns the snapshots as a zero-based array, or Nothing when no
    ''' adapter could be queried.
    ''' </summary>
    Public Shared Function GetAdaptersState() As clsAdapterState()

        Dim i As Integer
        Dim iState As iPowerState
        Dim oFirstInfo As IP_ADAPTER_INFO
        Dim oNextInfo As IP_ADAPTER_INFO
        Dim aRetCols() As clsAdapterState = Nothing
        Dim oCols As New Collection

        oFirstInfo = GetAdaptersInfo()
        oNextInfo = oFirstInfo
        Do While oNextInfo IsNot Nothing
            With oNextInfo
                If .GetPowerState(iState) Then
                    oCols.Add(New clsAdapterState( _
                        .szAdapterName, .szAdapterFullName, iState))
                End If
                oNextInfo = .oNext()
            End With
        Loop
        ' Freed only after the walk ends, because every record read in the loop points into this
        ' buffer.
        If oFirstInfo IsNot Nothing Then Runtime.InteropServices.Marshal.FreeHGlobal(oFirstInfo.m_pBuffer)

        If oCols.Count > 0 Then
            ReDim aRetCols(oCols.Count - 1)
            ' Collection indices are one-based, so item i goes to slot i - 1.
            For i = 1 To oCols.Count
                aRetCols(i - 1) = CType(oCols.Item(i), clsAdapterState)
            Next
        End If

        Return aRetCols

    End Function

    ''' <summary>
    ''' Restores saved states: for each adapter whose query succeeds, the first saved entry with the
    ''' same short name and a different state is applied. The return value is overwritten for each
    ''' adapter, so it reflects only the last one visited. For example, a failed set followed by an
    ''' adapter needing no change returns True. A null or empty array returns False without touching
    ''' any adapter.
    ''' </summary>
    Public Shared Function SetAdaptersState(ByRef oAdapterState() As clsAdapterState) As Boolean

        Dim bRet As Boolean = False
        Dim i As Integer
        Dim iState As iPowerState
        Dim oFirstInfo As IP_ADAPTER_INFO
        Dim oNextInfo As IP_ADAPTER_INFO

        If oAdapterState IsNot Nothing AndAlso oAdapterState.Length > 0 Then
            oFirstInfo = GetAdaptersInfo()
            oNextInfo = oFirstInfo
            Do While oNextInfo IsNot Nothing
                With oNextInfo
                    bRet = .GetPowerState(iState)
                    If bRet Then
                        For i = 0 To UBound(oAdapterState)
                            ' Matching uses the short name only; the full name held in the
                            ' snapshot is not compared.
                            If oAdapterState(i).szAdapterName = .szAdapterName AndAlso _
                                iState <> oAdapterState(i).iState Then
                                bRet = .SetPowerState(oAdapterState(i).iState)
                                Exit For
                            End If
                        Next
                    End If
                    oNextInfo = .oNext()
                End With
            Loop
            If oFirstInfo IsNot Nothing Then Runtime.InteropServices.Marshal.FreeHGlobal(oFirstInfo.m_pBuffer)
        End If
        Return bRet

    End Function


    ''' <summary>
    ''' Returns True at the first Ethernet-typed adapter whose query succeeds and whose state is
    ''' neither PwrSleep nor PwrPowerOff, so standby counts as on. Returns False when no such
    ''' adapter exists or the list is empty.
    ''' </summary>
    Public Shared Function IsWiFiAdapterPowerOn() As Boolean
        Dim bRet As Boolean = False
        Dim iState As iPowerState
        Dim oFirstInfo As IP_ADAPTER_INFO
        Dim oNextInfo As IP_ADAPTER_INFO
        oFirstInfo = GetAdaptersInfo()
        oNextInfo = oFirstInfo
        Do While oNextInfo IsNot Nothing
            With oNextInfo
                If .GetPowerState(iState) Then
                    If .iType = clsNetworkAdapters.IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_ETHERNET Then
                        Select Case iState
                            Case iPowerState.PwrSleep, iPowerState.PwrPowerOff
                                bRet = False
                            Case Else
                                bRet = True
                                ' Exit Do still reaches the FreeHGlobal after the loop, so the
                                ' buffer is released on this early exit too.
                                Exit Do
                        End Select
                    End If
                End If
                oNextInfo = .oNext()
            End With
        Loop
        If oFirstInfo IsNot Nothing Then Runtime.InteropServices.Marshal.FreeHGlobal(oFirstInfo.m_pBuffer)
        Return bRet
    End Function

    ''' <summary>
    ''' Powers off each Ethernet-typed adapter that is not already off and stops at the first failed
    ''' set. It returns the result of the last set, so it returns False when nothing needed
    ''' changing, for example when every such adapter was already off.
    ''' </summary>
    Public Shared Function TrunOffWiFiAdapters() As Boolean
        Dim bRet As Boolean = False
        Dim iState As iPowerState
        Dim oFirstInfo As IP_ADAPTER_INFO
        Dim oNextInfo As IP_ADAPTER_INFO
        oFirstInfo = GetAdaptersInfo()
        oNextInfo = oFirstInfo
        Do While oNextInfo IsNot Nothing
            With oNextInfo
                If .GetPowerState(iState) Then
                    If .iType = clsNetworkAdapters.IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_ETHERNET AndAlso _
                        iState <> iPowerState.PwrPowerOff Then
                        bRet = .SetPowerState(iPowerState.PwrPowerOff)
                        If bRet = False Then
                            Exit Do
                        End If
                    End If
                End If
                oNextInfo = .oNext()
            End With
        Loop
        If oFirstInfo IsNot Nothing Then Runtime.InteropServices.Marshal.FreeHGlobal(oFirstInfo.m_pBuffer)
        Return bRet
    End Function

End Class
