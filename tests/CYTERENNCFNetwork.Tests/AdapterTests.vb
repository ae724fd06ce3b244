Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports CYTEREN.NCF.Network.clsNetworkAdapters
Imports Microsoft.Win32
Imports Xunit

' This machine's network interfaces through clsNetworkAdapters, on the Iphlpapi and
' device power stand-ins, in the low-address Mono host that test.sh puts first on PATH.
Public Class AdapterTests
    ' The handheld's power-state key, where the adapters' device class is found.
    Public Sub New()
        ' xUnit creates a new instance for every Fact, so each test runs with this key present.
        ' CreateSubKey makes the key if it is missing, and Close frees the handle.
        Registry.LocalMachine.CreateSubKey("System\CurrentControlSet\Control\Power\State\Suspend\{98C5250D-C29A-4985-AE5F-AFE5367E5006}").Close()
    End Sub

    <Fact>
    Public Sub AdapterListAgreesWithThisMachinesInterfaces()
        Dim oNames As New List(Of String)
        ' GetAdaptersInfo returns the first node of a list chained through oNext and ended by
        ' Nothing.
        Dim oInfo As IP_ADAPTER_INFO = GetAdaptersInfo()
        Do While oInfo IsNot Nothing
            Dim sName As String = oInfo.szAdapterName
            ' Single throws unless exactly one interface carries the adapter's name.
            Dim oNic As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces().Single(Function(n) n.Name = sName)
            Assert.Equal(sName, oInfo.szDescription)
            Select Case oNic.NetworkInterfaceType
                Case NetworkInterfaceType.Loopback
                    Assert.Equal(IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_LOOPBACK, oInfo.iType)
                Case NetworkInterfaceType.Ethernet
                    Assert.Equal(IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_ETHERNET, oInfo.iType)
                    ' Only the first iAddressLength bytes of bAddress hold the hardware address.
                    Assert.Equal(oNic.GetPhysicalAddress().GetAddressBytes(), oInfo.bAddress.Take(oInfo.iAddressLength).ToArray())
            End Select

            Dim oIPv4 As UnicastIPAddressInformation = oNic.GetIPProperties().UnicastAddresses.FirstOrDefault(Function(u) u.Address.AddressFamily = AddressFamily.InterNetwork)
            Dim sAddress As String = If(oIPv4 Is Nothing, "0.0.0.0", oIPv4.Address.ToString())
            Assert.Equal(sAddress, oInfo.oIpAddressList.szIpAddress)
            Assert.Equal(If(oIPv4 Is Nothing, "0.0.0.0", oIPv4.IPv4Mask.ToString()), oInfo.oIpAddressList.szIpMask)
            Assert.Equal(sAddress, oInfo.iCurrentIpAddress.szIpAddress)
            Assert.Null(oInfo.oIpAddressList.oNext)
            ' The embedded nodes read without fault, empty here.
            Assert.Equal("", oInfo.oGatewayList.szIpAddress)
            Assert.Equal("", oInfo.oPrimaryWinsServer.szIpAddress)
            Assert.Equal("", oInfo.oSecondaryWinsServer.szIpAddress)
            oNames.Add(sName)
            oInfo = oInfo.oNext
        Loop
        ' Sorting both sides makes the walk order irrelevant, while a missing, extra or duplicated
        ' adapter still fails.
        Assert.Equal(NetworkInterface.GetAllNetworkInterfaces().Select(Function(n) n.Name).OrderBy(Function(s) s), oNames.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub AdapterPowerIsSetReadAndRestored()
        ' This saves one state per interface, all at full power, and they are restored at the end.
        Dim aSaved() As clsAdapterState = GetAdaptersState()
        Assert.Equal(NetworkInterface.GetAllNetworkInterfaces().Length, aSaved.Length)
        Assert.All(aSaved, Sub(o) Assert.Equal(iPowerState.PwrFullPowerOn, o.iState))

        Dim oInfo As IP_ADAPTER_INFO = GetAdaptersInfo()
        Dim iState As iPowerState
        ' Power is switched on the first adapter only. IsAdaptersPowerOn follows it off, then back
        ' on after SetAdaptersState.
        Assert.True(oInfo.SetPowerState(iPowerState.PwrPowerOff))
        Assert.True(oInfo.GetPowerState(iState))
        Assert.Equal(iPowerState.PwrPowerOff, iState)
        Assert.False(oInfo.IsAdaptersPowerOn())

        Assert.True(SetAdaptersState(aSaved))
        Assert.True(oInfo.IsAdaptersPowerOn())
    End Sub

    <Fact>
    Public Sub EthernetAdaptersCountAsWirelessAndSwitchOff()
        Dim aSaved() As clsAdapterState = GetAdaptersState()
        Assert.True(IsWiFiAdapterPowerOn())
        ' TrunOffWiFiAdapters switches off the Ethernet-type adapters only, so afterwards each
        ' adapter is on exactly when its type is not Ethernet.
        Assert.True(TrunOffWiFiAdapters())
        Dim oInfo As IP_ADAPTER_INFO = GetAdaptersInfo()
        Do While oInfo IsNot Nothing
            Assert.Equal(oInfo.iType <> IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_ETHERNET, oInfo.IsAdaptersPowerOn())
            oInfo = oInfo.oNext
        Loop
        Assert.False(IsWiFiAdapterPowerOn())
        ' Restoring the saved states lets later tests start at full power.
        SetAdaptersState(aSaved)
    End Sub

    ' glibc's figures for its heap; uordblks is the bytes handed out and not yet given back.
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MallocInfo
        ''' <summary>
        ''' These are ten size_t fields in glibc's order, read as UIntPtr.
        ''' </summary>
        Public arena, ordblks, smblks, hblks, hblkhd, usmblks, fsmblks, uordblks, fordblks, keepcost As UIntPtr
    End Structure
    Private Declare Function mallinfo2 Lib "libc.so.6" () As MallocInfo

    <Fact>
    Public Sub AdapterWalksGiveBackTheirNativeBuffer()
        Dim aSaved() As clsAdapterState = GetAdaptersState()
        Dim lBefore As Long
        ' The first 400 rounds let Mono's own native tables settle; the last 200 are measured. A
        ' walk that kept its buffer would keep 640 bytes an adapter on each of their 800 calls.
        For i As Integer = 1 To 600
            If i = 401 Then
                ' Collecting before the baseline frees what earlier rounds left to the collector,
                ' so only the measured rounds count.
                GC.Collect()
                lBefore = CLng(mallinfo2().uordblks.ToUInt64())
            End If
            GetAdaptersState()
            TrunOffWiFiAdapters()
            IsWiFiAdapterPowerOn()
            SetAdaptersState(aSaved)
        Next
        GC.Collect()
        ' Each measured round makes four calls, 800 in 200 rounds. At 640 bytes a call, even one
        ' adapter would keep 512000 bytes, far past the 64 KiB allowed, while any drop in use
        ' passes.
        Assert.InRange(CLng(mallinfo2().uordblks.ToUInt64()) - lBefore, Long.MinValue, 64 * 1024)
    End Sub
End Class
