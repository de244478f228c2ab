' Stand-in servers for the hosts this program talks to and that can't be reached here.
' One process, one port on 127.0.0.1; each site answers under its own paths (see Server.vb).
Module Program

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 8790)
        Dim server = StandIns.Server.Start(port)
        Console.WriteLine($"stand-ins listening on {server.BaseUrl}")
        Console.WriteLine($"  SYRAFEN_BOATRACE_URL={server.BaseUrl}")
        Console.WriteLine($"  SYRAFEN_TELEBOAT_URL={server.BaseUrl}{BettingSite.Prefix}/")
        Console.WriteLine($"  SYRAFEN_LICENSE_URL={server.BaseUrl}{LicenseServer.Path}")
        Console.WriteLine($"  SYRAFEN_UPDATE_MANIFEST={server.BaseUrl}{UpdateServer.Prefix}/config.json")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
