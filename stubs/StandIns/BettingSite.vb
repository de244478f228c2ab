Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports SyraFen.Core.Models

''' <summary>
''' Stand-in for the betting site (TeleboatBrowser.LoginUrl): the login page, the vote screen that
''' opens in a window of its own, venue, race and bet-type selection, the bet list, the confirm
''' form, the vote result page, the balance and the paged contract list, with the element ids the
''' program uses. It checks the credentials it is sent, keeps each account's balance, which
''' accepted bets reduce, and lists its contracts; races and results come from the race-site
''' stand-in. The pages are Teleboat/login.html and Teleboat/vote.html.
''' </summary>
Public NotInheritable Class BettingSite

    Public Const Prefix As String = "/teleboat"
    Public Const PageSize As Integer = 3

    Public Class Account
        Public MemberNo, Pin, AuthPassword, VotePassword As String
        Public Balance As Integer
        Public ReadOnly Contracts As New List(Of Contract)
    End Class

    Public Class Contract
        Public No As String
        Public Time As Date
        Public Race As RaceKey
        Public Bets As New List(Of (BetType As BetType, Combination As String, Yen As Integer))
    End Class

    Private Shared ReadOnly KatiTypes As BetType() = {BetType.Trifecta, BetType.Win, BetType.Place, BetType.Exacta, BetType.Quinella, BetType.QuinellaPlace, BetType.Trifecta, BetType.Trio}

    Private ReadOnly _races As RaceSite
    Private ReadOnly _lock As New Object()
    Private ReadOnly _sessions As New Dictionary(Of String, Account)
    Private _contractSeq As Integer = 100000

    ''' <summary>The one account this stand-in knows (README: the stand-in's test account).</summary>
    Public ReadOnly Property DemoAccount As New Account With {.MemberNo = "00000001", .Pin = "1234", .AuthPassword = "demo1234", .VotePassword = "5678", .Balance = 50000}

    Public Sub New(races As RaceSite)
        _races = races
        ' Earlier purchases of the day, on races that have already finished.
        Dim day = Jst.Now.Date
        Dim jcd = races.Venues(day)(0)
        For r = 1 To 4
            Dim race As New RaceKey(day, jcd, r)
            Dim c = NewContract(race, races.Deadline(race).AddMinutes(-10))
            c.Bets.Add((BetType.Win, CStr(r Mod 3 + 1), 200))
            c.Bets.Add((BetType.Trifecta, "1-2-3", 100))
            DemoAccount.Contracts.Add(c)
        Next
    End Sub

    Private Function NewContract(race As RaceKey, time As Date) As Contract
        _contractSeq += 1
        Return New Contract With {.No = _contractSeq.ToString(CultureInfo.InvariantCulture), .Race = race, .Time = time}
    End Function

    Public Function Handle(req As Server.Request) As Server.Reply
        Dim path = req.Path.Substring(Prefix.Length)
        Dim account = SessionAccount(req)
        Select Case path
            Case "", "/"
                Return Page("login.html", "")
            Case "/login"
                Dim f = req.Form
                Dim a = DemoAccount
                Dim reply = Server.Reply.Html("ng")
                ' Only the one demo account can log in, unlike the real betting site, which serves
                ' many members.
                If f("memberNo") = a.MemberNo AndAlso f("pin") = a.Pin AndAlso f("authPassword") = a.AuthPassword Then
                    Dim sid = Guid.NewGuid().ToString("N")
                    SyncLock _lock
                        _sessions(sid) = a
                    End SyncLock
                    reply = Server.Reply.Html("ok")
                    reply.Headers("Set-Cookie") = $"tbsid={sid}; Path=/"
                End If
                Return reply
            Case "/tohyo/bet/selectBetTypeAction"
                If account Is Nothing Then Return Page("login.html", "ログインできませんでした。加入者番号・暗証番号・認証用パスワードを確かめてください。")
                Return VoteScreen(account, Nothing, Nothing)
            Case "/tohyo/bet/vote"
                If account Is Nothing Then Return Page("login.html", "ログインしてください。")
                Return Vote(account, req.Form)
            Case "/api/contracts"
                If account Is Nothing Then Return New Server.Reply With {.Status = 403}
                Return ContractPage(account, Integer.Parse(If(req.Query("page"), "1")))
        End Select
        Return Server.Reply.Html("<html><body>not found</body></html>", 404)
    End Function

    Private Function SessionAccount(req As Server.Request) As Account
        Dim cookie As String = Nothing
        If Not req.Headers.TryGetValue("Cookie", cookie) Then Return Nothing
        For Each part In cookie.Split(";"c)
            Dim kv = part.Trim().Split({"="c}, 2)
            If kv.Length = 2 AndAlso kv(0) = "tbsid" Then
                SyncLock _lock
                    Dim a As Account = Nothing
                    If _sessions.TryGetValue(kv(1), a) Then Return a
                End SyncLock
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function Page(name As String, message As String, Optional init As String = "null") As Server.Reply
        Dim dir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Teleboat")
        Dim html = IO.File.ReadAllText(IO.Path.Combine(dir, name)).Replace("__BASE__", Prefix).Replace("__MESSAGE__", Net.WebUtility.HtmlEncode(message)).Replace("__INIT__", init)
        Return Server.Reply.Html(html)
    End Function

    Private Function VoteScreen(a As Account, confirm As Object, errorText As String) As Server.Reply
        Dim now = Jst.Now
        Dim venues = _races.Venues(now.Date).Select(Function(jcd)
                                                         Dim open = Enumerable.Range(1, 12).Where(Function(r) _races.Deadline(New RaceKey(now.Date, jcd, r)) > now).ToList()
                                                         Return New With {jcd, .name = VenueCatalog.VenueName(jcd), .open = open.Count > 0, .nextRace = If(open.Count > 0, open(0), 12)}
                                                     End Function).ToList()
        Dim init = JsonSerializer.Serialize(New With {.balance = a.Balance, venues, confirm, .[error] = errorText})
        Return Page("vote.html", "", init)
    End Function

    Private Function Vote(a As Account, f As Specialized.NameValueCollection) As Server.Reply
        Dim now = Jst.Now
        Dim bets = JsonSerializer.Deserialize(Of List(Of Dictionary(Of String, JsonElement)))(f("bets"))
        Dim jcd = Integer.Parse(f("jcd")), rno = Integer.Parse(f("rno"))
        Dim race As New RaceKey(now.Date, jcd, rno)
        Dim total = bets.Sum(Function(b) b("units").GetInt32() * 100)
        Dim problem As String = Nothing
        If f("pass") <> a.VotePassword Then
            problem = "投票用パスワードが違います。"
        ElseIf f("amount") <> total.ToString(CultureInfo.InvariantCulture) Then
            problem = "購入金額が合計と合っていません。"
        ElseIf now >= _races.Deadline(race) Then
            problem = $"{race.DisplayName}は締め切りました。"
        ElseIf total > a.Balance Then
            problem = "購入限度額を超えています。"
        End If
        If problem IsNot Nothing Then
            Return VoteScreen(a, New With {jcd, rno, bets}, problem)
        End If

        Dim c As Contract
        SyncLock _lock
            c = NewContract(race, now)
            For Each b In bets
                c.Bets.Add((KatiTypes(b("kati").GetInt32()), b("combo").GetString(), b("units").GetInt32() * 100))
            Next
            a.Contracts.Add(c)
            a.Balance -= total
        End SyncLock
        Dim sb As New StringBuilder("<!DOCTYPE html><html lang=""ja""><head><meta charset=""utf-8""><title>投票結果</title></head><body>")
        sb.Append($"<div id=""toplogo""><a href=""{Prefix}/tohyo/bet/selectBetTypeAction"">テレボート</a></div>")
        sb.Append($"<p>購入限度額 <span id=""currentBetLimitAmount"">{a.Balance:#,0}</span>円</p>")
        sb.Append($"<div id=""voteHeadArea""><h3>投票結果</h3></div><div id=""confirmationArea""><div class=""establishmentBox""><table>")
        sb.Append($"<tr><th>契約番号</th><td>{c.No}</td></tr><tr><th>購入成立金額</th><td>{total:#,0}円</td></tr><tr><th>購入成立ベット数</th><td>{c.Bets.Count}件</td></tr>")
        sb.Append("</table></div></div><div id=""voteListArea""><div class=""voteListAreaInner""><table><tr><th>No</th><th>場</th><th>券種</th><th>組番</th><th>金額</th><th>結果</th></tr>")
        For i = 0 To c.Bets.Count - 1
            sb.Append($"<tr><td class=""indexNo"">{i + 1}</td><td>{race.DisplayName}</td><td>{BetTypeInfo.DisplayName(c.Bets(i).BetType)}</td><td class=""col5"">{c.Bets(i).Combination}</td><td class=""col6"">{c.Bets(i).Yen:#,0}円</td><td class=""col10"">成立</td></tr>")
        Next
        Return Server.Reply.Html(sb.Append("</table></div></div></body></html>").ToString())
    End Function

    Private Function ContractPage(a As Account, page As Integer) As Server.Reply
        Dim all As List(Of Contract)
        SyncLock _lock
            all = a.Contracts.OrderByDescending(Function(c) c.No).ToList()
        End SyncLock
        Dim rows = all.Skip((page - 1) * PageSize).Take(PageSize).Select(
            Function(c)
                Dim payout = _races.PayoutFor(c.Race, c.Bets.Select(Function(b) (b.BetType, b.Combination, b.Yen)))
                Return {c.No, If(payout > 0, "的中", "-"), c.Time.ToString("HH:mm", CultureInfo.InvariantCulture), VenueCatalog.VenueName(c.Race.Jcd),
                        c.Bets.Sum(Function(b) b.Yen).ToString("#,0", CultureInfo.InvariantCulture), If(payout > 0, payout.ToString("#,0", CultureInfo.InvariantCulture), "-")}
            End Function).ToList()
        Dim json = JsonSerializer.Serialize(New With {rows, .hasNext = all.Count > page * PageSize})
        Return New Server.Reply With {.ContentType = "application/json; charset=utf-8", .Body = Encoding.UTF8.GetBytes(json)}
    End Function

End Class
