Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms
Imports Xunit

' The test plays the OS and broadcasts WM_DEVICECHANGE with a DEV_BROADCAST_PORT.
Public Class PortNoticeTests
    Private Const WM_DEVICECHANGE As Integer = &H219
    Friend Const DBT_DEVICEARRIVAL As Integer = &H8000
    Friend Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

    ''' <summary>
    ''' Size, device type 3 (port), reserved, then the name as ANSI bytes at offset 12, as the
    ''' structure in GNetPlus marshals its Char fields here.
    ''' </summary>
    Friend Shared Sub BroadcastPortChange(ByVal iAction As Integer, ByVal sPort As String)
        Dim abName() As Byte = System.Text.Encoding.ASCII.GetBytes(sPort & vbNullChar)
        Dim pData As IntPtr = Marshal.AllocHGlobal(12 + abName.Length)
        Try
            Marshal.WriteInt32(pData, 0, 12 + abName.Length)
            Marshal.WriteInt32(pData, 4, 3)
            Marshal.WriteInt32(pData, 8, 0)
            Marshal.Copy(abName, 0, pData + 12, abName.Length)
            Dim oMsg As New Message()
            oMsg.HWnd = New IntPtr(&HFFFF)
            oMsg.Msg = WM_DEVICECHANGE
            oMsg.WParam = New IntPtr(iAction)
            oMsg.LParam = pData
            MessageWindow.SendMessage(oMsg)
        Finally
            Marshal.FreeHGlobal(pData)
        End Try
    End Sub

    <Fact>
    Public Sub PlugAndRemovalOfAPortRaiseOnPort()
        Dim oPort As New GNetPlus()
        Dim oSeen As New List(Of String)
        AddHandler oPort.OnPort, Sub(iAction, nPort) oSeen.Add(iAction.ToString() & " " & nPort)

        BroadcastPortChange(DBT_DEVICEARRIVAL, "COM9:")
        BroadcastPortChange(DBT_DEVICEREMOVECOMPLETE, "COM9:")
        BroadcastPortChange(DBT_DEVICEARRIVAL, "DSK1:")

        Assert.Equal(New String() {"comEvPlugin 9", "comEvRemove 9"}, oSeen.ToArray())
    End Sub
End Class
