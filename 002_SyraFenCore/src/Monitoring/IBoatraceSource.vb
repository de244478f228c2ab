' Cancellable asynchronous contract for race-day data: the venues held on a date, one venue's
' races by jcd, and a parsed odds page for a race.
Imports System.Threading

Namespace Monitoring

    ''' <summary>開催情報とオッズの取得元</summary>
    Public Interface IBoatraceSource

        ''' <summary>指定日に開催のある会場の開催情報を返す</summary>
        Function GetVenuesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of Models.VenueDay))

        ''' <summary>指定会場・指定日のレースを返す</summary>
        Function GetVenueRacesAsync(raceDate As Date, jcd As Integer, ct As CancellationToken) As Task(Of IReadOnlyList(Of Models.RaceInfo))

        ''' <summary>
        ''' Fetches the single odds page kind chosen by page for the given race.
        ''' </summary>
        Function GetOddsAsync(race As Models.RaceKey, page As Boatrace.OddsPage, ct As CancellationToken) As Task(Of Core.Boatrace.BoatraceParsers.OddsPageResult)

    End Interface

End Namespace
