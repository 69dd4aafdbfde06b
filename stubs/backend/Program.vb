' Stand-in for the chat backend and the AI chat-completions server: starts BackendServer on
' 127.0.0.1 (port from the first argument, 54330 when none) and runs until Enter or Ctrl+C.
Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 54330)
        Dim server As New BackendServer(port)
        server.Start()
        Console.WriteLine($"Backend stand-in on http://127.0.0.1:{server.Port} (anon key: any non-empty text)")
        Console.WriteLine($"AI chat-completions: http://127.0.0.1:{server.Port}/v1/chat/completions")
        If Console.IsInputRedirected Then
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Else
            Console.ReadLine()
        End If
        server.Stop()
    End Sub
End Module
