Namespace Purchase

    ''' <summary>投票処理の動作モード</summary>
    Public Enum VoteMode
        ''' <summary>
        ''' Values are explicit, so reordering members keeps their numbers.
        ''' </summary>
        PrepareOnly = 0
        Submit = 1
        DryRun = 2
    End Enum

End Namespace
