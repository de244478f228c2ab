' Records one confirmed payout: bet type, combination text, payout per 100 yen stake and its
' popularity rank.
Namespace Models

    ''' <summary>確定払戻1件（検証済オッズの正本）</summary>
    Public NotInheritable Class PayoutEntry
        Public Property BetType As BetType
        Public Property Combination As String = ""            ' "1-3-2" / "4"
        Public Property PayoutYen As Integer                  ' 100円あたり払戻額
        Public Property Popularity As Integer                 ' 人気順
    End Class

End Namespace
