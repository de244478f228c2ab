Namespace Boatrace

    ''' <summary>BOAT RACE ウェブページの種別</summary>
    Public Enum OddsPage
        Trifecta    ' 3連単
        Trio        ' 3連複
        ''' <summary>
        ''' This one page holds both exacta and quinella odds, unlike BetType.
        ''' </summary>
        ExactaQuinella ' 2連単＆2連複
        QuinellaPlace  ' 拡連複
        WinPlace       ' 単勝複勝
    End Enum

End Namespace
