Imports System.Threading

Namespace Results

    ''' <summary>
    ''' レース結果の取得元。
    ''' </summary>
    Public Interface IResultsSource

        ''' <summary>指定開催日の払い戻し一覧</summary>
        Function GetPayoutListAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of Models.RaceResult))

        ''' <summary>単一レースの詳細</summary>
        Function GetRaceResultAsync(race As Models.RaceKey, ct As CancellationToken) As Task(Of Models.RaceResult)
    End Interface

End Namespace
