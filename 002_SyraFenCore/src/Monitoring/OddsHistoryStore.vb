Imports SyraFen.Core.Models

Namespace Monitoring

    ''' <summary>
    ''' レース・券種ごとのオッズ推移。値か状態が変わったときだけ新しい点として残す。
    ''' 監視の取得スレッドが書き、画面のスレッドが読むので、すべて一つのロックで守る。
    ''' </summary>
    Public NotInheritable Class OddsHistoryStore

        ''' <summary>
        ''' One lock guards both dictionaries, so a reader never sees the stored points and the
        ''' check times out of step with each other.
        ''' </summary>
        Private ReadOnly _lock As New Object()
        ''' <summary>
        ''' Points for a key are appended in the order Add is called; nothing here sorts them by
        ''' FetchedAt.
        ''' </summary>
        Private ReadOnly _series As New Dictionary(Of (RaceKey, BetType), List(Of OddsSnapshot))
        ''' <summary>
        ''' Holds the time of every fetch for a key, including fetches dropped as duplicates, which
        ''' is what LastCheckedAt reports.
        ''' </summary>
        Private ReadOnly _checkedAt As New Dictionary(Of (RaceKey, BetType), Date)

        ''' <summary>取得結果を加える。新しい点として残したとき True。</summary>
        Public Function Add(snapshot As OddsSnapshot) As Boolean
            Dim key = (snapshot.Race, snapshot.BetType)
            SyncLock _lock
                ' This is set before the duplicate check, so an unchanged fetch still moves the
                ' checked time forward.
                _checkedAt(key) = snapshot.FetchedAt
                Dim list As List(Of OddsSnapshot) = Nothing
                If Not _series.TryGetValue(key, list) Then
                    list = New List(Of OddsSnapshot)
                    _series(key) = list
                End If
                ' A page that turns final keeps the same values, so the state counts as a change.
                Dim last = If(list.Count = 0, Nothing, list(list.Count - 1))
                ' For example, a fetch whose state matches the last point and which HasSameValues
                ' reports as equal returns False and is not stored. A change in either the state
                ' or the values adds a new point.
                If last IsNot Nothing AndAlso last.State = snapshot.State AndAlso last.HasSameValues(snapshot) Then Return False
                list.Add(snapshot)
                Return True
            End SyncLock
        End Function

        ''' <summary>最新の点（なければ Nothing）。</summary>
        Public Function Latest(race As RaceKey, betType As BetType) As OddsSnapshot
            SyncLock _lock
                Dim list As List(Of OddsSnapshot) = Nothing
                If Not _series.TryGetValue((race, betType), list) OrElse list.Count = 0 Then Return Nothing
                Return list(list.Count - 1)
            End SyncLock
        End Function

        ''' <summary>古い順の推移（なければ空）。</summary>
        Public Function Series(race As RaceKey, betType As BetType) As IReadOnlyList(Of OddsSnapshot)
            SyncLock _lock
                Dim list As List(Of OddsSnapshot) = Nothing
                If Not _series.TryGetValue((race, betType), list) Then Return New List(Of OddsSnapshot)()
                ' Returns a copy, so the caller can enumerate it outside the lock while Add keeps
                ' appending.
                Return list.ToList()
            End SyncLock
        End Function

        ''' <summary>最後に取得した時刻（値が変わらなかった取得も含む）。</summary>
        Public Function LastCheckedAt(race As RaceKey, betType As BetType) As Date
            SyncLock _lock
                Dim t As Date
                ' For a key never added, t keeps the default Date value.
                _checkedAt.TryGetValue((race, betType), t)
                Return t
            End SyncLock
        End Function

        ''' <summary>
        ''' Drops the history and the check times together, so LastCheckedAt and Series stay
        ''' consistent.
        ''' </summary>
        Public Sub Clear()
            SyncLock _lock
                _series.Clear()
                _checkedAt.Clear()
            End SyncLock
        End Sub

    End Class

End Namespace
