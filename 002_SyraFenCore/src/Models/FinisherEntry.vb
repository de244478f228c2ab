' Holds one row of a race's finishing order: placing label, boat number, registration number,
' racer name and race time.
Namespace Models

    ''' <summary>上位着順1件</summary>
    Public NotInheritable Class FinisherEntry
        Public Property Position As String = ""              ' "1st"～"6th"
        Public Property Boat As Integer
        Public Property Toban As String = ""
        Public Property Name As String = ""
        Public Property RaceTime As String = ""              ' "1:51.1"
    End Class

End Namespace
