Namespace Monitoring

    ''' <summary>
    ''' トップムーバーの表示しきい値。
    ''' </summary>
    Public NotInheritable Class MoverThresholds
        ''' <summary>オッズ上限。これより大きいオッズの組は対象外。</summary>
        Public Property MaxOdds As Double = 200
        ''' <summary>表示行数（Top N）。</summary>
        Public Property TopCount As Integer = 10
        ''' <summary>変化率の基準スナップショット。</summary>
        Public Property TopBasis As TopMoverBasis = TopMoverBasis.FiveMinutes
        ''' <summary>対象に含める最小の下落率（%）。</summary>
        Public Property TopMinDropPct As Double = 3.0
    End Class

End Namespace
