' Cancellable asynchronous contract for a race's racer entries and for a racer's photo bytes
' looked up by toban.
Imports System.Threading

Namespace Racers

    ''' <summary>出場予定の選手情報を取得する</summary>
    Public Interface IRacerDataSource
        Function GetRaceCardAsync(race As Core.Models.RaceKey, ct As CancellationToken) As Task(Of IReadOnlyList(Of Core.Models.RacerEntry))
        Function GetRacerPhotoAsync(toban As String, ct As CancellationToken) As Task(Of Byte())
    End Interface

End Namespace
