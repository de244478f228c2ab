' Holds one settled race result. Race, OrderText and Winner are recomputed from the stored fields
' on every read and carry JsonIgnore, so JSON keeps only stored data. OrderText falls back to the
' trifecta payout when the finishers are incomplete.
Imports System.Text.Json.Serialization

Namespace Models

    ''' <summary>確定済みレースの結果（着順・決まり手・返還艇・配当）。
    ''' 取得元に依存しないモデル。</summary>
    Public NotInheritable Class RaceResult
        ''' <summary>開催日。</summary>
        Public Property RaceDate As Date
        ''' <summary>競艇場（JCD）。</summary>
        Public Property Jcd As Integer
        ''' <summary>レース番号。</summary>
        Public Property RaceNo As Integer

        ''' <summary>詳細データか。</summary>
        Public Property IsDetailed As Boolean

        ''' <summary>
        ''' Both lists start empty rather than Nothing, so the lookups below can query them
        ''' directly.
        ''' </summary>
        Public Property Finishers As New List(Of FinisherEntry)
        Public Property Payouts As New List(Of PayoutEntry)

        ''' <summary>決まり手（日本語表記、例: 逃げ・まくり・まくり差し・差し）。</summary>
        Public Property Technique As String = ""
        ''' <summary>返還艇の艇番。</summary>
        Public Property ReturnedBoats As New List(Of Integer)
        ''' <summary>その他の補足（欠場・不成立・風速・波高 等）。</summary>
        Public Property Note As String = ""

        ''' <summary>このレースを表すキー。</summary>
        <JsonIgnore>
        Public ReadOnly Property Race As RaceKey
            Get
                Return New RaceKey(RaceDate, Jcd, RaceNo)
            End Get
        End Property

        ''' <summary>指定された勝式の配当（複数ある場合は先頭）。無ければ Nothing。</summary>
        Public Function PayoutOf(bt As BetType) As PayoutEntry
            ' Takes the first match in list order, or Nothing when the bet type is absent.
            Return Payouts.FirstOrDefault(Function(p) p.BetType = bt)
        End Function

        ''' <summary>指定された勝式の配当（同着複数の場合は全件）。無ければ空リスト。</summary>
        Public Function PayoutsOf(bt As BetType) As IReadOnlyList(Of PayoutEntry)
            Return Payouts.Where(Function(p) p.BetType = bt).ToList()
        End Function

        ''' <summary>1着／2着／3着の組（上位3艇が揃わない場合は3連単配当の組）。</summary>
        <JsonIgnore>
        Public ReadOnly Property OrderText As String
            Get
                ' Position is text, so only entries reading exactly "1", "2" or "3" count, sorted
                ' as text; positions 1, 2, 3 on boats 4, 1, 6 give "4-1-6".
                Dim top3 = Finishers _
                    .Where(Function(f) f.Position = "1" OrElse f.Position = "2" OrElse f.Position = "3") _
                    .OrderBy(Function(f) f.Position).Select(Function(f) f.Boat).ToList()
                ' Any other count, such as a missing finisher or two entries sharing a position,
                ' falls through to the payout.
                If top3.Count = 3 Then Return String.Join("-", top3)
                Dim trifecta = PayoutOf(BetType.Trifecta)
                Return If(trifecta Is Nothing, "", trifecta.Combination)
            End Get
        End Property

        ''' <summary>1着の確定着順エントリ。</summary>
        <JsonIgnore>
        Public ReadOnly Property Winner As FinisherEntry
            Get
                Return Finishers.FirstOrDefault(Function(f) f.Position = "1")
            End Get
        End Property
    End Class

End Namespace
