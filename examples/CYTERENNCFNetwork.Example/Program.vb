Imports CYTEREN.NCF.Network

' Example: reads the handheld's WLAN radio state, switches the radio off and on again.
Module Program
    Sub Main()
        Console.WriteLine("Handheld utility library present: " & IsHPiPAQ())
        Dim iState As iPAQPowerState
        If GetWLANPowerState(iState) Then Console.WriteLine("WLAN radio: " & iState.ToString())
        For Each iNew As iPAQPowerState In New iPAQPowerState() {iPAQPowerState.PowerOff, iPAQPowerState.PowerOn}
            SetWLANPowerState(iNew)
            GetWLANPowerState(iState)
            Console.WriteLine("WLAN radio switched: " & iState.ToString())
        Next
    End Sub
End Module
