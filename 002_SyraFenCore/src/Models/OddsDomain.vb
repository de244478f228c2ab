' Plain enumerations for bet types, odds page state and race sale status; members have no explicit
' values, so they number from zero in declared order.
Namespace Models

    ''' <summary>投票券種</summary>
    Public Enum BetType
        Trifecta
        Trio
        Exacta
        Quinella
        QuinellaPlace
        Win
        Place
    End Enum

    ''' <summary>オッズページ状態</summary>
    Public Enum OddsPageState
        NoData
        Live
        Final
    End Enum

    ''' <summary>レース発売状況</summary>
    Public Enum RaceSaleStatus
        Unknown
        BeforeSale
        OnSale
        Closed
        Cancelled
    End Enum

End Namespace
