' Stand-in web: the sites that ixnerel reads, rendered from listings.xml. Start: mono StandInWeb.exe [port]
Module Program
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        Dim server As New StandInServer(port, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "listings.xml"))
        server.Start()
        Console.WriteLine("Stand-in web listening on 127.0.0.1:" & server.Port & " (HTTP proxy). Ctrl+C stops it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
