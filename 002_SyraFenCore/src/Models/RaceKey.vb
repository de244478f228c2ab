' Identifies a race by date, venue code and race number, with value equality so it can serve as a
' dictionary or hash-set key. Helper properties format the parts as yyyyMMdd date text and a
' two-digit venue code. The venue and display names come from a VenueCatalog lookup.
Imports System
Imports System.Globalization

Namespace Models

    ''' <summary>1レースを一意に識別するキー</summary>
    Public Structure RaceKey
        Implements IEquatable(Of RaceKey)

        Public Sub New(raceDate As DateTime, jcd As Integer, raceNo As Integer)
            ' The time of day is dropped, so keys built from timestamps on the same day compare
            ' equal.
            Me.RaceDate = raceDate.Date
            Me.Jcd = jcd
            Me.RaceNo = raceNo
        End Sub

        Public ReadOnly Property RaceDate As Date
        Public ReadOnly Property Jcd As Integer
        Public ReadOnly Property RaceNo As Integer

        Public ReadOnly Property Hd As String
            Get
                Return RaceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property JcdText As String
            Get
                Return Jcd.ToString("00", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property VenueName As String
            Get
                Return VenueCatalog.VenueName(Jcd)
            End Get
        End Property

        ''' <summary>表示用名 例: 平和島 6R</summary>
        Public ReadOnly Property DisplayName As String
            Get
                Return $"{VenueName} {RaceNo}R"
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Venue code 4, race 6 renders as the date text followed by -04-06, with both numbers
            ' zero-padded to two digits.
            Return $"{Hd}-{JcdText}-{RaceNo:00}"
        End Function

        Public Overloads Function Equals(other As RaceKey) As Boolean Implements IEquatable(Of RaceKey).Equals
            Return RaceDate = other.RaceDate AndAlso Jcd = other.Jcd AndAlso RaceNo = other.RaceNo
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Any argument that is not a RaceKey, including Nothing, gives False; otherwise the
            ' typed overload decides.
            Return TypeOf obj Is RaceKey AndAlso Equals(CType(obj, RaceKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashes the same three fields that Equals compares, so equal keys always share a
            ' hash.
            Return HashCode.Combine(RaceDate, Jcd, RaceNo)
        End Function

        Public Shared Operator =(a As RaceKey, b As RaceKey) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As RaceKey, b As RaceKey) As Boolean
            Return Not a.Equals(b)
        End Operator
    End Structure

End Namespace
