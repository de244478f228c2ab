Imports StandIns

''' <summary>The stand-ins of stubs/, started once for the whole test run on a free port of 127.0.0.1.</summary>
Public Module StandIn

    Private ReadOnly _server As New Lazy(Of Server)(
        Function()
            ' The program's settings, ledger and captures go to a folder of this run, not the user's.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", IO.Path.Combine(IO.Path.GetTempPath(), "syrafen-tests-" & Guid.NewGuid().ToString("N")))
            Environment.SetEnvironmentVariable("SYRAFEN_OPENED_LOG", OpenedLog)
            Environment.SetEnvironmentVariable("PATH", IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "bin")) & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
            Dim s = Server.Start(0)
            Environment.SetEnvironmentVariable("SYRAFEN_BOATRACE_URL", s.BaseUrl)
            Environment.SetEnvironmentVariable("SYRAFEN_TELEBOAT_URL", s.BaseUrl & BettingSite.Prefix & "/")
            Environment.SetEnvironmentVariable("SYRAFEN_LICENSE_URL", s.BaseUrl & LicenseServer.Path)
            Environment.SetEnvironmentVariable("SYRAFEN_UPDATE_MANIFEST", s.BaseUrl & UpdateServer.Prefix & "/config.json")
            Return s
        End Function)

''' <summary>Where the browser and explorer.exe stand-ins record what they were asked to open.</summary>
    Public ReadOnly OpenedLog As String = IO.Path.Combine(IO.Path.GetTempPath(), $"syrafen-opened-{Guid.NewGuid():N}.log")

    Public ReadOnly Property Site As Server
        Get
            Return _server.Value
        End Get
    End Property

''' <summary>The betting stand-in's account, with another vote password or PIN where a test needs one.</summary>
    Public Function DemoCredentials(Optional votePassword As String = Nothing, Optional pin As String = Nothing) As SyraFen.Teleboat.TeleboatCredentials
        Dim a = Site.BettingSite.DemoAccount
        Return New SyraFen.Teleboat.TeleboatCredentials With {.MemberNo = a.MemberNo, .Pin = If(pin, a.Pin), .AuthPassword = a.AuthPassword, .VotePassword = If(votePassword, a.VotePassword)}
    End Function

    Public ReadOnly Property Today As Date
        Get
            Return DateTime.UtcNow.AddHours(9).Date
        End Get
    End Property

    ''' <summary>Waits until the condition holds, up to the given seconds.</summary>
    Public Async Function WaitUntil(condition As Func(Of Boolean), seconds As Integer) As Task(Of Boolean)
        Dim until = DateTime.UtcNow.AddSeconds(seconds)
        While Not condition()
            If DateTime.UtcNow > until Then Return False
            Await Task.Delay(100)
        End While
        Return True
    End Function

End Module
