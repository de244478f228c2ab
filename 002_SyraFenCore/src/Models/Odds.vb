' Represents odds either as a single figure or as a low-high range, and NaN marks a missing value.
' Parse turns table text into this form, ToString renders it with one decimal, and RankedOdds
' pairs a value with its combination and popularity rank.
Namespace Models
    ''' <summary>オッズの値。範囲オッズと従来オッズを吸収する。Parseは未知を全てUnavailable。</summary>
    Public Structure OddsValue
        Public ReadOnly Property Low As Double
        Public ReadOnly Property High As Double
        Public Sub New(low As Double, high As Double)
            Me.Low = low
            Me.High = high
        End Sub

        Public Shared ReadOnly Property Unavailable As OddsValue
            Get
                Return New OddsValue(Double.NaN, Double.NaN)
            End Get
        End Property
        Public ReadOnly Property IsAvailable As Boolean
            Get
                Return Not Double.IsNaN(Low)
            End Get
        End Property
        Public ReadOnly Property IsRange As Boolean
            Get
                ' A single figure stores the same number in Low and High, so only a real range
                ' differs.
                Return IsAvailable AndAlso High <> Low
            End Get
        End Property
        ''' <summary>計算用オッズ。範囲オッズは下限。</summary>
        Public ReadOnly Property Value As Double
            Get
                Return Low
            End Get
        End Property

        Public Shared Function Parse(text As String) As OddsValue
            If text Is Nothing Then
                Return Unavailable
            End If
            ' Thousands commas are removed and non-breaking spaces become spaces, so "1,234.5"
            ' parses as 1234.5.
            Dim t As String = text.Replace(",", "").Replace(ChrW(160), " ").Trim()

            If t.Length = 0 Then
                Return Unavailable
            End If

            ' The search starts at index 1 so a leading minus sign is never taken as the range
            ' separator; "3.2-5.8" splits into 3.2 and 5.8.
            Dim idx As Integer = t.IndexOf("-"c, 1)
            If idx > 0 Then
                Dim lo, hi As Double
                If TryNum(t.Substring(0, idx), lo) AndAlso TryNum(t.Substring(idx + 1), hi) Then

                    Return New OddsValue(lo, hi)
                Else
                    Return Unavailable
                End If
            End If

            Dim v As Double
            If TryNum(t, v) Then
                Return New OddsValue(v, v)
            Else
                Return Unavailable
            End If
        End Function

        Private Shared Function TryNum(s As String, ByRef v As Double) As Boolean
            ' Zero or negative numbers count as failures, so "0" or "-5" give Unavailable.
            Return Double.TryParse(s.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0
        End Function

        Public Overrides Function ToString() As String
            If Not IsAvailable Then
                Return "-"
            ElseIf IsRange Then
                ' Ranges print both ends, so a range of 3.25 to 5.8 shows as "3.3-5.8" under "0.0"
                ' rounding.
                Return $"{Low.ToString("0.0", Globalization.CultureInfo.InvariantCulture)}-{High.ToString("0.0", Globalization.CultureInfo.InvariantCulture)}"
            Else
                Return Low.ToString("0.0", Globalization.CultureInfo.InvariantCulture)
            End If
        End Function
    End Structure

    ''' <summary>人気順オッズ表の1行。</summary>
    Public NotInheritable Class RankedOdds
        Public Property Combination As String = ""
        Public Property Odds As OddsValue
        Public Property Popularity As Integer
    End Class
End Namespace
