' Chooses races to follow from a schedule and a given time, without reading a clock; Plan spans
' all venues, CurrentRace one venue, and both skip cancelled races.
Imports SyraFen.Core.Models

Namespace Monitoring

    ''' <summary>
    ''' 自動追随のスケジューリング純粋関数。スケジュールを入力に、
    ''' 「いま追うべきレース」「次点のレース」を決める（UI 非依存）。
    ''' </summary>
    Public Module LiveFollow

        ''' <summary>
        ''' 中止以外で締切を過ぎたレースのうち、最も締切の遅いレース（現在レース）と、
        ''' それと別の場で次に締切の遅いレース（次点候補）を返す。
        ''' </summary>
        Public Function Plan(races As IEnumerable(Of RaceInfo), now As Date) _
            As (current As RaceInfo, backup As RaceInfo)
            ' 中止以外で締切を過ぎたレースを、締切の遅い順に並べる。
            Dim cur = races _
                .Where(Function(r) r.Status <> RaceSaleStatus.Cancelled AndAlso r.Deadline <= now) _
                .OrderByDescending(Function(r) r.Deadline) _
                .ThenByDescending(Function(r) r.Key.Jcd) _
                .ThenByDescending(Function(r) r.Key.RaceNo) _
                .ToList()
            ' Latest passed deadline first; ties go to higher venue code, then higher race number;
            ' Nothing if none closed.
            Dim current = cur.FirstOrDefault()
            Dim backup As RaceInfo = Nothing
            If current IsNot Nothing Then
                ' The backup is the first race in that order at a different venue, or Nothing.
                backup = cur.FirstOrDefault(Function(r) r.Key.Jcd <> current.Key.Jcd)
            End If
            Return (current, backup)
        End Function

        ''' <summary>
        ''' 指定場の現在レース。最後に締切を過ぎたレースを返し、まだ締切を過ぎたレースが
        ''' 無ければ場の先頭レースを返す。中止以外のレースが無ければ Nothing。
        ''' </summary>
        Public Function CurrentRace(races As IEnumerable(Of RaceInfo), jcd As Integer, now As Date) As RaceInfo
            Dim list = races.Where(Function(r) r.Key.Jcd = jcd AndAlso r.Status <> RaceSaleStatus.Cancelled) _
                            .OrderBy(Function(r) r.Deadline) _
                            .ThenBy(Function(r) r.Key.RaceNo).ToList()
            ' With deadlines 10:00, 10:30, 11:00 and now 10:45 this returns the 10:30 race; at
            ' 09:50 none has passed, so the 10:00 race.
            Return If(list.LastOrDefault(Function(r) r.Deadline <= now), list.FirstOrDefault())
        End Function

    End Module

End Namespace
