Imports SyraFen.Core.Licensing
Imports SyraFen.Core.Updates

Public Class LicenseAndUpdateTests

    ''' <summary>
    ''' A fixed clock keeps the expiry and grace-day checks independent of when the tests run.
    ''' </summary>
    Private Shared ReadOnly Now As Date = #2026-12-15 10:00:00#

    <Fact>
    Public Sub DecideAllowsOkRefusesOthersAndSavesTheAnswer()
        Dim saved As New LicenseSettings()
        Dim ok = LicenseClient.Decide(New LicenseResponse With {.Status = "ok", .Kind = "trial", .ExpiresUntil = "2026-12-31"}, saved, Now)
        Assert.True(ok.Allowed AndAlso ok.IsTrial)
        ' Decide writes the status, the expiry and the check time into the settings it is given.
        Assert.Equal(("ok", "2026-12-31", Now), (saved.LastStatus, saved.LastExpires, saved.LastCheckedAt))
        Dim refused = LicenseClient.Decide(New LicenseResponse With {.Status = "invalid", .Message = "無効なキーです"}, saved, Now)
        Assert.False(refused.Allowed)
        Assert.Equal("無効なキーです", refused.Message)
        ' A refusal also overwrites the saved status.
        Assert.Equal("invalid", saved.LastStatus)
    End Sub

    <Fact>
    Public Sub OfflineStartNeedsASavedOkWithinTheGraceDays()
        Dim saved As New LicenseSettings With {.LastStatus = "ok", .LastExpires = "2026-12-31", .LastCheckedAt = Now}
        ' With no response, a saved ok from 6 days earlier is allowed from the cache, while one
        ' from 8 days earlier is refused.
        Dim inGrace = LicenseClient.Decide(Nothing, saved, Now.AddDays(6))
        Assert.True(inGrace.Allowed AndAlso inGrace.FromCache)
        Assert.False(LicenseClient.Decide(Nothing, saved, Now.AddDays(8)).Allowed)
        Dim never = LicenseClient.Decide(Nothing, New LicenseSettings(), Now)
        Assert.False(never.Allowed)
        Assert.Equal("offline", never.Status)
    End Sub

    <Fact>
    Public Sub UpdateResultJudgesVersionMinimumAndHash()
        Dim hash = New String("a"c, 64)
        ' Version 1.2.0 against a running 1.1 is newer. A minimum of 1.0 is at or below 1.1, and
        ' the hash is 64 hex characters, so auto-update is allowed.
        Dim newer As New UpdateCheckResult(UpdateManifest.Parse($"{{""version"":""1.2.0"",""updateZipUrl"":""http://127.0.0.1/u.zip"",""updateZipSha256"":""{hash}"",""minVersion"":""1.0""}}"), New Version(1, 1))
        Assert.True(newer.IsNewer AndAlso newer.CanAutoUpdate)
        ' A running 0.9 is below the minimum of 1.0: the update still counts as newer, but it
        ' cannot be installed automatically.
        Dim tooOld As New UpdateCheckResult(newer.Manifest, New Version(0, 9))
        Assert.True(tooOld.IsNewer)
        Assert.False(tooOld.CanAutoUpdate)
        Dim badHash As New UpdateCheckResult(UpdateManifest.Parse("{""Version"":""2.0"",""UpdateZipUrl"":""http://127.0.0.1/u.zip"",""UpdateZipSha256"":""xyz""}"), New Version(1, 1))
        ' The hash xyz is not 64 hex characters, and that is enough to refuse auto-update.
        Assert.False(badHash.CanAutoUpdate)
        ' A manifest parsed from the JSON literal null is never judged newer.
        Assert.False(New UpdateCheckResult(UpdateManifest.Parse("null"), New Version(1, 1)).IsNewer)
    End Sub

End Class
