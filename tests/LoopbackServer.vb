Imports System.Net

''' <summary>
''' Answers one HTTP request on this machine's loopback address with the given response.
''' </summary>
Friend NotInheritable Class LoopbackServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Url As String

    Public Sub New(respond As Action(Of HttpListenerResponse))
        ' Binding to port 0 lets the system pick a free port. It is read back and released so
        ' HttpListener can take it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        _listener.Prefixes.Add(Url)
        _listener.Start()
        ' A background thread serves one request and ends, and it cannot keep the test process
        ' alive. Every exception is swallowed, including the one GetContext throws when Dispose
        ' closes the listener before any request arrives.
        Dim worker As New Threading.Thread(Sub()
                                               Try
                                                   Dim context = _listener.GetContext()
                                                   respond(context.Response)
                                                   context.Response.Close()
                                               Catch
                                               End Try
                                           End Sub) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener releases the port and wakes a GetContext still waiting.
        _listener.Close()
    End Sub
End Class
