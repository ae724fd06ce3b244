' Stand-in for the .NET Compact Framework's Microsoft.WindowsCE.Forms MessageWindow and Message,
' which only the Windows CE host provides. No Win32 calls: each live window gets a handle of its
' own, SendMessage hands a message to the window whose Hwnd it names, and HWND_BROADCAST (&HFFFF)
' hands it to every live (not yet collected) window, as the OS broadcasts WM_DEVICECHANGE. PostMessage delivers on the
' thread that created the window when that thread has a synchronization context, else at once.
Imports System.Collections.Generic
Imports System.Threading

Namespace Microsoft.WindowsCE.Forms

    Public Structure Message
        Public HWnd As IntPtr
        Public Msg As Integer
        Public WParam As IntPtr
        Public LParam As IntPtr
    End Structure

    Public Class MessageWindow

        Public Const HWND_BROADCAST As Integer = &HFFFF

        Private Shared ReadOnly m_oWindows As New Dictionary(Of IntPtr, WeakReference)
        Private Shared m_iNextHandle As Integer = &H10000

        Private m_hWnd As IntPtr
        Private ReadOnly m_oContext As SynchronizationContext = SynchronizationContext.Current

        Public Sub New()
            SyncLock m_oWindows
                m_iNextHandle += 1
                m_hWnd = New IntPtr(m_iNextHandle)
                m_oWindows(m_hWnd) = New WeakReference(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property Hwnd() As IntPtr
            Get
                Return m_hWnd
            End Get
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Private Shared Function Targets(ByVal hWnd As IntPtr) As List(Of MessageWindow)
            Dim oList As New List(Of MessageWindow)
            SyncLock m_oWindows
                For Each oEntry As KeyValuePair(Of IntPtr, WeakReference) In m_oWindows
                    Dim oWindow As MessageWindow = CType(oEntry.Value.Target, MessageWindow)
                    If oWindow IsNot Nothing AndAlso _
                        (hWnd.ToInt32() = HWND_BROADCAST OrElse oEntry.Key = hWnd) Then oList.Add(oWindow)
                Next
            End SyncLock
            Return oList
        End Function

        Public Shared Sub SendMessage(ByRef m As Message)
            For Each oWindow As MessageWindow In Targets(m.HWnd)
                oWindow.WndProc(m)
            Next
        End Sub

        Public Shared Function PostMessage(ByRef m As Message) As Boolean
            Dim oMsg As Message = m
            Dim oList As List(Of MessageWindow) = Targets(m.HWnd)
            For Each oWindow As MessageWindow In oList
                Dim oTarget As MessageWindow = oWindow
                If oTarget.m_oContext Is Nothing Then
                    oTarget.WndProc(oMsg)
                Else
                    oTarget.m_oContext.Post(Sub(o) oTarget.WndProc(oMsg), Nothing)
                End If
            Next
            Return oList.Count > 0
        End Function
    End Class

End Namespace
