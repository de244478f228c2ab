Imports SyraFen.Core.Models
Imports SyraFen.Core.Purchase

Namespace Results

    ''' <summary>購入記録の買い目のうち当たったもの。</summary>
    Public Module BetHits

        ''' <summary>
        ''' 当たった組番と、その買い目の払戻金（円）。同着なら複数。着順のない券種は艇番を並べ替えて比べる。
        ''' </summary>
        Public Function Find(entry As LedgerEntry, result As RaceResult) As IReadOnlyList(Of (Combination As String, PayoutYen As Integer))
            Dim hits As New List(Of (Combination As String, PayoutYen As Integer))
            ' Null input gives an empty list.
            If entry Is Nothing OrElse result Is Nothing Then Return hits
            For Each combination In entry.Combinations
                Dim mine = Boats(entry.BetType, combination)
                For Each payout In result.PayoutsOf(entry.BetType)
                    ' Payouts with an empty combination are skipped. Each matching payout adds its
                    ' own entry, so tied results can give one bet several hits.
                    If Not String.IsNullOrEmpty(payout.Combination) AndAlso mine.SequenceEqual(Boats(entry.BetType, payout.Combination)) Then
                        ' The payout is per 100 yen and uses integer division. For example, a
                        ' payout of 1230 with a UnitYen of 300 gives 1230*300\100 = 3690.
                        hits.Add((combination, payout.PayoutYen * entry.UnitYen \ 100))
                    End If
                Next
            Next
            Return hits
        End Function

        Private Function Boats(bt As BetType, combination As String) As Integer()
            Dim b = BetTypeInfo.ParseCombination(combination)
            ' For unordered bet types the boats are sorted, so the same boats listed in a
            ' different order compare equal.
            Return If(BetTypeInfo.IsOrdered(bt), b, b.OrderBy(Function(x) x).ToArray())
        End Function

    End Module

End Namespace
