' Turns static HTML pages from the BOATRACE site into model objects: meeting lists, per-meeting
' race lists, race cards, pre-race information, payout lists, race results and odds pages. Each
' public Parse function takes an HTML string fetched elsewhere, builds an AngleSharp document
' through ParseDocument, walks fixed CSS selectors and cell positions, and fills VenueDay,
' RaceInfo, RacerEntry, BeforeInfo, RaceResult or OddsPageResult objects. Shared helpers normalize
' text (NormalizeSpaces, ToHalfWidth, TextWithBreaks) and convert numbers (Num, ParseYen,
' TryParseClock). The precompiled regexes are module-level read-only state used across all of
' them. Rows that do not fit the expected shape are mostly skipped, while ParseBeforeInfo and
' ParseOddsPage throw BoatraceParseException when counts contradict the expected layout.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports AngleSharp
Imports AngleSharp.Dom
Imports AngleSharp.Html.Parser
Imports SyraFen.Core.Models

Namespace Boatrace
''' <summary>
''' BOATRACE公式サイトの静的HTMLをパース。
''' 非同期取得を行わない純粋関数群で、各ページのモデル化もここで行う。
''' </summary>
Public Module BoatraceParsers

    ''' <summary>
    ''' Matches the first H:MM or HH:MM in a string; TryParseClock and ParseOddsPage read hours from
    ''' group 1 and minutes from group 2.
    ''' </summary>
    Private ReadOnly TimeRegex As New Regex("(\d{1,2}):(\d{2})", RegexOptions.Compiled)
    ''' <summary>
    ''' Covers ASCII whitespace and the ideographic space U+3000, so full-width gaps collapse the
    ''' same way as ordinary ones.
    ''' </summary>
    Private ReadOnly SpaceRegex As New Regex("[\s　]+", RegexOptions.Compiled)
    ''' <summary>
    ''' Accepts either a raw &amp; or an encoded &amp;amp; between the two query parameters; group 1
    ''' is the two-digit jcd and group 2 the eight-digit yyyyMMdd hd value.
    ''' </summary>
    Private ReadOnly JcdHdRegex As New Regex("jcd=(\d{2})&(?:amp;)?hd=(\d{8})", RegexOptions.Compiled)
    Private ReadOnly RnoRegex As New Regex("rno=(\d{1,2})", RegexOptions.Compiled)
    Private ReadOnly TobanRegex As New Regex("toban=(\d+)", RegexOptions.Compiled)
    ''' <summary>
    ''' Group 1 yields the grade token; ParseVenueList maps ippan to 一般 and keeps the other tokens
    ''' as written.
    ''' </summary>
    Private ReadOnly GradeRegex As New Regex("\bis-(SG|G1|G2|G3|ippan)", RegexOptions.Compiled)
    Private ReadOnly PhotoRegex As New Regex("/racerphoto/(\d+)\.jpg", RegexOptions.Compiled)
    ''' <summary>
    ''' The digits after is-wind become BeforeInfo.WindDirectionCode unchanged.
    ''' </summary>
    Private ReadOnly WindDirectionRegex As New Regex("\bis-wind(\d+)\b", RegexOptions.Compiled)
    ''' <summary>
    ''' Group 1 is the race number and group 2 the jcd, the reverse of JcdHdRegex's group order.
    ''' </summary>
    Private ReadOnly ResultHrefRegex As New Regex("raceresult\?rno=(\d{1,2})&(?:amp;)?jcd=(\d{2})", RegexOptions.Compiled)
    ''' <summary>
    ''' Takes the first run of digits and commas, so a currency sign or unit around the amount is
    ''' ignored.
    ''' </summary>
    Private ReadOnly YenRegex As New Regex("[\d,]+", RegexOptions.Compiled)

    ''' <summary>
    ''' A new parser is created per call, so no parser instance is shared between calls; only the
    ''' compiled regexes are shared.
    ''' </summary>
    Private Function ParseDocument(html As String) As IDocument
        Return New HtmlParser().ParseDocument(html)
    End Function

    ''' <summary>連続する空白を単一空白にし前後をトリムする。</summary>
    Public Function NormalizeSpaces(text As String) As String
        ' Null becomes an empty string so callers can pass TextContent or null-conditional results
        ' directly.
        If text Is Nothing Then Return ""
        Return SpaceRegex.Replace(text, " ").Trim()
    End Function

    ''' <summary>全角英数記号を半角へ変換する（艇番「１」→「1」など）。</summary>
    Public Function ToHalfWidth(text As String) As String
        ' Null and empty inputs are returned as they are, unlike NormalizeSpaces, which turns null
        ' into an empty string.
        If String.IsNullOrEmpty(text) Then Return text
        Dim sb As New StringBuilder(text.Length)
        For Each c As Char In text
            ' The full-width block U+FF01 to U+FF5E lines up with ASCII 0x21 to 0x7E at a fixed
            ' offset of 0xFEE0; for example U+FF11 (full-width 1) minus 0xFEE0 gives 0x31, the
            ' digit 1.
            If c >= ChrW(&HFF01) AndAlso c <= ChrW(&HFF5E) Then
                sb.Append(ChrW(AscW(c) - &HFEE0))
            ElseIf c = ChrW(&H3000) Then
                sb.Append(" "c)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>&lt;br&gt; 要素を空白へ置き換えてからテキストを連結する。</summary>
    Private Function TextWithBreaks(el As IElement) As String
        ' Works on a deep clone so the document itself keeps its br elements for any later query
        ' against it.
        Dim clone As IElement = CType(el.Clone(True), IElement)
        ' ToList snapshots the matches first, so replacing nodes does not interfere with the
        ' enumeration of the query result.
        For Each br In clone.QuerySelectorAll("br").ToList()
            br.Replace(clone.Owner.CreateTextNode(" "))
        Next
        ' Each break became a space and NormalizeSpaces collapses runs, so two visual lines come
        ' back as one string with a single space between them, which callers then split on spaces.
        Return NormalizeSpaces(clone.TextContent)
    End Function

    ''' <summary>
    ''' 開催一覧からraceDateと一致する開催だけを抽出する。
    ''' 骨格: div.table1 tbody ごとに1開催、1行目のセルから発売状況・グレード・時間帯・期間を読む。
    ''' </summary>
    Public Function ParseVenueList(html As String, raceDate As Date) As IReadOnlyList(Of VenueDay)
        Dim doc As IDocument = ParseDocument(html)
        Dim result As New List(Of VenueDay)()
        ' Each matching tbody is treated as one meeting; blocks without a raceindex link are
        ' skipped.
        For Each tbody In doc.QuerySelectorAll("div.table1 tbody")
            Dim anchor = tbody.QuerySelector("a[href*='raceindex?jcd=']")
            If anchor Is Nothing Then Continue For
            Dim m As Match = JcdHdRegex.Match(anchor.GetAttribute("href"))
            If Not m.Success Then Continue For
            ' ParseExact throws if the eight digits do not form a valid date, because the regex
            ' only checks the digit count.
            Dim rowDate As Date = Date.ParseExact(m.Groups(2).Value, "yyyyMMdd", CultureInfo.InvariantCulture)
            ' Only raceDate's date part is compared, and meetings listed for other days are
            ' filtered out.
            If rowDate <> raceDate.Date Then Continue For
            Dim venue As New VenueDay() With {
                .Jcd = Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture),
                .RaceDate = rowDate,
                .Title = NormalizeSpaces(anchor.TextContent)
            }
            ' Only the direct td cells of the first row are read; the second cell is taken as the
            ' sale-status text.
            Dim cells = tbody.QuerySelectorAll("tr:first-child > td").ToList()
            If cells.Count > 1 Then
                venue.StatusText = TextWithBreaks(cells(1))
            End If
            ' Every cell is scanned because the grade, time-zone and period cells are recognized
            ' by class or text shape rather than position.
            For Each cell In cells
                Dim cls As String = If(cell.GetAttribute("class"), "")
                Dim g As Match = GradeRegex.Match(cls)
                If g.Success Then
                    venue.Grade = If(g.Groups(1).Value = "ippan", "一般", g.Groups(1).Value)
                    ' Series tags are read only from the cell that carries a grade class, so a tag
                    ' class in another cell is not picked up.
                    If cls.Contains("is-lady") Then venue.Tags.Add("オールレディース")
                    If cls.Contains("is-venus") Then venue.Tags.Add("ヴィーナス")
                    If cls.Contains("is-rookie") Then venue.Tags.Add("ルーキー")
                    If cls.Contains("is-master") Then venue.Tags.Add("マスターズ")
                End If
                ' These checks run in order with no Else, so if several of these classes appear in
                ' the row the last matching label wins.
                If cls.Contains("is-morning") Then venue.TimeZoneLabel = "モーニング"
                If cls.Contains("is-nighter") Then venue.TimeZoneLabel = "ナイター"
                If cls.Contains("is-midnight") Then venue.TimeZoneLabel = "ミッドナイト"
                If cls.Contains("is-summer") Then venue.TimeZoneLabel = "サマー"
                Dim txt As String = TextWithBreaks(cell)
                ' A cell whose text starts like 3/1-3/6 is the period cell; text 3/1-3/6 2日目
                ' splits into PeriodText 3/1-3/6 and DayText 2日目.
                If Regex.IsMatch(txt, "^\d{1,2}/\d{1,2}-\d{1,2}/\d{1,2}") Then
                    Dim parts() As String = txt.Split(" "c)
                    venue.PeriodText = parts(0)
                    If parts.Length > 1 Then
                        venue.DayText = String.Join(" ", parts.Skip(1))
                    End If
                End If
            Next
            ' A venue is added even when no grade, time-zone or period cell was found, leaving
            ' those properties at their defaults.
            result.Add(venue)
        Next
        Return result
    End Function

    ''' <summary>
    ''' 1開催=1ページの当日一覧を1R〜12Rへ分解する。
    ''' 骨格: 1列目=レース、2列目=締切時刻、3列目=発売状況、4〜9列目=艇1〜6。
    ''' </summary>
    Public Function ParseVenueRaces(html As String, raceDate As Date, jcd As Integer) As IReadOnlyList(Of RaceInfo)
        Dim doc As IDocument = ParseDocument(html)
        Dim result As New List(Of RaceInfo)()
        ' All rows in the page are scanned; header and layout rows fall out through the cell-count
        ' and link checks below.
        For Each tr In doc.QuerySelectorAll("tr")
            Dim cells As List(Of IElement) = tr.Children.Where(Function(c) c.LocalName = "td").ToList()
            ' Nine td cells are needed: race link, deadline, status, then boats 1 to 6.
            If cells.Count < 9 Then Continue For
            Dim raceLink = cells(0).QuerySelector("a[href*='racelist?rno=']")
            If raceLink Is Nothing Then Continue For
            Dim m As Match = RnoRegex.Match(raceLink.GetAttribute("href"))
            If Not m.Success Then Continue For
            Dim raceNo As Integer = Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim deadline As Date
            ' A row whose deadline cell has no H:MM time is dropped entirely, so races without a
            ' readable deadline never appear in the result.
            If Not TryParseClock(cells(1).TextContent, raceDate, deadline) Then Continue For
            Dim info As New RaceInfo() With {
                .Key = New RaceKey(raceDate, jcd, raceNo),
                .Deadline = deadline,
                .StatusText = TextWithBreaks(cells(2))
            }
            info.Status = ClassifyStatus(info.StatusText)
            ' Boat n sits in cell n+2, so boat 1 reads cells(3) and boat 6 reads cells(8).
            For boat As Integer = 1 To 6
                Dim cell As IElement = cells(2 + boat)
                Dim link = cell.QuerySelector("a[href*='toban=']")
                Dim entry As New RacerEntry() With {.Boat = boat}
                ' An empty boat cell still yields an entry with only Boat set, so each kept race
                ' has six racers in boat order.
                If link IsNot Nothing Then
                    entry.Name = NormalizeSpaces(link.TextContent)
                    Dim tm As Match = TobanRegex.Match(link.GetAttribute("href"))
                    If tm.Success Then entry.Toban = tm.Groups(1).Value
                End If
                ' The div.is-fs12 inside the boat cell holds the racer class text.
                Dim classCell = cell.QuerySelector("div.is-fs12")
                If classCell IsNot Nothing Then
                    entry.RacerClass = NormalizeSpaces(classCell.TextContent)
                End If
                info.Racers.Add(entry)
            Next
            result.Add(info)
        Next
        Return result
    End Function

    ''' <summary>発売状況の文字列をRaceSaleStatusに分類する。</summary>
    Public Function ClassifyStatus(statusText As String) As RaceSaleStatus
        ' Checks run in priority order: cancellation, then closed, then on sale, then before sale;
        ' text containing both 締切 and 発売中 is therefore classified Closed.
        Dim s As String = If(statusText, "")
        If s.Contains("中止") Then Return RaceSaleStatus.Cancelled
        If s.Contains("発売終了") OrElse s.Contains("締切") Then Return RaceSaleStatus.Closed
        If s.Contains("投票") OrElse s.Contains("発売中") Then Return RaceSaleStatus.OnSale
        ' Null, empty or whitespace-only text counts as BeforeSale; any other unmatched text is
        ' Unknown.
        If s.Contains("発売前") OrElse s.Trim().Length = 0 Then Return RaceSaleStatus.BeforeSale
        Return RaceSaleStatus.Unknown
    End Function

    ''' <summary>「14:50」を時刻へ変換する（日付はraceDateを採用）。</summary>
    Public Function TryParseClock(text As String, raceDate As Date, ByRef result As Date) As Boolean
        ' Only the first H:MM in the text is used and surrounding words are ignored; 14:50 yields
        ' raceDate's date at 14:50:00.
        Dim m As Match = TimeRegex.Match(If(text, ""))
        If Not m.Success Then Return False
        Dim h As Integer = Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
        Dim mi As Integer = Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
        ' raceDate.Date drops any time part of the input, and adding hours means an hour of 24 or
        ' more rolls into the next day instead of throwing.
        result = raceDate.Date.AddHours(h).AddMinutes(mi)
        Return True
    End Function

    ''' <summary>
    ''' 出走表を1艇ずつパースし、艇番昇順で返す。
    ''' 骨格: tbodyごとに艇番 → 級別・選手名 → 支部/出身/年齢/体重 → F/L・平均ST →
    ''' 全国勝率・2連対率 → 当地勝率・2連対率 → モーター → ボート。
    ''' </summary>
    Public Function ParseRaceCard(html As String) As IReadOnlyList(Of RacerEntry)
        Dim doc As IDocument = ParseDocument(html)
        Dim result As New List(Of RacerEntry)()
        ' A tbody counts as a racer block only if it contains a racer photo, which separates racer
        ' sections from other tables on the page.
        For Each tbody In doc.QuerySelectorAll("tbody")
            Dim photo = tbody.QuerySelector("img[src*='/racerphoto/']")
            If photo Is Nothing Then Continue For
            ' Only the first row's direct td cells are used; eight are needed because cells 3 to 7
            ' hold F/L and ST, national rates, local rates, motor and boat.
            Dim cells As List(Of IElement) = tbody.QuerySelector("tr").Children.
                Where(Function(c) c.LocalName = "td").ToList()
            If cells.Count < 8 Then Continue For
            Dim entry As New RacerEntry() With {.HasDetails = True}
            Dim boat As Integer
            ' The boat number may be printed with full-width digits, so it is normalized and
            ' converted to half-width before parsing; values outside 1 to 6 drop the block.
            If Not Integer.TryParse(ToHalfWidth(NormalizeSpaces(cells(0).TextContent)), boat) Then Continue For
            If boat < 1 OrElse boat > 6 Then Continue For
            entry.Boat = boat
            Dim photoMatch As Match = PhotoRegex.Match(photo.GetAttribute("src"))
            ' Toban comes from the digits of the photo file name rather than from a link.
            If photoMatch.Success Then entry.Toban = photoMatch.Groups(1).Value
            ' Direct div children of the third cell are read by position: class span first, then
            ' name, then the branch/origin and age/weight lines.
            Dim inner = cells(2).Children.Where(Function(c) c.LocalName = "div").ToList()
            If inner.Count >= 1 Then
                Dim classSpan = inner(0).QuerySelector("span")
                If classSpan IsNot Nothing Then entry.RacerClass = NormalizeSpaces(classSpan.TextContent)
            End If
            If inner.Count >= 2 Then entry.Name = NormalizeSpaces(inner(1).TextContent)
            If inner.Count >= 3 Then
                ' The third div holds two lines joined by TextWithBreaks; text like A/B 35歳/52.0kg
                ' splits into Branch A, Origin B, Age 35 and WeightKg 52.0.
                Dim parts() As String = TextWithBreaks(inner(2)).Split(" "c)
                Dim br() As String = parts(0).Split("/"c)
                entry.Branch = br(0)
                If br.Length > 1 Then entry.Origin = br(1)
                If parts.Length > 1 Then
                    Dim ag() As String = parts(1).Split("/"c)
                    ' On failure Age ends up 0, because TryParse sets its output to 0 and that
                    ' value is written back.
                    Integer.TryParse(ag(0).Replace("歳", ""), entry.Age)
                    If ag.Length > 1 Then entry.WeightKg = Num(ag(1).Replace("kg", ""))
                End If
            End If
            ' Tokens splits the cell into space-separated pieces; F0 L1 0.15 gives FCount 0,
            ' LCount 1 and AvgSt 0.15.
            Dim ft() As String = Tokens(cells(3))
            If ft.Length >= 1 Then Integer.TryParse(ft(0).TrimStart("F"c), entry.FCount)
            If ft.Length >= 2 Then Integer.TryParse(ft(1).TrimStart("L"c), entry.LCount)
            If ft.Length >= 3 Then entry.AvgSt = Num(ft(2))
            Dim natTok() As String = Tokens(cells(4))
            ' Rate pairs are assigned only when both tokens are present; otherwise the properties
            ' keep their defaults.
            If natTok.Length >= 2 Then
                entry.NationalWinRate = Num(natTok(0))
                entry.National2Rate = Num(natTok(1))
            End If
            Dim locTok() As String = Tokens(cells(5))
            If locTok.Length >= 2 Then
                entry.LocalWinRate = Num(locTok(0))
                entry.Local2Rate = Num(locTok(1))
            End If
            Dim motTok() As String = Tokens(cells(6))
            If motTok.Length >= 2 Then
                ' Motor and boat cells follow the same number-then-rate pattern, and an unreadable
                ' number becomes 0.
                Integer.TryParse(motTok(0), entry.MotorNo)
                entry.Motor2Rate = Num(motTok(1))
            End If
            Dim bTok() As String = Tokens(cells(7))
            If bTok.Length >= 2 Then
                Integer.TryParse(bTok(0), entry.BoatNo)
                entry.Boat2Rate = Num(bTok(1))
            End If
            result.Add(entry)
        Next
        ' Sorting by Boat gives ascending boat order regardless of the order of the blocks on the
        ' page.
        Return result.OrderBy(Function(r) r.Boat).ToList()
    End Function

    ''' <summary>
    ''' On an empty cell RemoveEmptyEntries returns an empty array, so the callers' length checks
    ''' skip the field instead of parsing an empty token.
    ''' </summary>
    Private Function Tokens(td As IElement) As String()
        Return TextWithBreaks(td).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Returns NaN rather than 0 on failure so a missing or non-numeric value stays distinguishable
    ''' from a real zero; invariant culture fixes the decimal separator as a period.
    ''' </summary>
    Private Function Num(text As String) As Double
        Dim v As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
            Return v
        End If
        Return Double.NaN
    End Function

    ''' <summary>
    ''' 直前情報から出走表にない項目（展示タイム・チルト・体重調整・スタート展示など）を抽出する。
    ''' 骨格: tbody.is-fs12（1行目〜艇、3行目〜体重調整）、div.table1_boatImage1（スタート展示）、
    ''' div.weather1（天候情報）。
    ''' </summary>
    Public Function ParseBeforeInfo(html As String, race As RaceKey) As BeforeInfo
        Dim doc As IDocument = ParseDocument(html)
        Dim info As New BeforeInfo() With {.Race = race}
        ' Each tbody.is-fs12 is one boat, with the boat row first and the weight-adjustment row
        ' third.
        For Each tbody In doc.QuerySelectorAll("tbody.is-fs12")
            'レース展示の表は「1行目〜艇」「2行目〜スタート展示」「3行目〜体重調整」の3段
            Dim rows As List(Of IElement) = tbody.QuerySelectorAll("tr").ToList()
            If rows.Count < 3 Then Continue For
            Dim boatRowCells As List(Of IElement) = rows(0).Children.
                Where(Function(c) c.LocalName = "td").ToList()
            ' Eight cells are needed for the columns read below: boat, racer link, weight,
            ' exhibition time, tilt, propeller and parts.
            If boatRowCells.Count < 8 Then Continue For
            Dim boat As Integer
            If Not Integer.TryParse(ToHalfWidth(NormalizeSpaces(boatRowCells(0).TextContent)), boat) Then Continue For
            If boat < 1 OrElse boat > 6 Then Continue For
            Dim item As New BeforeInfoBoat() With {.Boat = boat}
            Dim tobanLink = boatRowCells(1).QuerySelector("a[href*='toban=']")
            If tobanLink IsNot Nothing Then
                Dim tm As Match = TobanRegex.Match(tobanLink.GetAttribute("href"))
                If tm.Success Then item.Toban = tm.Groups(1).Value
            End If
            ' Weight drops the kg unit before conversion; unreadable weight, exhibition time or
            ' tilt becomes NaN through Num.
            item.WeightKg = Num(NormalizeSpaces(boatRowCells(3).TextContent).Replace("kg", ""))
            item.ExhibitionTime = Num(NormalizeSpaces(boatRowCells(4).TextContent))
            item.Tilt = Num(NormalizeSpaces(boatRowCells(5).TextContent))
            ' Only the presence of the marker 新 is recorded; the cell text itself is not kept.
            item.NewPropeller = NormalizeSpaces(boatRowCells(6).TextContent).Contains("新")
            '部品交換は「新」の有無だけでなく具体名（ペラ、リング、キャブレターなど）を
            '丸ごと保持する（直前情報でデータが何を反映しているかの確認に必須）。
            For Each liEl In boatRowCells(7).QuerySelectorAll("li")
                Dim partName As String = NormalizeSpaces(liEl.TextContent)
                If partName.Length > 0 Then item.PartsChanges.Add(partName)
            Next
            ' Adjustment weight comes from the first td of the third row when that row has at
            ' least three td cells; otherwise AdjustWeightKg keeps its default.
            Dim weightRowCells As List(Of IElement) = rows(2).Children.
                Where(Function(c) c.LocalName = "td").ToList()
            If weightRowCells.Count >= 3 Then
                item.AdjustWeightKg = Num(NormalizeSpaces(weightRowCells(0).TextContent))
            End If
            info.Boats.Add(item)
        Next
        ' Anything other than exactly six parsed boats aborts with BoatraceParseException carrying
        ' the race's display name, so callers never receive a partial set.
        If info.Boats.Count <> 6 Then
            Throw New BoatraceParseException($"直前情報の艇数が想定と違います（{info.Boats.Count}艇）。{race.DisplayName}")
        End If
        ' Sorted by boat so the result order does not depend on the order of the blocks on the
        ' page.
        info.Boats = info.Boats.OrderBy(Function(b) b.Boat).ToList()
        'スタート展示は進入順に並ぶ。進入コース(StartCourse)とスタートタイミングを割り当てる。
        Dim courseNo As Integer = 0
        ' Course numbers count only exhibition blocks with a readable boat number, in page order;
        ' the first such block is course 1.
        For Each orderTiming In doc.QuerySelectorAll("div.table1_boatImage1")
            Dim numberEl = orderTiming.QuerySelector("span.table1_boatImage1Number")
            If numberEl Is Nothing Then Continue For
            Dim orderBoat As Integer
            If Not Integer.TryParse(NormalizeSpaces(numberEl.TextContent), orderBoat) Then Continue For
            courseNo += 1
            ' A block naming a boat that is not in the list still advances courseNo, keeping later
            ' courses aligned with their page position.
            Dim target = info.Boats.FirstOrDefault(Function(b) b.Boat = orderBoat)
            If target IsNot Nothing Then
                target.StartCourse = courseNo
                Dim timingEl = orderTiming.QuerySelector("span.table1_boatImage1Time")
                If timingEl IsNot Nothing Then
                    Dim t As String = NormalizeSpaces(timingEl.TextContent)
                    ' A leading F or L is stripped, with F setting StartFlying True and L setting
                    ' it False, so F.05 gives StartFlying True and StartTiming 0.05; without a
                    ' prefix StartFlying is left unchanged.
                    If t.StartsWith("F", StringComparison.OrdinalIgnoreCase) OrElse t.StartsWith("L", StringComparison.OrdinalIgnoreCase) Then
                        target.StartFlying = t.StartsWith("F", StringComparison.OrdinalIgnoreCase)
                        t = t.Substring(1)
                    End If
                    target.StartTiming = Num(t)
                End If
            End If
        Next
        ' Weather is optional, and when the block is absent all weather properties keep their
        ' defaults.
        Dim weather = doc.QuerySelector("div.weather1")
        If weather IsNot Nothing Then
            Dim weatherTitle = weather.QuerySelector(".weather1_title")
            If weatherTitle IsNot Nothing Then
                info.WeatherAsOf = NormalizeSpaces(weatherTitle.TextContent)
            End If
            ' Each unit is identified by its class, the first matching branch wins, and units with
            ' none of these classes are ignored.
            For Each cell In weather.QuerySelectorAll(".weather1_bodyUnit")
                Dim dataEl = cell.QuerySelector(".weather1_bodyUnitLabelData")
                Dim titleEl = cell.QuerySelector(".weather1_bodyUnitLabelTitle")
                Dim data As String = If(dataEl Is Nothing, "", NormalizeSpaces(dataEl.TextContent))
                If cell.ClassList.Contains("is-weather") Then
                    If titleEl IsNot Nothing Then info.WeatherText = NormalizeSpaces(titleEl.TextContent)
                ElseIf cell.ClassList.Contains("is-wind") Then
                    Dim windSpeed As Integer
                    ' Wind speed and wave height are parsed as integers, so a value with a decimal
                    ' part fails and the property keeps its default.
                    If Integer.TryParse(data.Replace("m", ""), windSpeed) Then info.WindSpeedM = windSpeed
                ElseIf cell.ClassList.Contains("is-windDirection") Then
                    Dim img = cell.QuerySelector(".weather1_bodyUnitImage")
                    If img IsNot Nothing Then
                        ' The direction comes from the image's class name; is-wind5 gives
                        ' WindDirectionCode 5.
                        Dim dm As Match = WindDirectionRegex.Match(img.ClassName)
                        If dm.Success Then
                            info.WindDirectionCode = Integer.Parse(dm.Groups(1).Value, CultureInfo.InvariantCulture)
                        End If
                    End If
                ElseIf cell.ClassList.Contains("is-waterTemperature") Then
                    info.WaterTemperatureC = Num(data.Replace("℃", ""))
                ElseIf cell.ClassList.Contains("is-wave") Then
                    Dim wave As Integer
                    If Integer.TryParse(data.Replace("cm", ""), wave) Then info.WaveCm = wave
                ElseIf cell.ClassList.Contains("is-direction") Then
                    info.TemperatureC = Num(data.Replace("℃", ""))
                End If
            Next
        End If
        Return info
    End Function

    ''' <summary>
    ''' Collects one trifecta payout per race from a list where each td carries a raceresult link in
    ''' data-href, with the combination, amount and popularity each read from separate cells.
    ''' </summary>
    Public Function ParsePayoutList(html As String, raceDate As Date) As IReadOnlyList(Of RaceResult)
        Dim doc As IDocument = ParseDocument(html)
        ' Cells are grouped by (jcd, raceNo), so all cells of one race update the same RaceResult
        ' regardless of their order.
        Dim collected As New Dictionary(Of (Integer, Integer), RaceResult)()
        For Each cell In doc.QuerySelectorAll("td[data-href*='raceresult']")
            Dim m As Match = ResultHrefRegex.Match(cell.GetAttribute("data-href"))
            If Not m.Success Then Continue For
            Dim raceNo As Integer = Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim jcd As Integer = Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
            Dim result As RaceResult = Nothing
            If Not collected.TryGetValue((jcd, raceNo), result) Then
                result = New RaceResult() With {.RaceDate = raceDate.Date, .Jcd = jcd, .RaceNo = raceNo}
                ' Each result gets exactly one Trifecta PayoutEntry, which later cells fill
                ' through Payouts(0).
                result.Payouts.Add(New PayoutEntry() With {.BetType = BetType.Trifecta})
                collected((jcd, raceNo)) = result
            End If
            Dim payout As PayoutEntry = result.Payouts(0)
            Dim spans As List(Of String) = cell.QuerySelectorAll("span.numberSet1_number").
                Select(Function(s) NormalizeSpaces(s.TextContent)).ToList()
            Dim payoutEl = cell.QuerySelector("span.is-payout2")
            ' Each cell fills one field: number spans become a dash-joined combination (1, 2, 3
            ' gives 1-2-3), a span.is-payout2 gives the yen amount, and any other cell is read as
            ' popularity; a later cell of the same kind overwrites an earlier one.
            If spans.Count > 0 Then
                payout.Combination = String.Join("-", spans)
            ElseIf payoutEl IsNot Nothing Then
                payout.PayoutYen = ParseYen(payoutEl.TextContent)
            Else
                ' Unparsable popularity text sets Popularity to 0, because TryParse's output is
                ' written back.
                Integer.TryParse(NormalizeSpaces(cell.TextContent), payout.Popularity)
            End If
        Next
        ' Races with no combination are dropped; VB's string <> treats Nothing as an empty string,
        ' so unset and empty combinations are both removed, and the rest are ordered by jcd, then
        ' race number.
        Return collected.Values.
            Where(Function(r) r.Payouts(0).Combination <> "").
            OrderBy(Function(r) r.Jcd).ThenBy(Function(r) r.RaceNo).ToList()
    End Function

    ''' <summary>
    ''' Builds a detailed result from tables located by header text, and returns Nothing when the
    ''' race-time table is missing or has no usable rows.
    ''' </summary>
    Public Function ParseRaceResult(html As String, race As RaceKey) As RaceResult
        Dim doc As IDocument = ParseDocument(html)
        Dim result As New RaceResult() With {.RaceDate = race.RaceDate, .Jcd = race.Jcd,
            .RaceNo = race.RaceNo, .IsDetailed = True}
        Dim timeTable = TableWithHeader(doc, "レースタイム")
        If timeTable Is Nothing Then Return Nothing
        For Each tr In timeTable.QuerySelectorAll("tbody tr")
            Dim cells As List(Of IElement) = tr.Children.
                Where(Function(c) c.LocalName = "td").ToList()
            If cells.Count < 4 Then Continue For
            Dim boat As Integer
            ' Rows need four td cells and a numeric boat in the second one; the position is kept
            ' as half-width text, so non-numeric positions are preserved.
            If Not Integer.TryParse(NormalizeSpaces(cells(1).TextContent), boat) Then Continue For
            ' The third cell's spans are taken as toban first and name second; missing spans leave
            ' empty strings.
            Dim parts As List(Of IElement) = cells(2).QuerySelectorAll("span").ToList()
            result.Finishers.Add(New FinisherEntry() With {
                .Position = ToHalfWidth(NormalizeSpaces(cells(0).TextContent)),
                .Boat = boat,
                .Toban = If(parts.Count > 0, NormalizeSpaces(parts(0).TextContent), ""),
                .Name = If(parts.Count > 1, NormalizeSpaces(parts(1).TextContent), ""),
                .RaceTime = NormalizeSpaces(cells(3).TextContent)
            })
        Next
        If result.Finishers.Count = 0 Then Return Nothing
        Dim payoutTable = TableWithHeader(doc, "勝式")
        If payoutTable IsNot Nothing Then
            ' Each tbody is one bet type whose label sits in a rowspan cell; labels that match no
            ' bet type skip the whole tbody.
            For Each tbody In payoutTable.QuerySelectorAll("tbody")
                Dim labelCell = tbody.QuerySelector("td[rowspan]")
                Dim bt As BetType? = BetTypeFromLabel(
                    If(labelCell Is Nothing, "", NormalizeSpaces(labelCell.TextContent)))
                If bt Is Nothing Then Continue For
                For Each tr In tbody.QuerySelectorAll("tr")
                    ' The rowspan label cell appears only in the first row, so excluding it keeps
                    ' combination, payout and popularity at indices 0, 1 and 2 in every row.
                    Dim cells = tr.Children.Where(Function(c) c.LocalName = "td" AndAlso Not c.HasAttribute("rowspan")).ToList()
                    If cells.Count < 3 Then Continue For
                    ' Number and text spans are concatenated without a separator, so spans 1, -, 2
                    ' give 1-2; rows with no such spans are skipped.
                    Dim combo As String = String.Concat(cells(0).QuerySelectorAll("span.numberSet1_number, span.numberSet1_text").
                        Select(Function(s) NormalizeSpaces(s.TextContent)))
                    If combo = "" Then Continue For
                    Dim popularity As Integer
                    ' Unparsable popularity leaves the local at 0.
                    Integer.TryParse(NormalizeSpaces(cells(2).TextContent), popularity)
                    result.Payouts.Add(New PayoutEntry() With {
                        .BetType = bt.Value,
                        .Combination = combo,
                        .PayoutYen = ParseYen(cells(1).TextContent),
                        .Popularity = popularity
                    })
                Next
            Next
        End If
        Dim techniqueTable = TableWithHeader(doc, "決まり手")
        If techniqueTable IsNot Nothing Then
            ' If the table has no tbody, the null-conditional yields Nothing and NormalizeSpaces
            ' returns an empty string.
            result.Technique = NormalizeSpaces(techniqueTable.QuerySelector("tbody")?.TextContent)
        End If
        Dim returnedTable = TableWithHeader(doc, "返還")
        If returnedTable IsNot Nothing Then
            ' Every numeric number span in the returned table is added, in page order.
            For Each s In returnedTable.QuerySelectorAll("span.numberSet1_number")
                Dim boat As Integer
                If Integer.TryParse(NormalizeSpaces(s.TextContent), boat) Then result.ReturnedBoats.Add(boat)
            Next
        End If
        Dim noteTable = TableWithHeader(doc, "備考")
        If noteTable IsNot Nothing Then
            result.Note = NormalizeSpaces(noteTable.QuerySelector("tbody")?.TextContent)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the first table whose thead text contains the given text as a substring; tables
    ''' without a thead are never matched.
    ''' </summary>
    Private Function TableWithHeader(doc As IDocument, text As String) As IElement
        For Each table In doc.QuerySelectorAll("table")
            Dim thead = table.QuerySelector("thead")
            If thead IsNot Nothing AndAlso thead.TextContent.Contains(text) Then
                Return table
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares the label with BetTypeInfo.DisplayName for each bet type by exact equality; no
    ''' match returns Nothing so the caller can skip the section.
    ''' </summary>
    Private Function BetTypeFromLabel(label As String) As BetType?
        For Each bt In BetTypeInfo.AllBetTypes
            If BetTypeInfo.DisplayName(bt) = label Then Return bt
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Text like 12,340円 yields 12340; text with no digits, a match made only of commas, or a value
    ''' beyond Integer range returns 0.
    ''' </summary>
    Private Function ParseYen(text As String) As Integer
        Dim m As Match = YenRegex.Match(If(text, ""))
        Dim v As Integer
        If m.Success AndAlso Integer.TryParse(m.Value.Replace(",", ""), NumberStyles.Integer, CultureInfo.InvariantCulture, v) Then
            Return v
        End If
        Return 0
    End Function

    ''' <summary>単一ページのパース結果（取得前に判別できる場合はその状態）。</summary>
    Public NotInheritable Class OddsPageResult
        Public Property State As OddsPageState
        ''' <summary>
        ''' Set only for Live pages whose refresh text contains an H:MM time; otherwise it stays
        ''' null.
        ''' </summary>
        Public Property SiteUpdatedAt As TimeSpan?
        Public Property Snapshots As New List(Of OddsSnapshot)()
        ''' <summary>このページの「締切予定時刻」行から読んだ、列順の番号ごとの締切予定時刻。</summary>
        Public Property Deadlines As New Dictionary(Of Integer, Date)()
    End Class

    ''' <summary>
    ''' オッズページ1枚をパースし、券種ごとの値スナップショットにする。
    ''' セルが無い券種は全組番を「未発売」として扱う。
    ''' </summary>
    Public Function ParseOddsPage(page As OddsPage, html As String, race As RaceKey,
                                  fetchedAt As Date) As OddsPageResult
        Dim doc As IDocument = ParseDocument(html)
        Dim result As New OddsPageResult()
        'ページ種別の判定
        Dim closedMark = doc.QuerySelector("p.tab4_time")
        Dim updateMark = doc.QuerySelector("p.tab4_refreshText")
        ' A closed marker containing 締切 takes precedence; otherwise a refresh text means Live and
        ' its first H:MM becomes SiteUpdatedAt, and with neither the page starts as NoData.
        If closedMark IsNot Nothing AndAlso closedMark.TextContent.Contains("締切") Then
            result.State = OddsPageState.Final
        ElseIf updateMark IsNot Nothing Then
            result.State = OddsPageState.Live
            Dim m As Match = TimeRegex.Match(updateMark.TextContent)
            If m.Success Then
                result.SiteUpdatedAt = New TimeSpan(
                    Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture),
                    Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture), 0)
            End If
        Else
            result.State = OddsPageState.NoData
        End If
        '「締切予定時刻」行をすべてのページで読む。
        ParseDeadlineHeader(doc, race.RaceDate, result.Deadlines)
        ' Sections come from OddsPageInfo for this page, and each section produces one snapshot
        ' whether or not its table exists.
        For Each section In OddsPageInfo.Sections(page)
            ' Odds cells are mapped to combinations by index, so PageOrderCombinations must list
            ' combinations in the same order as the td.oddsPoint cells.
            Dim combinations As IReadOnlyList(Of String) = BetTypeInfo.PageOrderCombinations(section.BetType)
            Dim table = FindSectionTable(doc, section.Heading)
            Dim oddsCells As IList(Of IElement) = If(table Is Nothing,
                New List(Of IElement)(), table.QuerySelectorAll("td.oddsPoint").ToList())
            Dim values As New Dictionary(Of String, OddsValue)()
            Dim sectionState = result.State
            ' A missing table, or one without odds cells, fills every combination with
            ' OddsValue.Unavailable.
            If oddsCells.Count = 0 Then
                For Each combo In combinations
                    values(combo) = OddsValue.Unavailable
                Next
                ' Only this section becomes NoData; the other sections keep the page's state, and
                ' Final is never downgraded.
                If sectionState <> OddsPageState.Final Then sectionState = OddsPageState.NoData
            Else
                ' A count mismatch throws instead of guessing an alignment, since any offset would
                ' attach values to the wrong combinations.
                If oddsCells.Count <> combinations.Count Then
                    Throw New BoatraceParseException(
                        $"{BetTypeInfo.DisplayName(section.BetType)}の表のセル数が想定と違います" &
                        $"（{oddsCells.Count}件、想定{combinations.Count}件）。{race.DisplayName}")
                End If
                For i As Integer = 0 To combinations.Count - 1
                    values(combinations(i)) = OddsValue.Parse(oddsCells(i).TextContent)
                Next
            End If
            ' Each snapshot carries its section's own state but the page-level SiteUpdatedAt.
            result.Snapshots.Add(New OddsSnapshot(race, section.BetType, fetchedAt, sectionState,
                                                  result.SiteUpdatedAt, values))
        Next
        ' The page has no odds yet only when none of its sections has a table.
        If result.Snapshots.All(Function(snap) snap.State = OddsPageState.NoData) Then result.State = OddsPageState.NoData
        ' With an empty section list, All returns True, so such a page is reported as NoData as
        ' well.
        Return result
    End Function

    ''' <summary>
    ''' Finds a heading whose normalized label equals the text exactly, then walks the following
    ''' siblings of its div.title7 up to the next div.title7, returning a sibling that is itself
    ''' table1 or the first div.table1 nested in one; if that heading yields nothing, the next
    ''' heading with the same label is tried.
    ''' </summary>
    Private Function FindSectionTable(doc As IDocument, label As String) As IElement
        For Each marker In doc.QuerySelectorAll("span.title7_mainLabel")
            If NormalizeSpaces(marker.TextContent) <> label Then Continue For
            Dim section = marker.Closest("div.title7")
            If section Is Nothing Then Continue For
            Dim node = section.NextElementSibling
            While node IsNot Nothing
                If node.ClassList.Contains("table1") Then Return node
                If node.ClassList.Contains("title7") Then Exit While
                Dim tables = node.QuerySelector("div.table1")
                If tables IsNot Nothing Then Return tables
                node = node.NextElementSibling
            End While
        Next
        Return Nothing
    End Function

    ''' <summary>「締切予定時刻」行の2列目以降を、1から始まる列順の番号に対応する締切時刻として読む。</summary>
    Private Sub ParseDeadlineHeader(doc As IDocument, raceDate As Date, into As Dictionary(Of Integer, Date))
        ' Only the first td whose whole normalized text equals 締切予定時刻 is used; the Return after
        ' its row stops the search.
        For Each cell In doc.QuerySelectorAll("td")
            If NormalizeSpaces(cell.TextContent) <> "締切予定時刻" Then Continue For
            Dim row = cell.ParentElement
            If row Is Nothing Then Continue For
            ' The label cell is skipped, so the next td becomes key 1; a cell without a readable
            ' time leaves a gap in the keys rather than shifting later columns.
            Dim cells = row.Children.Where(Function(c) c.LocalName = "td").Skip(1).ToList()
            For i As Integer = 0 To cells.Count - 1
                Dim d As Date
                If TryParseClock(cells(i).TextContent, raceDate, d) Then
                    ' Keys already present in the caller's dictionary are overwritten.
                    into(i + 1) = d
                End If
            Next
            Return
        Next
    End Sub

End Module
End Namespace
