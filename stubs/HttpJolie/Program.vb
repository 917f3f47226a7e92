' Stand-in for DVD Profiler with its HTTPJolie plug-in, so that DoubleDips can be tried where DVD
' Profiler doesn't run. It listens on 127.0.0.1 at the port it is given (41415 when none), answers
' GET /ping with its version and prints the profile ID of each GET /select?id=.
Imports System.Net

Module Program

    Sub Main(args As String())
        Dim Port As Integer = If(args.Length > 0, CInt(args(0)), 41415)
        Dim Listener As New HttpListener
        Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
        Listener.Start()
        Console.WriteLine($"HTTPJolie stand-in listening on http://127.0.0.1:{Port}/")

        While True
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Answer As String = "OK"
            Select Case Context.Request.Url.AbsolutePath
                Case "/ping"
                    Answer = GetType(Program).Assembly.GetName.Version.ToString
                Case "/select"
                    Console.WriteLine($"Select profile {Context.Request.QueryString("id")}")
                Case Else
                    Context.Response.StatusCode = 404
                    Answer = "Not found"
            End Select
            Dim Body() As Byte = Text.Encoding.UTF8.GetBytes(Answer)
            Context.Response.OutputStream.Write(Body, 0, Body.Length)
            Context.Response.Close()
        End While
    End Sub

End Module
