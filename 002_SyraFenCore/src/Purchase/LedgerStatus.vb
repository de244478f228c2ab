Namespace Purchase

    ''' <summary>ledger.jsonl の Status 値</summary>
    Public Enum LedgerStatus
        ''' <summary>
        ''' Values are implicit, so inserting a member shifts every later number.
        ''' </summary>
        Reserved        ' 投票予約（段取り）
        Confirmed       ' 投票が確定
        Failed          ' 失敗
        DryRun
        Unknown
        Prepared
    End Enum

End Namespace
