' Computes the percentage odds change used to rank top movers.
Namespace Monitoring

    ''' <summary>トップムーバーの変化率計算。オッズ低下を負の変化率として表す。</summary>
    Public Module MoverMath

        ''' <summary>
        ''' 変化率（%）。負＝オッズ下落。
        ''' 基準値が非正または値が NaN の場合は 0（変化なし扱い）。
        ''' </summary>
        Public Function ChangePct(fromValue As Double, toValue As Double) As Double
            ' Checked before dividing, so a zero base never reaches the division.
            If fromValue <= 0 OrElse Double.IsNaN(fromValue) OrElse Double.IsNaN(toValue) Then Return 0
            ' From 10.0 to 8.5: -1.5 / 10 * 100 = -15.
            Return (toValue - fromValue) / fromValue * 100
        End Function

    End Module

End Namespace
