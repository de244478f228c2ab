Imports SyraFen.Core.Models

Namespace Monitoring

    ''' <summary>オッズ一覧の 1 行（人気順・オッズ・各基準からの変化率・下落TOPの順位）。</summary>
    Public NotInheritable Class TopMoverRow
        Public Property Popularity As Integer
        Public Property Combination As String = ""
        Public Property Odds As OddsValue
        Public Property PrevPct As Double
        Public Property FiveMinPct As Double
        Public Property StartPct As Double
        Public Property TopPct As Double
        ''' <summary>下落TOPの順位（1..TopCount）。圏外は 0。</summary>
        Public Property TopRank As Integer
    End Class

    ''' <summary>推移から、全組番の変化率と下落TOPを計算する。</summary>
    Public Module TopMovers

        ''' <summary>
        ''' series(index) を今の点として、前回（index-1）、5分以上前の最後の点（なければ最初）、
        ''' 監視開始（最初の点）からの変化率を出す。下落TOPは th.TopBasis の変化率で、
        ''' オッズ MaxOdds 以下かつ TopMinDropPct 以上下げた組を下げ幅の大きい順に TopCount 件まで。
        ''' </summary>
        Public Function BuildRows(series As IReadOnlyList(Of OddsSnapshot), index As Integer, th As MoverThresholds) As IReadOnlyList(Of TopMoverRow)
            ' A null series or an out-of-range index gives an empty list, not an error.
            Dim rows As New List(Of TopMoverRow)
            If series Is Nothing OrElse index < 0 OrElse index >= series.Count Then Return rows
            Dim current = series(index)
            ' At index 0 the previous point is the current point itself.
            Dim previous = series(Math.Max(0, index - 1))
            Dim first = series(0)
            ' If no earlier point is at least 5 minutes older, the first point is the basis.
            Dim fiveMin = first
            ' Walks back from index-1 and takes the nearest point that is at least 5 minutes
            ' older. For example, with points at 0, 3, 6 and 9 minutes and the current point at 9,
            ' the 6-minute point is only 3 minutes older, so the loop stops at the 3-minute point.
            For i = index - 1 To 0 Step -1
                If current.FetchedAt - series(i).FetchedAt >= TimeSpan.FromMinutes(5) Then
                    fiveMin = series(i)
                    Exit For
                End If
            Next

            ' Each entry of Ranked() becomes one row, in the order Ranked() gives.
            For Each ranked In current.Ranked()
                Dim row As New TopMoverRow With {
                    .Popularity = ranked.Popularity, .Combination = ranked.Combination, .Odds = ranked.Odds,
                    .PrevPct = Change(previous, ranked), .FiveMinPct = Change(fiveMin, ranked), .StartPct = Change(first, ranked)}
                ' Case Else covers the five-minute basis and any other value.
                Select Case th.TopBasis
                    Case TopMoverBasis.SinceStart : row.TopPct = row.StartPct
                    Case TopMoverBasis.Previous : row.TopPct = row.PrevPct
                    Case Else : row.TopPct = row.FiveMinPct
                End Select
                rows.Add(row)
            Next

            Dim rank = 0
            ' A drop is a negative change, so it is negated to compare with TopMinDropPct, and
            ' sorting ascending puts the largest drop first. For example, with TopPct values of
            ' -12, -8 and -3 and a TopMinDropPct of 5, the rows get ranks 1 and 2, and -3 keeps 0.
            ' A negative TopCount becomes Take(0).
            For Each row In rows.Where(Function(r) r.Odds.IsAvailable AndAlso r.Odds.Value <= th.MaxOdds AndAlso -r.TopPct >= th.TopMinDropPct).
                                 OrderBy(Function(r) r.TopPct).Take(Math.Max(0, th.TopCount))
                rank += 1
                row.TopRank = rank
            Next
            Return rows
        End Function

        Private Function Change(basis As OddsSnapshot, now As RankedOdds) As Double
            Dim before As OddsValue
            ' Gives 0 when either odds is unavailable or when the combination is absent from the
            ' basis point.
            If Not now.Odds.IsAvailable OrElse Not basis.Values.TryGetValue(now.Combination, before) OrElse Not before.IsAvailable Then Return 0
            Return MoverMath.ChangePct(before.Value, now.Odds.Value)
        End Function

    End Module

End Namespace
