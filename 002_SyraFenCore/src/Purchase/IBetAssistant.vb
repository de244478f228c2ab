Imports System.Threading

Namespace Purchase

    ''' <summary>自動投票の準備を行う</summary>
    Public Interface IBetAssistant

        ''' <summary>
        ''' 指定された組合せと金額で投票を準備し、mode に応じて処理する。
        ''' </summary>
        Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), mode As VoteMode,
                              ct As CancellationToken) As Task(Of BetPrepareResult)

    End Interface

End Namespace
