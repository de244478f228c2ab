Namespace Purchase

    ''' <summary>自動投票の購入方法コード</summary>
    Public Enum BetMethod
        ''' <summary>
        ''' Each member carries an explicit purchase method code, so reordering keeps the numbers.
        ''' </summary>
        Normal = 0      ' 通常
        Box = 1         ' ボックス
        Formation = 2   ' フォーメーション
        Wheel = 3       ' 流し/ながし
    End Enum

End Namespace
