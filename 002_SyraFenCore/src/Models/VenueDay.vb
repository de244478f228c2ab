' Describes one venue's racing day as listed in the meetings table: venue code, date, title,
' grade, time-of-day label, tags, period and day text, and sale status text.
Imports System.Collections.Generic

Namespace Models

    ''' <summary>1場1日の開催情報（開催中レース一覧の行）</summary>
    Public NotInheritable Class VenueDay
        Public Property Jcd As Integer                        ' 場ｺｰﾄﾞ 1-24
        Public Property RaceDate As DateTime                  ' 開催日
        Public Property Title As String = ""                  ' 開催タイトル
        Public Property Grade As String = ""                  ' 一般 / G3 / SG 等
        Public Property TimeZoneLabel As String = ""          ' モーニング / ナイター 等
        Public Property Tags As List(Of String) = New List(Of String)   ' 開催種別タグ (オールレディース 等)
        Public Property PeriodText As String = ""
        Public Property DayText As String = ""                ' 二日目 等
        Public Property StatusText As String = ""           ' 開催一覧に出る発売状況の文字列
        ''' <summary>
        ''' Not stored: each read looks up the name in VenueCatalog from the current Jcd, so
        ''' changing Jcd changes Name.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return VenueCatalog.VenueName(Jcd)
            End Get
        End Property
    End Class

End Namespace
