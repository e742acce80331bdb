Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts a stand-in program from stubs/ under mono on a free port, and ends it on Dispose.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly m_prcProcess As Process

    Public Sub New(strExe As String, ParamArray astrArgs As String())
        ' Port 0 lets the OS pick a free loopback port; the probe stops at once so that the child
        ' process can bind the same number.
        Dim tlProbe As New TcpListener(IPAddress.Loopback, 0)
        tlProbe.Start()
        Port = CType(tlProbe.LocalEndpoint, IPEndPoint).Port
        tlProbe.Stop()

        Dim strExePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strExe)
        ' The port comes first, then each extra argument in quotes so that paths with spaces
        ' survive; stderr is redirected so that a failed start can be reported.
        m_prcProcess = Process.Start(New ProcessStartInfo("mono", """" & strExePath & """ " & Port & " " & String.Join(" ", astrArgs.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Ready once it accepts a connection.
        For intTry As Integer = 1 To 100
            Try
                ' Tries up to 100 times, 100 ms apart, which is about ten seconds, until a
                ' connection succeeds.
                Using tcClient As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Reached only when no attempt connected; ReadToEnd returns once the process closes its
        ' error stream.
        Throw New InvalidOperationException(strExe & " did not start: " & m_prcProcess.StandardError.ReadToEnd())
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the process only if it is still running, then waits so that the process has ended
        ' before the caller deletes files.
        If Not m_prcProcess.HasExited Then m_prcProcess.Kill()
        m_prcProcess.WaitForExit()
    End Sub
End Class
