Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports SyraFen.Core.Models

''' <summary>
''' Stand-in for the race website (BoatraceUrls.BaseUrl): the day index, each venue's race list,
''' the five odds pages, race cards, racer photos, the payout list and result pages, in the page
''' shapes that BoatraceParsers reads. Everything is computed from a little data of its own and
''' the clock: today's deadlines are spread around the time the server started, odds move every
''' 30 seconds until the deadline and are final after it, and results appear 5 minutes later
''' (both can be set).
''' </summary>
Public NotInheritable Class RaceSite

    Private Shared ReadOnly Surnames As String() = {"青木", "石川", "上田", "江口", "大西", "加藤", "木村", "久保", "小林", "佐藤", "清水", "田中", "中村", "西山", "長谷川", "松本", "山口", "吉田"}
    Private Shared ReadOnly GivenNames As String() = {"翔太", "大輔", "健一", "美咲", "拓也", "亮", "さくら", "誠", "直樹", "由香", "浩二", "奈々"}
    Private Shared ReadOnly Grades As String() = {"is-SG", "is-G1", "is-G3", "is-ippan"}
    Private Shared ReadOnly Techniques As String() = {"逃げ", "差し", "まくり", "まくり差し", "抜き", "恵まれ"}
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>Time of day that today's race 6 at the first venue closes; the others spread around it.</summary>
    Public Property Anchor As TimeSpan

    ''' <summary>How often the odds move.</summary>
    Public Property TickSeconds As Integer = 30

    ''' <summary>How long after the deadline a race's result is out.</summary>
    Public Property ResultDelayMinutes As Integer = 5

    Public Sub New()
        Dim t = Jst.Now.TimeOfDay
        t = TimeSpan.FromMinutes(Math.Floor(t.TotalMinutes / 10) * 10)
        Anchor = If(t < TimeSpan.FromMinutes(80), TimeSpan.FromMinutes(80), If(t > TimeSpan.FromHours(22), TimeSpan.FromHours(22), t))
    End Sub

    Public Function Handle(path As String, q As NameValueCollection, now As Date) As Server.Reply
        If path.StartsWith("/racerphoto/") Then Return Photo(IO.Path.GetFileNameWithoutExtension(path))
        Dim day = Date.ParseExact(q("hd"), "yyyyMMdd", Inv)
        Select Case IO.Path.GetFileName(path)
            Case "index" : Return Server.Reply.Html(DayIndex(day, now))
            Case "raceindex" : Return Server.Reply.Html(VenueRaces(day, Integer.Parse(q("jcd")), now))
            Case "racelist" : Return Server.Reply.Html(RaceCard(Key(day, q)))
            Case "pay" : Return Server.Reply.Html(PayoutList(day, now))
            Case "raceresult" : Return Server.Reply.Html(ResultPage(Key(day, q), now))
            Case "odds3t" : Return Server.Reply.Html(OddsPage(Key(day, q), now, {(BetType.Trifecta, "3連単オッズ")}))
            Case "odds3f" : Return Server.Reply.Html(OddsPage(Key(day, q), now, {(BetType.Trio, "3連複オッズ")}))
            Case "odds2tf" : Return Server.Reply.Html(OddsPage(Key(day, q), now, {(BetType.Exacta, "2連単オッズ"), (BetType.Quinella, "2連複オッズ")}))
            Case "oddsk" : Return Server.Reply.Html(OddsPage(Key(day, q), now, {(BetType.QuinellaPlace, "拡連複オッズ")}))
            Case "oddstf" : Return Server.Reply.Html(OddsPage(Key(day, q), now, {(BetType.Win, "単勝オッズ"), (BetType.Place, "複勝オッズ")}))
        End Select
        Return Server.Reply.Html("<html><body>not found</body></html>", 404)
    End Function

    Private Shared Function Key(day As Date, q As NameValueCollection) As RaceKey
        Return New RaceKey(day, Integer.Parse(q("jcd")), Integer.Parse(q("rno")))
    End Function

#Region "schedule and racers"

    ''' <summary>Four venues a day, chosen from the date.</summary>
    Public Function Venues(day As Date) As Integer()
        Dim seed = day.DayOfYear + day.Year
        Return {0, 7, 13, 19}.Select(Function(o) (seed + o) Mod 24 + 1).ToArray()
    End Function

    Public Function Deadline(race As RaceKey) As Date
        Dim today = Jst.Now.Date
        Dim center = If(race.RaceDate = today, Anchor, TimeSpan.FromHours(14))
        Dim index = Array.IndexOf(Venues(race.RaceDate), race.Jcd)
        Return race.RaceDate + center + TimeSpan.FromMinutes((race.RaceNo - 6) * 15 + index * 4)
    End Function

    Private Function IsVenue(race As RaceKey) As Boolean
        Return Venues(race.RaceDate).Contains(race.Jcd) AndAlso race.RaceNo >= 1 AndAlso race.RaceNo <= 12
    End Function

    Public Shared Function Toban(race As RaceKey, boat As Integer) As Integer
        Return 3000 + (race.Jcd * 97 + race.RaceNo * 31 + boat * 173 + race.RaceDate.DayOfYear * 7) Mod 2000
    End Function

    Private Shared Function RacerName(toban As Integer) As String
        Return Surnames(toban Mod Surnames.Length) & "　" & GivenNames((toban \ 7) Mod GivenNames.Length)
    End Function

    Private Shared Function RacerClass(toban As Integer) As String
        Return {"A1", "A2", "B1", "B2"}(toban Mod 4)
    End Function

    ''' <summary>Each boat's chance to win at a moment: the inside lanes and A1 racers are stronger, and it drifts every 30 seconds.</summary>
    Private Function Strengths(race As RaceKey, at As Date) As Double()
        Dim tick = Math.Floor((at - race.RaceDate).TotalSeconds / TickSeconds)
        Dim w(6) As Double
        For b = 1 To 6
            Dim t = Toban(race, b)
            w(b) = Math.Pow(7 - b, 1.4) * (1.3 - (t Mod 4) * 0.12) * (1 + 0.25 * Math.Sin(tick * 0.9 + b * 1.7 + race.RaceNo))
        Next
        Dim sum = w.Sum()
        Return w.Select(Function(x) x / sum).ToArray()
    End Function

    ''' <summary>The chance of every finishing order of the first three.</summary>
    Private Function Orders(race As RaceKey, at As Date) As Dictionary(Of (Integer, Integer, Integer), Double)
        Dim p = Strengths(race, at)
        Dim r As New Dictionary(Of (Integer, Integer, Integer), Double)
        For a = 1 To 6
            For b = 1 To 6
                For c = 1 To 6
                    If a = b OrElse b = c OrElse a = c Then Continue For
                    r((a, b, c)) = p(a) * p(b) / (1 - p(a)) * p(c) / (1 - p(a) - p(b))
                Next
            Next
        Next
        Return r
    End Function

    ''' <summary>Odds of one combination: 75% returned over its chance, to one decimal.</summary>
    Private Function OddsOf(bt As BetType, combination As String, orders As Dictionary(Of (Integer, Integer, Integer), Double)) As Double
        Dim boats = combination.Split("-"c, "="c).Select(Function(s) Integer.Parse(s)).ToArray()
        Dim chance = orders.Where(Function(kv) Wins(bt, boats, {kv.Key.Item1, kv.Key.Item2, kv.Key.Item3})).Sum(Function(kv) kv.Value)
        Return Math.Max(1.0, Math.Round(0.75 / chance, 1))
    End Function

    Private Shared Function Wins(bt As BetType, boats As Integer(), order As Integer()) As Boolean
        Select Case bt
            Case BetType.Trifecta : Return boats.SequenceEqual(order)
            Case BetType.Trio : Return boats.All(Function(b) order.Contains(b))
            Case BetType.Exacta : Return boats.SequenceEqual(order.Take(2))
            Case BetType.Quinella : Return boats.All(Function(b) order.Take(2).Contains(b))
            Case BetType.QuinellaPlace : Return boats.All(Function(b) order.Contains(b))
            Case BetType.Win : Return boats(0) = order(0)
            Case Else : Return order.Take(2).Contains(boats(0))
        End Select
    End Function

    Private Shared Function Clock(t As Date) As String
        Return t.ToString("HH:mm", Inv)
    End Function

#End Region

#Region "pages"

    Private Function DayIndex(day As Date, now As Date) As String
        Dim sb As New StringBuilder("<html><body><div class=""table1""><table>")
        Dim venues = Me.Venues(day)
        For i = 0 To venues.Length - 1
            Dim jcd = venues(i)
            Dim last = Deadline(New RaceKey(day, jcd, 12))
            Dim status = If(now > last, "発売終了", If(day > now.Date, "発売前", "発売中"))
            Dim zone = If(i = 3, " is-nighter", "")
            sb.Append($"<tbody><tr><td class=""is-arrow1""><a href=""/owpc/pc/race/raceindex?jcd={jcd:00}&amp;hd={day:yyyyMMdd}"">{VenueCatalog.VenueName(jcd)}</a></td>")
            sb.Append($"<td>{status}</td><td class=""{Grades(i)}{zone}"">{VenueCatalog.VenueName(jcd)}カップ</td>")
            sb.Append($"<td>{day.AddDays(-1):M/d}-{day.AddDays(4):M/d}<br>2日目</td></tr></tbody>")
        Next
        Return sb.Append("</table></div></body></html>").ToString()
    End Function

    Private Function VenueRaces(day As Date, jcd As Integer, now As Date) As String
        Dim sb As New StringBuilder($"<html><body><h2>{VenueCatalog.VenueName(jcd)}</h2><table><tr><th>レース</th><th>締切予定時刻</th><th></th><th>1</th><th>2</th><th>3</th><th>4</th><th>5</th><th>6</th></tr>")
        If Venues(day).Contains(jcd) Then
            For r = 1 To 12
                Dim race As New RaceKey(day, jcd, r)
                Dim dl = Deadline(race)
                sb.Append($"<tr><td><a href=""/owpc/pc/race/racelist?rno={r}&amp;jcd={jcd:00}&amp;hd={day:yyyyMMdd}"">{r}R</a></td><td>{Clock(dl)}</td><td>{If(now >= dl, "締切", "投票")}</td>")
                For b = 1 To 6
                    Dim t = Toban(race, b)
                    sb.Append($"<td><a href=""/owpc/pc/data/racersearch/profile?toban={t}"">{RacerName(t)}</a><div class=""is-fs12"">{RacerClass(t)}</div></td>")
                Next
                sb.Append("</tr>")
            Next
        End If
        Return sb.Append("</table></body></html>").ToString()
    End Function

    Private Function RaceCard(race As RaceKey) As String
        Dim sb As New StringBuilder($"<html><body><h2>{race.DisplayName} 出走表</h2><div class=""table1""><table>")
        If IsVenue(race) Then
            For b = 1 To 6
                Dim t = Toban(race, b)
                Dim win = 4 + (t Mod 40) / 10.0
                sb.Append($"<tbody><tr><td>{ChrW(&HFF10 + b)}</td><td><img src=""/racerphoto/{t}.jpg""></td>")
                sb.Append($"<td><div>{t} / <span>{RacerClass(t)}</span></div><div><a href=""/owpc/pc/data/racersearch/profile?toban={t}"">{RacerName(t)}</a></div>")
                sb.Append($"<div>{{0}}/{{1}}<br>{25 + t Mod 30}歳/{50 + (t Mod 9) * 0.5:0.0}kg</div></td>".Replace("{0}", {"東京", "大阪", "福岡", "愛知"}(t Mod 4)).Replace("{1}", {"埼玉", "兵庫", "長崎", "静岡"}(t Mod 4)))
                sb.Append($"<td>F{t Mod 2}<br>L0<br>0.{10 + t Mod 10}</td><td>{win.ToString("0.00", Inv)}<br>{(win * 7).ToString("0.00", Inv)}</td>")
                sb.Append($"<td>{(win - 0.5).ToString("0.00", Inv)}<br>{(win * 6).ToString("0.00", Inv)}</td><td>{10 + t Mod 60}<br>{(30 + t Mod 25).ToString("0.00", Inv)}</td>")
                sb.Append($"<td>{20 + t Mod 50}<br>{(28 + t Mod 20).ToString("0.00", Inv)}</td></tr></tbody>")
            Next
        End If
        Return sb.Append("</table></div></body></html>").ToString()
    End Function

    Private Function OddsPage(race As RaceKey, now As Date, sections As (BetType, String)()) As String
        Dim sb As New StringBuilder($"<html><body><h2>{race.DisplayName}</h2>")
        If Not IsVenue(race) Then Return sb.Append("</body></html>").ToString()
        Dim dl = Deadline(race)
        Dim closed = now >= dl
        Dim at = If(closed, dl, now)
        Dim updated = race.RaceDate.AddSeconds(Math.Floor((at - race.RaceDate).TotalSeconds / TickSeconds) * TickSeconds)
        sb.Append(If(closed, "<p class=""tab4_time"">締切時オッズ</p>", $"<p class=""tab4_refreshText"">オッズ更新時間 {Clock(updated)}</p>"))
        sb.Append("<table><tr><td>締切予定時刻</td>")
        For r = 1 To 12
            sb.Append($"<td>{Clock(Deadline(New RaceKey(race.RaceDate, race.Jcd, r)))}</td>")
        Next
        sb.Append("</tr></table>")
        Dim orders = Me.Orders(race, at)
        For Each section In sections
            sb.Append($"<div class=""title7""><h3 class=""title7_title""><span class=""title7_mainLabel"">{section.Item2}</span></h3></div><div class=""table1""><table><tbody><tr>")
            For Each combination In BetTypeInfo.PageOrderCombinations(section.Item1)
                Dim v = OddsOf(section.Item1, combination, orders)
                ' Place and QuinellaPlace are sold as a range of odds.
                Dim text = If(section.Item1 = BetType.Place OrElse section.Item1 = BetType.QuinellaPlace,
                              $"{Math.Max(1.0, v * 0.8).ToString("0.0", Inv)}-{(v * 1.3).ToString("0.0", Inv)}", v.ToString("0.0", Inv))
                sb.Append($"<td class=""oddsPoint"">{text}</td>")
            Next
            sb.Append("</tr></tbody></table></div>")
        Next
        Return sb.Append("</body></html>").ToString()
    End Function

    ''' <summary>The finishing order, drawn once per race from its final chances.</summary>
    Private Function FinishOrder(race As RaceKey) As Integer()
        Dim p = Strengths(race, Deadline(race))
        ' The result is drawn by a seeded random generator from the boats' chances, not taken from
        ' a raced event as on the real race site.
        Dim rnd As New Random(race.GetHashCode())
        Dim left = Enumerable.Range(1, 6).ToList()
        Dim order As New List(Of Integer)
        While left.Count > 0
            Dim x = rnd.NextDouble() * left.Sum(Function(b) p(b))
            Dim pick = left.Last()
            For Each b In left
                x -= p(b)
                If x <= 0 Then pick = b : Exit For
            Next
            order.Add(pick) : left.Remove(pick)
        End While
        Return order.ToArray()
    End Function

    Private Function IsDecided(race As RaceKey, now As Date) As Boolean
        Return IsVenue(race) AndAlso now >= Deadline(race).AddMinutes(ResultDelayMinutes)
    End Function

    ''' <summary>Every winning combination of a race with its payout in yen and its popularity.</summary>
    Private Function Payouts(race As RaceKey) As List(Of (BetType, String, Integer, Integer))
        Dim order = FinishOrder(race)
        Dim orders = Me.Orders(race, Deadline(race))
        Dim r As New List(Of (BetType, String, Integer, Integer))
        For Each bt In BetTypeInfo.AllBetTypes
            Dim all = BetTypeInfo.PageOrderCombinations(bt).Select(Function(c) (c, OddsOf(bt, c, orders))).OrderBy(Function(x) x.Item2).ToList()
            For i = 0 To all.Count - 1
                Dim boats = BetTypeInfo.ParseCombination(all(i).c)
                If Wins(bt, boats, order.Take(3).ToArray()) Then r.Add((bt, all(i).c, CInt(all(i).Item2 * 100), i + 1))
            Next
        Next
        Return r
    End Function

    ''' <summary>What a ticket of these bets pays back once the race is decided (0 before, or when none hit).</summary>
    Public Function PayoutFor(race As RaceKey, bets As IEnumerable(Of (BetType, String, Integer))) As Integer
        If Not IsDecided(race, Jst.Now) Then Return 0
        Dim won = Payouts(race)
        Return bets.Sum(Function(b) won.Where(Function(w) w.Item1 = b.Item1 AndAlso w.Item2 = b.Item2).Sum(Function(w) w.Item3 * b.Item3 \ 100))
    End Function

    Private Function PayoutList(day As Date, now As Date) As String
        Dim sb As New StringBuilder("<html><body><div class=""table1""><table>")
        For Each jcd In Venues(day)
            sb.Append($"<tbody><tr><th>{VenueCatalog.VenueName(jcd)}</th>")
            For r = 1 To 12
                Dim race As New RaceKey(day, jcd, r)
                Dim href = $"/owpc/pc/race/raceresult?rno={r}&amp;jcd={jcd:00}&amp;hd={day:yyyyMMdd}"
                If Not IsDecided(race, now) Then
                    sb.Append($"<td data-href=""{href}""></td><td data-href=""{href}""></td><td data-href=""{href}""></td>")
                    Continue For
                End If
                Dim p = Payouts(race).First(Function(x) x.Item1 = BetType.Trifecta)
                sb.Append($"<td data-href=""{href}"">{String.Concat(p.Item2.Split("-"c).Select(Function(b) $"<span class=""numberSet1_number"">{b}</span>"))}</td>")
                sb.Append($"<td data-href=""{href}""><span class=""is-payout2"">&yen;{p.Item3:#,0}</span></td><td data-href=""{href}"">{p.Item4}</td>")
            Next
            sb.Append("</tr></tbody>")
        Next
        Return sb.Append("</table></div></body></html>").ToString()
    End Function

    Private Function ResultPage(race As RaceKey, now As Date) As String
        Dim sb As New StringBuilder($"<html><body><h2>{race.DisplayName} 結果</h2>")
        If Not IsDecided(race, now) Then Return sb.Append("<p>データはありません</p></body></html>").ToString()
        Dim order = FinishOrder(race)
        sb.Append("<table><thead><tr><th>着</th><th>枠</th><th>ボートレーサー</th><th>レースタイム</th></tr></thead><tbody>")
        For i = 0 To 5
            Dim t = Toban(race, order(i))
            sb.Append($"<tr><td>{ChrW(&HFF11 + i)}</td><td>{order(i)}</td><td><span>{t}</span><span>{RacerName(t)}</span></td><td>1'{49 + i}""{i + 2}</td></tr>")
        Next
        sb.Append("</tbody></table><table><thead><tr><th>勝式</th><th>組番</th><th>払戻金</th><th>人気</th></tr></thead>")
        For Each g In Payouts(race).GroupBy(Function(p) p.Item1)
            sb.Append("<tbody>")
            Dim first = True
            For Each p In g
                Dim sep = If(BetTypeInfo.IsOrdered(p.Item1), "-", "=")
                Dim combo = String.Join($"<span class=""numberSet1_text"">{sep}</span>", p.Item2.Split("-"c, "="c).Select(Function(b) $"<span class=""numberSet1_number"">{b}</span>"))
                sb.Append("<tr>")
                If first Then sb.Append($"<td rowspan=""{g.Count()}"">{BetTypeInfo.DisplayName(p.Item1)}</td>")
                sb.Append($"<td>{combo}</td><td>&yen;{p.Item3:#,0}</td><td>{p.Item4}</td></tr>")
                first = False
            Next
            sb.Append("</tbody>")
        Next
        sb.Append($"</table><table><thead><tr><th>決まり手</th></tr></thead><tbody><tr><td>{Techniques(If(order(0) = 1, 0, 1 + race.RaceNo Mod 5))}</td></tr></tbody></table>")
        Return sb.Append("</body></html>").ToString()
    End Function

    ''' <summary>
    ''' A small portrait: a card coloured from the racer number. It draws no text: the server's threads
    ''' would use Mono's font library beside the UI thread, and that library is not thread-safe.
    ''' </summary>
    Private Shared Function Photo(toban As String) As Server.Reply
        Dim n = Integer.Parse(toban)
        Using bmp As New Bitmap(96, 128), g = Graphics.FromImage(bmp), ms As New IO.MemoryStream()
            g.Clear(Color.FromArgb(80 + n Mod 150, 90 + (n \ 3) Mod 140, 120 + (n \ 7) Mod 120))
            g.FillEllipse(Brushes.Bisque, 28, 20, 40, 48)
            g.FillRectangle(Brushes.DimGray, 18, 76, 60, 52)
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            Return New Server.Reply With {.ContentType = "image/jpeg", .Body = ms.ToArray()}
        End Using
    End Function

#End Region

End Class
