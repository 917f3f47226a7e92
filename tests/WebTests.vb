Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' The tests share clsSettings and WebRequest.DefaultWebProxy, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An HttpListener on this machine that answers every request with Answer(its URL) and keeps the
''' URLs it was asked for.
''' </summary>
Friend Class TestServer
    Implements IDisposable

    ''' <summary>
    ''' Port is set by its field initializer before the body of New runs, so the prefix can use it.
    ''' </summary>
    Private ReadOnly m_Listener As New HttpListener
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of Uri)

    Public Sub New(Host As String, Answer As Func(Of Uri, String))
        m_Listener.Prefixes.Add($"http://{Host}:{Port}/")
        m_Listener.Start()
        ' One background loop serves requests one after another. GetContext blocks until a request
        ' arrives; once Dispose closes the listener, GetContext throws and the Catch ends the
        ' loop.
        Task.Run(
            Sub()
                Try
                    While True
                        Dim Context As HttpListenerContext = m_Listener.GetContext()
                        ' The URL is queued before the response is sent, so it is already recorded
                        ' when the caller gets its answer.
                        Requests.Enqueue(Context.Request.Url)
                        Dim Body() As Byte = Text.Encoding.UTF8.GetBytes(Answer(Context.Request.Url))
                        Context.Response.OutputStream.Write(Body, 0, Body.Length)
                        Context.Response.Close()
                    End While
                Catch ex As Exception
                    ' The listener was closed.
                End Try
            End Sub)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the operating system choose an unused port. The port is read and then
        ' released for the server to take.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Close()
    End Sub
End Class

Public Class WebTests

    <Fact>
    Public Sub CheckUpdateReturnsOnlyANewerListedVersion()
        ' The update list's address stays as the code names it; a proxy on this machine serves it.
        ' Mono's HttpListener answers a proxied request only under the prefix host "*".
        Using Server As New TestServer("*", Function(Url) "Other 9.0.0" & vbLf & "DoubleDips 1.10.0" & vbLf & "no version here")
            ' The old proxy is restored in Finally so that later tests are not routed through this
            ' server.
            Dim OldProxy As IWebProxy = WebRequest.DefaultWebProxy
            ' Every WebRequest now goes to the local server as a proxy, so the request keeps its
            ' real absolute URL.
            WebRequest.DefaultWebProxy = New WebProxy($"http://127.0.0.1:{Server.Port}/")
            Try
                ' The list offers DoubleDips 1.10.0. Only 1.9.0 gets it back, so versions are
                ' compared by number: as text, "1.10.0" sorts before "1.9.0". An equal or higher
                ' version, or an unlisted name, gives an empty string.
                Assert.Equal("1.10.0", clsUpdate.CheckUpdate("DoubleDips", "1.9.0"))
                Assert.Equal(String.Empty, clsUpdate.CheckUpdate("DoubleDips", "1.10.0"))
                Assert.Equal(String.Empty, clsUpdate.CheckUpdate("DoubleDips", "2.0.0"))
                Assert.Equal(String.Empty, clsUpdate.CheckUpdate("Unknown", "1.0.0"))
                Assert.Equal("updates.example", Server.Requests.First.Host)
            Finally
                WebRequest.DefaultWebProxy = OldProxy
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub JolieAnswersPingAndSelectsProfilesWhenInUse()
        ' The server answers /ping with a version string and any other path with OK.
        Using Server As New TestServer("127.0.0.1", Function(Url) If(Url.AbsolutePath = "/ping", "1.4.2", "OK"))
            clsSettings.UseLocalIP = False
            clsSettings.IpAddress = "127.0.0.1"
            clsSettings.PortNum = Server.Port

            Assert.Equal(New Version(1, 4, 2), clsJolie.Ping)
            clsSettings.UseHttpJolie = True
            ' The id is sent URL-encoded, with the space as %20. The assertion below shows that
            ' only the selection made while UseHttpJolie was True sent a request.
            clsProfiler.SelectProfile("123 45")
            clsSettings.UseHttpJolie = False
            clsProfiler.SelectProfile("678")

            Assert.Equal({"/ping", "/select?id=123%2045"}, Server.Requests.Select(Function(Url) Url.PathAndQuery))
        End Using
    End Sub

    <Fact>
    Public Sub PingIsVersionZeroWhenNothingAnswers()
        clsSettings.IpAddress = "127.0.0.1"
        ' Nothing listens on a fresh free port, so the connection fails and Ping reports version
        ' 0.0.
        clsSettings.PortNum = TestServer.FreePort
        Assert.Equal(New Version(0, 0), clsJolie.Ping)
    End Sub

End Class
