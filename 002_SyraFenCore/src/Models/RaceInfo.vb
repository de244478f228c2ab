' Describes one race: its key, sale deadline, parsed and raw sale status, and the list of entered
' racers.
Imports System
Imports System.Collections.Generic

Namespace Models

    ''' <summary>レース情報</summary>
    Public NotInheritable Class RaceInfo
        Public Property Key As RaceKey
        Public Property Deadline As DateTime                  ' 締切予定
        Public Property Status As RaceSaleStatus
        Public Property StatusText As String = ""            ' 元データの状態文字列 (締切/確定/発売中 等)
        Public Property Racers As List(Of RacerEntry) = New List(Of RacerEntry)

        Public Function RacerName(boat As Integer) As String
            ' Returns the name of the first racer with that boat number, or an empty string when
            ' none matches.
            Dim r = Racers.FirstOrDefault(Function(x) x.Boat = boat)
            Return If(r IsNot Nothing, r.Name, "")
        End Function
    End Class

End Namespace
