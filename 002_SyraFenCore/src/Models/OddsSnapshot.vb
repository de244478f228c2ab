' Holds the odds for one bet type in one race, taken from a single fetch and keyed by combination
' text. The constructor sets every property and nothing reassigns them afterwards. HasSameValues
' compares two snapshots to tell whether the odds have changed. Ranked derives a popularity order
' from Values on its first call and caches it.
Imports System.Collections.Generic

Namespace Models

    ''' <summary>1回の取得から得た、1レースの1賭式ぶんのオッズ一式</summary>
    Public NotInheritable Class OddsSnapshot
        Public Sub New(race As RaceKey, betType As BetType, fetchedAt As DateTime, state As OddsPageState,
                       siteUpdatedAt As TimeSpan?, values As IReadOnlyDictionary(Of String, OddsValue))
            Me.Race = race
            Me.BetType = betType
            Me.FetchedAt = fetchedAt
            Me.State = state
            Me.SiteUpdatedAt = siteUpdatedAt
            Me.Values = values
        End Sub

        Public ReadOnly Property Race As RaceKey
        Public ReadOnly Property BetType As BetType
        Public ReadOnly Property FetchedAt As DateTime
        Public ReadOnly Property State As OddsPageState

        ''' <summary>サイト表示の mm:ss 更新時刻（取得できていれば）</summary>
        Public ReadOnly Property SiteUpdatedAt As TimeSpan?

        ''' <summary>組番 → オッズ</summary>
        Public ReadOnly Property Values As IReadOnlyDictionary(Of String, OddsValue)

        ''' <summary>
        ''' Cache for Ranked. It stays Nothing until the first call, then holds the list built from
        ''' Values at that moment.
        ''' </summary>
        Private _ranked As IReadOnlyList(Of RankedOdds)
        ''' <summary>人気順（低オッズ順、同値は高オッズ上限の低い順）</summary>
        Public Function Ranked() As IReadOnlyList(Of RankedOdds)
            ' The list is built only once, so later calls return it unchanged even if the
            ' dictionary behind Values has changed since.
            If _ranked Is Nothing Then
                ' 売切以外はオッズの低い順 ＝ 人気順
                Dim sorted = Values.Where(Function(kv) kv.Value.IsAvailable).OrderBy(Function(kv) kv.Value.Low).ThenBy(Function(kv) kv.Value.High).ToList()
                Dim list As New List(Of RankedOdds)
                ' Popularity counts from 1, so the lowest available odds get 1 and the nth entry
                ' gets n.
                For i = 0 To sorted.Count - 1
                    list.Add(New RankedOdds() With {
                        .Combination = sorted(i).Key,
                        .Odds = sorted(i).Value,
                        .Popularity = i + 1
                    })
                Next
                ' 売切は人気外（Popularity=0）として末尾に付加
                For Each kv In Values.Where(Function(x) Not x.Value.IsAvailable)
                    list.Add(New RankedOdds() With {
                        .Combination = kv.Key,
                        .Odds = kv.Value,
                        .Popularity = 0
                    })
                Next
                _ranked = list.AsReadOnly()
            End If
            Return _ranked
        End Function

        ''' <summary>
        ''' 前回スナップショットと値が完全に同じかどうか。
        ''' 値（低/高）と取得可否が全組番で一致していれば true。
        ''' </summary>
        Public Function HasSameValues(other As OddsSnapshot) As Boolean
            ' Equal counts together with the TryGetValue check below mean both snapshots must hold
            ' exactly the same combination keys.
            If other Is Nothing OrElse other.Values.Count <> Values.Count Then Return False
            For Each kv In Values
                Dim ov As OddsValue
                If Not other.Values.TryGetValue(kv.Key, ov) Then Return False
                ' 取得可否以外の状態差は同じとみなす
                If kv.Value.IsAvailable <> ov.IsAvailable Then Return False
                If kv.Value.IsAvailable Then
                    ' Low and High are compared only for available entries. Unavailable entries
                    ' with different stored values still count as equal.
                    If kv.Value.Low <> ov.Low OrElse kv.Value.High <> ov.High Then Return False
                End If
            Next
            Return True
        End Function
    End Class

End Namespace
