Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Threading
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Licensing
Imports SyraFen.Core.Settings
Imports SyraFen.Core.Updates

''' <summary>
''' このPCのライセンス確認。ハードウェアID・ライセンスキー・バージョンをライセンスのサーバーに送り、
''' LicenseClient.Decide で起動の可否を決める。通信の失敗も判定に回し、呼び出し元へは例外を出さない。
''' </summary>
Friend Module LicenseManager

    ''' <summary>
    ''' Used by IsNearExpiry: seven days or fewer left counts as near expiry.
    ''' </summary>
    Private Const NearExpiryDays As Integer = 7

    ''' <summary>最後の確認の結果（まだ確認していなければ Nothing）。</summary>
    Public Property Current As LicenseDecision

    ''' <summary>確かめて Current を更新する。結果は settings.License にも残る（保存は呼び出し側）。</summary>
    Public Async Function CheckAsync(settings As AppSettings, Optional ct As CancellationToken = Nothing) As Task(Of LicenseDecision)
        Dim decision As LicenseDecision
        ' Taken once before the request, so the online and the fallback decision judge against the
        ' same moment.
        Dim nowJst = New ServerClock().Now
        Try
            Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}
                Dim response = Await LicenseClient.CheckAsync(http, HardwareId(), settings.License.Key,
                                                              AppVersion.ToDisplay(AppUpdate.CurrentVersion), ct, LicenseClient.LicenseUrl).ConfigureAwait(False)
                decision = LicenseClient.Decide(response, settings.License, nowJst)
            End Using
        Catch ex As Exception
            ' 通信・応答の失敗は「応答なし」として前回の確認結果で判定する。
            decision = LicenseClient.Decide(Nothing, settings.License, nowJst)
        End Try
        ' Current is set only after a decision exists, so StatusText and the expiry checks never
        ' read a half-finished check.
        Current = decision
        Return decision
    End Function

    ''' <summary>
    ''' このPCを表すID。PC名・ユーザー名・ネットワークの物理アドレスから作る SHA-256（16進）。
    ''' </summary>
    Public Function HardwareId() As String
        ' Loopback interfaces and empty or all-zero addresses are left out; sorting makes the
        ' result independent of the order in which interfaces are enumerated.
        Dim macs = NetworkInterface.GetAllNetworkInterfaces().
            Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback).
            Select(Function(n) n.GetPhysicalAddress().ToString()).Where(Function(m) m <> "" AndAlso m.Trim("0"c) <> "").OrderBy(Function(m) m)
        ' e.g. "MACHINE|USER|001A2B3C4D5E|…"; any change of machine name, user name or set of
        ' adapters gives a different ID.
        Dim source = String.Join("|", {Environment.MachineName, Environment.UserName}.Concat(macs))
        Using sha = SHA256.Create()
            ' The UTF-8 bytes of the joined text are hashed to 64 lowercase hex digits.
            Return String.Concat(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(source)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>状態の一文（例:「ライセンス有効（2027/03/31 まで・あと 106 日）」）。</summary>
    Public Function StatusText(now As Date) As String
        Dim d = Current
        ' The order matters: no check yet, then refused, then the two allowed kinds.
        If d Is Nothing Then Return "ライセンス未確認"
        If Not d.Allowed Then Return "ライセンスを確認できません"
        Dim kind = If(d.IsTrial, "お試し中", "ライセンス有効")
        Dim days = d.RemainingDays(now)
        ' Negative remaining days, as after the expiry day, show as 0; without an expiry date only
        ' the kind is shown.
        Dim text = If(d.Expires.HasValue, $"{kind}（{d.Expires.Value:yyyy/MM/dd} まで・あと {Math.Max(0, days.Value)} 日）", kind)
        ' A decision with FromCache set gets "・オフライン" appended.
        Return If(d.FromCache, text & "・オフライン", text)
    End Function

    ''' <summary>使えていて、期限まで 7 日以内か。</summary>
    Public Function IsNearExpiry(now As Date) As Boolean
        Dim d = Current
        If d Is Nothing OrElse Not d.Allowed Then Return False
        Dim days = d.RemainingDays(now)
        ' Values at or below zero also count, so an allowed decision past its date still reports
        ' near expiry.
        Return days.HasValue AndAlso days.Value <= NearExpiryDays
    End Function

    ''' <summary>使えると判定した期限の日を過ぎたか（過ぎたら確かめ直す）。</summary>
    Public Function PassedExpiry(now As Date) As Boolean
        Dim d = Current
        ' Only the date parts are compared, so the expiry day itself is still inside and only the
        ' next day returns True; decisions without an expiry date never pass.
        Return d IsNot Nothing AndAlso d.Allowed AndAlso d.Expires.HasValue AndAlso now.Date > d.Expires.Value.Date
    End Function

End Module
