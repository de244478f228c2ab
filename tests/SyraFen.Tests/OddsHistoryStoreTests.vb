Imports SyraFen.Core.Monitoring

Public Class OddsHistoryStoreTests

    Private Shared ReadOnly Race As New RaceKey(#2026-12-15#, 4, 6)

    Private Shared Function Snap(at As Date, state As OddsPageState, odds As Double) As OddsSnapshot
        Return New OddsSnapshot(Race, BetType.Win, at, state, Nothing,
                                New Dictionary(Of String, OddsValue) From {{"1", New OddsValue(odds, odds)}})
    End Function

    <Fact>
    Public Sub KeepsChangedPointsAndTheFinalPage()
        Dim store As New OddsHistoryStore()
        Dim t0 = #2026-12-15 10:00:00#
        ' The first snapshot is stored, but the same value 10 seconds later is refused. Add still
        ' moves LastCheckedAt forward to the second time.
        Assert.True(store.Add(Snap(t0, OddsPageState.Live, 2.5)))
        Assert.False(store.Add(Snap(t0.AddSeconds(10), OddsPageState.Live, 2.5)))
        Assert.Equal(t0.AddSeconds(10), store.LastCheckedAt(Race, BetType.Win))
        Dim changed = Snap(t0.AddSeconds(20), OddsPageState.Live, 2.1)
        ' A changed value is stored and becomes Latest as the very same object.
        Assert.True(store.Add(changed))
        Assert.Same(changed, store.Latest(Race, BetType.Win))
        ' A Final page is stored even though its value 2.1 is unchanged, so the series reads 2.5,
        ' 2.1, 2.1 and ends in the Final state.
        Assert.True(store.Add(Snap(t0.AddSeconds(30), OddsPageState.Final, 2.1)))
        Dim series = store.Series(Race, BetType.Win)
        Assert.Equal({2.5, 2.1, 2.1}, series.Select(Function(s) s.Values("1").Low))
        Assert.Equal(OddsPageState.Final, series.Last().State)
        ' A bet type that was never added gives Nothing, not an empty snapshot.
        Assert.Null(store.Latest(Race, BetType.Place))
    End Sub

End Class
