Imports System.Net.Sockets

''' <summary>
''' A Debian Python server (FTP or SMTP) started on 127.0.0.1 for one test and stopped after it.
''' </summary>
Public Class LocalServer
    Implements IDisposable
    Public ReadOnly Port As Integer
    Private ReadOnly mProcess As Process

    Public Sub New(ByVal moduleAndArgs As String)
        ' Binding to port 0 lets the system pick a free port. The listener is stopped again so the
        ' server process can take that port.
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        ' Any "{port}" in the module arguments is replaced with the chosen port.
        mProcess = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m " & moduleAndArgs.Replace("{port}", Port.ToString())) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        ' The constructor polls up to 100 times, 100 ms apart, which is about ten seconds, until a
        ' connection succeeds. It throws if none does.
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("server did not start: " & moduleAndArgs)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is killed only if it is still running. WaitForExit then blocks until it is
        ' gone.
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.WaitForExit()
    End Sub
End Class
