Imports CYTEREN.NCF.Network
Imports Microsoft.Win32

' Example: lists the network adapters with their power states, switches the Ethernet-type ones off
' and back on; then reads the handheld's WLAN radio state, switches the radio off and on again.
Module Program
    Sub Main()
        ' The handheld's power-state key, where the adapters' device class is found.
        Registry.LocalMachine.CreateSubKey("System\CurrentControlSet\Control\Power\State\Suspend\{98C5250D-C29A-4985-AE5F-AFE5367E5006}").Close()
        PrintAdapters()
        Dim aSaved() As clsNetworkAdapters.clsAdapterState = clsNetworkAdapters.GetAdaptersState()
        Console.WriteLine("Wireless adapters switched off: " & clsNetworkAdapters.TrunOffWiFiAdapters())
        PrintAdapters()
        Console.WriteLine("Saved states given back: " & clsNetworkAdapters.SetAdaptersState(aSaved))
        PrintAdapters()

        Console.WriteLine("Handheld utility library present: " & IsHPiPAQ())
        Dim iState As iPAQPowerState
        If GetWLANPowerState(iState) Then Console.WriteLine("WLAN radio: " & iState.ToString())
        For Each iNew As iPAQPowerState In New iPAQPowerState() {iPAQPowerState.PowerOff, iPAQPowerState.PowerOn}
            SetWLANPowerState(iNew)
            GetWLANPowerState(iState)
            Console.WriteLine("WLAN radio switched: " & iState.ToString())
        Next
    End Sub

    Private Sub PrintAdapters()
        Dim iState As clsNetworkAdapters.iPowerState
        Dim oInfo As clsNetworkAdapters.IP_ADAPTER_INFO = clsNetworkAdapters.GetAdaptersInfo()
        Do While oInfo IsNot Nothing
            oInfo.GetPowerState(iState)
            Console.WriteLine("  {0,-6} {1,-15} {2,-20} {3}", oInfo.szAdapterName, oInfo.oIpAddressList.szIpAddress, oInfo.iType, iState)
            oInfo = oInfo.oNext
        Loop
    End Sub
End Module
