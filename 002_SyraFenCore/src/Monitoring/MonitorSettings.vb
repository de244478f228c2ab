' Holds polling and fetch settings for monitoring, with two decisions built in: which venues are
' watched and how often to poll given the time left to a deadline.
Namespace Monitoring

    ''' <summary>
    ''' 監視の設定。ポーリング間隔と取得対象を決める。
    ''' </summary>
    Public NotInheritable Class MonitorSettings
        ''' <summary>監視対象の競艇場（JCD）。空なら全場。</summary>
        Public Property EnabledVenues As New HashSet(Of Integer)
        ''' <summary>監視ウィンドウ（分）。</summary>
        Public Property WatchWindowMinutes As Integer = 30
        ''' <summary>
        ''' Seconds between polls for each band of time to deadline; IntervalFor picks one.
        ''' </summary>
        Public Property IntervalFarSeconds As Integer = 120   ' 15分超
        Public Property IntervalMidSeconds As Integer = 60    ' 5〜15分
        Public Property IntervalNearSeconds As Integer = 30   ' 2〜5分
        Public Property IntervalLastSeconds As Integer = 10   ' 2分以下
        Public Property FocusIntervalSeconds As Integer = 10  ' 自動追随中の高速更新
        ''' <summary>背景取得で使うオッズページ。</summary>
        Public Property BackgroundPages As New List(Of Boatrace.OddsPage) _
            From {Boatrace.OddsPage.Trifecta, Boatrace.OddsPage.WinPlace}
        Public Property FinalFetchDelaySeconds As Integer = 60
        ''' <summary>開催スケジュールの再取得間隔（分）。</summary>
        Public Property ScheduleRefreshMinutes As Integer = 5
        ''' <summary>1件の取得開始間隔（ms）。</summary>
        Public Property MinRequestIntervalMs As Integer = 300
        ''' <summary>取得の同時実行数。</summary>
        Public Property MaxConcurrentRequests As Integer = 2

        Public Function IsVenueEnabled(jcd As Integer) As Boolean
            ' An empty set means every venue is watched, so adding a first venue narrows
            ' monitoring to just that one.
            Return EnabledVenues.Count = 0 OrElse EnabledVenues.Contains(jcd)
        End Function

        ''' <summary>締切までの残り時間に応じた更新間隔。</summary>
        Public Function IntervalFor(timeToDeadline As TimeSpan) As TimeSpan
            ' TotalMinutes is fractional and the bounds are strict, so exactly 15 minutes uses the
            ' mid interval, 7.5 minutes gives 60 seconds by default, and a passed (negative)
            ' deadline uses the last interval.
            Dim m = timeToDeadline.TotalMinutes
            If m > 15 Then Return TimeSpan.FromSeconds(IntervalFarSeconds)
            If m > 5 Then Return TimeSpan.FromSeconds(IntervalMidSeconds)
            If m > 2 Then Return TimeSpan.FromSeconds(IntervalNearSeconds)
            Return TimeSpan.FromSeconds(IntervalLastSeconds)
        End Function
    End Class

End Namespace
