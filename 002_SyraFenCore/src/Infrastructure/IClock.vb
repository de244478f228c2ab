Namespace Infrastructure
    ''' <summary>
    ''' 「今」の時刻を供給する抽象。時刻依存の処理は IClock を受け取って行い、
    ''' テストでは差し替えて時刻を制御できる。
    ''' </summary>
    Public Interface IClock
        ''' <summary>
        ''' ServerClock returns JST with Kind Unspecified. ManualClock returns whatever value it was
        ''' set to.
        ''' </summary>
        ReadOnly Property Now As DateTime
    End Interface
End Namespace
