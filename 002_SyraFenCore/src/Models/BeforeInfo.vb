' Holds pre-race data for one race: per-boat weights, exhibition time, tilt, parts and start
' exhibition, plus weather, wind and waves. NaN marks an unknown number and -1 marks unknown wind
' speed or wave height, so the Has* checks can tell whether the data is complete.
Namespace Models
    Public NotInheritable Class BeforeInfoBoat
        Public Property Boat As Integer
        Public Property Toban As String = ""
        ''' <summary>
        ''' NaN means not yet known, so readers must check with Double.IsNaN rather than compare to
        ''' zero.
        ''' </summary>
        Public Property WeightKg As Double = Double.NaN
        Public Property AdjustWeightKg As Double = Double.NaN
        Public Property ExhibitionTime As Double = Double.NaN
        Public Property Tilt As Double = Double.NaN
        Public Property NewPropeller As Boolean
        Public Property PartsChanges As List(Of String) = New List(Of String)
        Public Property StartCourse As Integer
        Public Property StartTiming As Double = Double.NaN
        Public Property StartFlying As Boolean
    End Class

    Public NotInheritable Class BeforeInfo
        Public Property Race As RaceKey
        Public Property Boats As List(Of BeforeInfoBoat) = New List(Of BeforeInfoBoat)
        Public Property WeatherAsOf As String = ""
        Public Property WeatherText As String = ""
        Public Property TemperatureC As Double = Double.NaN
        Public Property WaterTemperatureC As Double = Double.NaN
        Public Property WindSpeedM As Integer = -1
        Public Property WindDirectionCode As Integer
        Public Property WaveCm As Integer = -1

        Public ReadOnly Property HasExhibition As Boolean
            Get
                ' True only with exactly six boats that all have an exhibition time; five complete
                ' boats still give False.
                Return Boats.Count = 6 AndAlso Boats.All(Function(b) Not Double.IsNaN(b.ExhibitionTime))
            End Get
        End Property

        Public ReadOnly Property HasStartExhibition As Boolean
            Get
                ' StartCourse defaults to 0, so any boat without a course makes this False.
                Return Boats.Count = 6 AndAlso Boats.All(Function(b) b.StartCourse >= 1)
            End Get
        End Property
    End Class
End Namespace
