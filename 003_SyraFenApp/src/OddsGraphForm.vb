Imports System.Drawing.Drawing2D
Imports SyraFen.Core.Models
Imports SyraFen.Core.Monitoring

''' <summary>
''' オッズの推移グラフ。選んだレース・券種の推移（監視の履歴）を時刻に沿って線で描く。
''' 組番を渡さなければ、いまの人気上位 5 つを描く。2 秒ごとに描き直す。
''' </summary>
Friend NotInheritable Class OddsGraphForm
    Inherits Form

    ''' <summary>
    ''' How many popular combinations PlottedCombinations falls back to when none were given.
    ''' </summary>
    Private Const DefaultLines As Integer = 5
    ''' <summary>
    ''' Colors are picked by index modulo the array length, so a ninth combination reuses the first
    ''' color.
    ''' </summary>
    Private Shared ReadOnly LineColors As Color() = {Theme.AccentColor, Theme.AmberColor, Theme.BlueColor, Theme.RedColor, Color.Orchid, Color.LightGray, Color.SandyBrown, Color.Turquoise}

    Private ReadOnly _monitor As OddsMonitor
    ''' <summary>
    ''' Each tick only invalidates; every repaint reads the monitor's history again, so new
    ''' snapshots show up within about two seconds.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 2000}
    ''' <summary>
    ''' Empty until SetTarget is called; OnPaint then shows a prompt to choose a race.
    ''' </summary>
    Private _race As RaceKey?
    Private _betType As BetType
    Private _combos As IReadOnlyList(Of String)

    Public Sub New(monitor As OddsMonitor)
        _monitor = monitor
        Text = "オッズの推移"
        Theme.StyleForm(Me)
        Size = New Size(900, 560)
        MinimumSize = New Size(480, 320)
        StartPosition = FormStartPosition.CenterParent
        Theme.EnableDoubleBuffer(Me)
        ResizeRedraw = True
        AddHandler _timer.Tick, Sub() Invalidate()
        _timer.Start()
    End Sub

    ''' <summary>描くレース・券種・組番（Nothing なら人気上位）。</summary>
    Public Sub SetTarget(race As RaceKey, betType As BetType, combos As IReadOnlyList(Of String))
        _race = race
        _betType = betType
        ' Nothing or an empty list selects the popularity fallback in PlottedCombinations.
        _combos = combos
        Text = $"オッズの推移 - {race.DisplayName} {BetTypeInfo.DisplayName(betType)}"
        Invalidate()
    End Sub

    ''' <summary>いま描いている組番。</summary>
    Public Function PlottedCombinations() As IReadOnlyList(Of String)
        If Not _race.HasValue Then Return Array.Empty(Of String)()
        ' An explicit list wins; otherwise the latest snapshot's ranking is used, skipping entries
        ' with popularity 0 or less and taking at most five.
        If _combos IsNot Nothing AndAlso _combos.Count > 0 Then Return _combos
        Dim latest = _monitor.History.Latest(_race.Value, _betType)
        If latest Is Nothing Then Return Array.Empty(Of String)()
        Return latest.Ranked().Where(Function(r) r.Popularity > 0).Take(DefaultLines).Select(Function(r) r.Combination).ToList()
    End Function

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stopping and disposing here ends the ticks, so a closed form is no longer invalidated.
        _timer.Stop()
        _timer.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Margins: 70 px left for value labels, 130 right for the legend, 20 on top and 40 below
        ' for time labels; e.g. an 880×520 client area gives a 680×460 plot.
        Dim plot = New Rectangle(70, 20, ClientSize.Width - 200, ClientSize.Height - 60)
        If plot.Width < 50 OrElse plot.Height < 50 Then Return
        Dim series = If(_race.HasValue, _monitor.History.Series(_race.Value, _betType), New List(Of OddsSnapshot)())
        Dim combos = PlottedCombinations()
        If series.Count = 0 OrElse combos.Count = 0 Then
            TextRenderer.DrawText(g, If(_race.HasValue, "まだオッズの推移がありません。", "レースを選んでください。"), Theme.UiFont, plot, Theme.DimColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Return
        End If

        ' All values of all plotted combinations across all snapshots share one scale; NaN marks
        ' missing or unavailable odds and is dropped.
        Dim values = series.SelectMany(Function(s) combos.Select(Function(c) ValueOf(s, c))).Where(Function(v) Not Double.IsNaN(v)).ToList()
        If values.Count = 0 Then Return
        ' 5% headroom each way; e.g. odds from 2.0 to 4.0 give a scale of 1.9 to 4.2. A range
        ' under 0.1, as with every value at 0.5 (0.475 to 0.525), has hi raised to lo + 0.1.
        Dim lo = values.Min() * 0.95, hi = values.Max() * 1.05
        If hi - lo < 0.1 Then hi = lo + 0.1
        ' The first and last snapshots' times bound the time axis.
        Dim t0 = series(0).FetchedAt, t1 = series(series.Count - 1).FetchedAt
        ' At least one second, so a single snapshot does not divide by zero; it then sits on the
        ' left edge.
        Dim span = Math.Max(1.0, (t1 - t0).TotalSeconds)
        Dim px = Function(t As Date) CSng(plot.Left + (t - t0).TotalSeconds / span * plot.Width)
        ' Larger odds are drawn higher: lo maps to the plot's bottom and hi to its top.
        Dim py = Function(v As Double) CSng(plot.Bottom - (v - lo) / (hi - lo) * plot.Height)

        Using axis As New Pen(Theme.BorderColor)
            g.DrawRectangle(axis, plot)
            For i = 0 To 4
                ' Five labelled gridlines split the scale into quarters, from lo at the bottom to
                ' hi at the top.
                Dim v = lo + (hi - lo) * i / 4
                Dim y = py(v)
                g.DrawLine(axis, plot.Left, y, plot.Right, y)
                TextRenderer.DrawText(g, v.ToString("0.0"), Theme.SmallFont, New Rectangle(0, CInt(y) - 8, plot.Left - 6, 16), Theme.DimColor, TextFormatFlags.Right)
            Next
        End Using
        TextRenderer.DrawText(g, t0.ToString("HH:mm:ss"), Theme.SmallFont, New Point(plot.Left, plot.Bottom + 6), Theme.DimColor)
        TextRenderer.DrawText(g, t1.ToString("HH:mm:ss"), Theme.SmallFont, New Point(plot.Right - 56, plot.Bottom + 6), Theme.DimColor)

        For i = 0 To combos.Count - 1
            Dim color = LineColors(i Mod LineColors.Length)
            ' Snapshots without a value for this combination are skipped, so a gap is bridged by a
            ' straight line; a lone point is drawn only as a dot.
            Dim points = series.Where(Function(s) Not Double.IsNaN(ValueOf(s, combos(i)))).Select(Function(s) New PointF(px(s.FetchedAt), py(ValueOf(s, combos(i))))).ToArray()
            Using pen As New Pen(color, 2)
                If points.Length > 1 Then g.DrawLines(pen, points)
                For Each p In points
                    g.FillEllipse(pen.Brush, p.X - 2, p.Y - 2, 4, 4)
                Next
            End Using
            Dim last = ValueOf(series(series.Count - 1), combos(i))
            ' The legend stacks one entry per combination 22 px apart and shows the newest
            ' snapshot's value, or "-" when that snapshot lacks it.
            TextRenderer.DrawText(g, $"{combos(i)}  {If(Double.IsNaN(last), "-", last.ToString("0.0"))}", Theme.UiFontBold, New Point(plot.Right + 12, plot.Top + i * 22), color)
        Next
    End Sub

    Private Shared Function ValueOf(s As OddsSnapshot, combination As String) As Double
        Dim v As OddsValue
        ' A missing combination and an unavailable value both return NaN, which every caller
        ' filters out.
        If s.Values.TryGetValue(combination, v) AndAlso v.IsAvailable Then Return v.Value
        Return Double.NaN
    End Function

End Class
