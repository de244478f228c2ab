' Rechecks one or more bet orders for a single race against purchase settings, the current race
' information and an injected clock. Every failed rule is collected as a reason instead of
' stopping at the first one. Check wraps a single order and delegates to CheckBatch. CheckBatch
' runs the per-order format checks, then the cross-order duplicate, point-count and total checks,
' then the race status and deadline checks, and finally an optional balance check.
' IsValidCombination is the shared format rule applied to each combination.
Imports System.Text.RegularExpressions
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models

Namespace Purchase
''' <summary>購入ガード。
''' 「確定キーが押された時点の最新情報」で再検査する。
''' - 100円単位
''' - 点数上限
''' - 締切 deadline_margin_seconds 秒前を過ぎたら拒否
''' - 発売中止 / 終了は拒否
''' - 選んでいるレースと対象レースが必ず一致する
''' - 買い目の形式（1着 or 着順なし）
''' - 1回の入力の上限（max_per_race_yen）
''' - 購入可能額（残高が指定された場合）
''' - 同一買い目の重複
''' </summary>
Public NotInheritable Class PurchaseGuard
    ''' <summary>
    ''' Matches exactly one digit from 1 to 6, so "0", "7" or "12" are rejected as a boat number.
    ''' </summary>
    Private Shared ReadOnly SingleDigit As New Regex("^[1-6]$", RegexOptions.Compiled)

    Public ReadOnly Property Settings As PurchaseSettings

    Private ReadOnly _clock As IClock

    Public Sub New(settings As PurchaseSettings, clock As IClock)
        Me.Settings = settings
        _clock = clock
    End Sub

    Public Function Check(order As BetOrder, race As RaceInfo, Optional balanceYen As Integer? = Nothing) As GuardResult
        Return CheckBatch(New BetOrder() {order}, race, balanceYen)
    End Function

    ''' <summary>複数の注文（同じレース）をまとめて検査する。
    ''' 点数とtotal_yenは複数の注文にまたがって合計して判定する。</summary>
    Public Function CheckBatch(orders As IReadOnlyList(Of BetOrder), race As RaceInfo, Optional balanceYen As Integer? = Nothing) As GuardResult
        Dim result As New GuardResult()

        If orders Is Nothing OrElse orders.Count = 0 Then
            result.Reasons.Add("買い目がありません")
            Return result
        End If

        Dim s = Settings

        ' This only flags a mixture; whether each order matches the supplied race is checked
        ' separately below, so a mixed batch can report both reasons.
        If orders.Select(Function(o) o.Race).Distinct().Count() > 1 Then
            result.Reasons.Add("別のレースの注文が混ざっています")
        End If

        For Each order In orders
            ' Example: 150 fails the Mod test and 0 fails the minimum, while 200 passes. The
            ' message embeds the amount, so 150 in two orders is listed once, but 150 and 250 are
            ' listed twice.
            If order.UnitYen < 100 OrElse order.UnitYen Mod 100 <> 0 Then
                AddOnce(result, $"1点の金額が100円単位ではありません（{order.UnitYen}円）")
            End If

            If order.Combinations.Count = 0 Then
                AddOnce(result, "買い目がありません")
            End If

            ' Only the first malformed combination in each order is reported.
            Dim bad = order.Combinations.FirstOrDefault(Function(c) Not IsValidCombination(order.BetType, c))
            If bad IsNot Nothing Then
                AddOnce(result, $"買い目の形式が正しくありません（{BetTypeInfo.DisplayName(order.BetType)} {bad}）")
            End If
        Next

        ' Each point is labelled with its bet type's display name, so the same digits under
        ' different bet types do not count as duplicates. The length of this list is the point
        ' total across all orders.
        Dim points As List(Of String) = orders.SelectMany(Function(o) o.Combinations.Select(Function(c) $"{BetTypeInfo.DisplayName(o.BetType)} {c}")).ToList()

        Dim duplicates As List(Of String) = points _
            .GroupBy(Function(c) c) _
            .Where(Function(g) g.Count() > 1) _
            .Select(Function(g) g.Key).ToList()
        If duplicates.Count > 0 Then
            result.Reasons.Add($"同じ買い目が重複しています（{String.Join("、", duplicates)}）")
        End If

        ' Example: orders with 5 and 4 combinations give 9 points, which fails when the limit is
        ' 8.
        If points.Count > s.MaxPointsPerOrder Then
            result.Reasons.Add($"点数が上限を超えています（{points.Count}点 > {s.MaxPointsPerOrder}点）")
        End If

        ' Without race information, the status and deadline checks are skipped, but all other
        ' reasons are still collected.
        If race Is Nothing Then
            result.Reasons.Add("レース情報がありません")
        Else
            If orders.Any(Function(o) o.Race <> race.Key) Then
                result.Reasons.Add("注文とレース情報が一致しません")
            End If
            If race.Status = RaceSaleStatus.Cancelled Then
                result.Reasons.Add("レースは中止です")
            End If
            If race.Status = RaceSaleStatus.Closed Then
                result.Reasons.Add("発売は終了しています")
            End If
            ' A past deadline gives a negative span, which also fails. Example: with a margin of
            ' 60, a deadline 45 seconds away is rejected and shows 45; the shown seconds are
            ' clamped at zero.
            Dim remaining = race.Deadline - _clock.Now
            If remaining < TimeSpan.FromSeconds(CLng(s.DeadlineMarginSeconds)) Then
                result.Reasons.Add($"締切{s.DeadlineMarginSeconds}秒前を過ぎています（残り{Math.Max(0, CInt(remaining.TotalSeconds))}秒）")
            End If
        End If

        ' Totals are summed as Long across all orders before being compared with the per-race
        ' limit and the balance.
        Dim total As Long = orders.Sum(Function(o) o.TotalYenLong)
        If total > s.MaxPerRaceYen Then
            result.Reasons.Add($"1回の入力の上限を超えます（{total:#,0}円 > 上限{s.MaxPerRaceYen:#,0}円）")
        End If

        ' 残高チェック（購入可能額が足りない場合は、確認画面で購入不可）
        ' balanceYen が指定されている場合のみ検査する（未指定なら呼び出し側に委譲）
        If balanceYen.HasValue AndAlso total > balanceYen.Value Then
            ' A balance equal to the total passes; only a shortfall is rejected.
            result.Reasons.Add($"購入可能額が足りません（{balanceYen.Value:#,0}円 < {total:#,0}円）")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Contains compares the full message text, so only identical wording is suppressed.
    ''' </summary>
    Private Shared Sub AddOnce(r As GuardResult, reason As String)
        If Not r.Reasons.Contains(reason) Then r.Reasons.Add(reason)
    End Sub

    ''' <summary>買い目の形式チェック。
    ''' 1着: "1"。着順あり: "-"連結、着順なし: "="連結（昇順）の1桁数字列。
    ''' </summary>
    Public Shared Function IsValidCombination(bt As BetType, combination As String) As Boolean
        ' Null, empty or whitespace-only input is rejected before any splitting.
        If String.IsNullOrWhiteSpace(combination) Then Return False

        Dim n = BetTypeInfo.BoatCount(bt)

        ' Ordered types need "-" and forbid "=", and unordered types need the reverse. Single-boat
        ' types skip this, and any separator then produces too many parts below.
        If n > 1 Then
            Dim expected = If(BetTypeInfo.IsOrdered(bt), "-"c, "="c)
            Dim wrong = If(BetTypeInfo.IsOrdered(bt), "="c, "-"c)
            If combination.Contains(wrong) OrElse Not combination.Contains(expected) Then Return False
        End If

        ' Example: "1-2-3" for an ordered three-boat type gives three parts; mixed separators were
        ' already excluded above.
        Dim parts = combination.Split("-"c, "="c)
        If parts.Length <> n Then Return False

        Dim nums As New List(Of Integer)()
        For Each p In parts
            If Not SingleDigit.IsMatch(p) Then Return False
            nums.Add(Integer.Parse(p))
        Next

        ' Repeated boats such as "1-1" fail here.
        If nums.Distinct().Count() <> n Then Return False
        ' Example: "1=3" passes, but "3=1" fails even though it names the same set, so each
        ' unordered set has one spelling and the string-based duplicate check catches repeats.
        If n > 1 AndAlso Not BetTypeInfo.IsOrdered(bt) Then
            For i = 1 To nums.Count - 1
                If nums(i) <= nums(i - 1) Then Return False
            Next
        End If

        Return True
    End Function
End Class
End Namespace
