Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Starts stubs/serial/reader.py, the reader stand-in, on a pty linked as "COMn:" in the current
''' folder (where Mono's SerialPort opens "COMn:"), sends it control lines and ends it.
''' </summary>
Public Class ReaderStandIn
    Implements IDisposable

    Private ReadOnly m_oProcess As Process
    Private ReadOnly m_sPortName As String

    Public Sub New(ByVal nPort As Short, Optional ByVal iPackage As Integer = 128)
        m_sPortName = "COM" & nPort
        Dim sRoot As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sRoot, "CYTEREN.slnx"))
            sRoot = Path.GetDirectoryName(sRoot.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim oInfo As New ProcessStartInfo("python3", String.Format("""{0}"" ""{1}"" --package {2}", _
            Path.Combine(sRoot, "stubs", "serial", "reader.py"), _
            Path.Combine(Environment.CurrentDirectory, "COM" & nPort & ":"), iPackage))
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardInput = True
        oInfo.RedirectStandardOutput = True
        m_oProcess = Process.Start(oInfo)
        If m_oProcess.StandardOutput.ReadLine() <> "ready" Then Throw New IOException("reader stand-in did not start")
    End Sub

    ''' <summary>Sends one control line (see reader.py) and waits until it is done.</summary>
    Public Sub Control(ByVal sLine As String)
        m_oProcess.StandardInput.WriteLine(sLine)
        m_oProcess.StandardInput.Flush()
        m_oProcess.StandardOutput.ReadLine()
    End Sub

    ''' <summary>A reader of type T on the port the stand-in answers, opened.</summary>
    Public Function Open(Of T As {GNetPlus, New})() As T
        Dim oPort As New T()
        oPort.PortName = m_sPortName
        oPort.PortOpen = True
        Return oPort
    End Function

    ''' <summary>
    ''' Polls the port (Mono raises no DataReceived, so reading InBufferCount parses what came in)
    ''' until bDone says so or two seconds pass.
    ''' </summary>
    Public Shared Function WaitFor(ByVal oPort As GNetPlus, ByVal bDone As Func(Of Boolean)) As Boolean
        Dim iEnd As Integer = Environment.TickCount + 2000
        Do
            Dim iCount As Integer = oPort.InBufferCount
            If bDone() Then Return True
            Threading.Thread.Sleep(10)
        Loop While Environment.TickCount < iEnd
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oProcess.StandardInput.WriteLine("quit")
        m_oProcess.StandardInput.Flush()
        If Not m_oProcess.WaitForExit(5000) Then m_oProcess.Kill()
        m_oProcess.Dispose()
    End Sub
End Class
