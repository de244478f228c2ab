Imports System.Drawing.Drawing2D
Imports System.Reflection

''' <summary>画面全体の暗い配色・文字・部品の見た目をそろえる。</summary>
Friend Module Theme

    Public ReadOnly BgColor As Color = ColorTranslator.FromHtml("#14181B")
    Public ReadOnly PanelColor As Color = ColorTranslator.FromHtml("#1C2125")
    Public ReadOnly RaisedColor As Color = ColorTranslator.FromHtml("#262C31")
    Public ReadOnly BorderColor As Color = ColorTranslator.FromHtml("#343B41")
    Public ReadOnly TextColor As Color = ColorTranslator.FromHtml("#E6E9EB")
    Public ReadOnly DimColor As Color = ColorTranslator.FromHtml("#9AA3A9")
    Public ReadOnly FaintColor As Color = ColorTranslator.FromHtml("#5F676D")
    Public ReadOnly AccentColor As Color = ColorTranslator.FromHtml("#4FD1A5")
    Public ReadOnly AmberColor As Color = ColorTranslator.FromHtml("#F2B84B")
    Public ReadOnly RedColor As Color = ColorTranslator.FromHtml("#F06A6A")
    Public ReadOnly BlueColor As Color = ColorTranslator.FromHtml("#5AA9F0")

    ''' <summary>
    ''' One family for all proportional UI fonts; the monospaced ones use Consolas so digits line
    ''' up.
    ''' </summary>
    Private Const FontName As String = "Yu Gothic UI"
    Public ReadOnly UiFont As New Font(FontName, 9.75F)
    Public ReadOnly UiFontBold As New Font(FontName, 9.75F, FontStyle.Bold)
    Public ReadOnly SmallFont As New Font(FontName, 8.5F)
    Public ReadOnly TitleFont As New Font(FontName, 15.0F, FontStyle.Bold)
    Public ReadOnly HeadingFont As New Font(FontName, 12.0F, FontStyle.Bold)
    Public ReadOnly CountdownFont As New Font("Consolas", 16.0F, FontStyle.Bold)
    Public ReadOnly MonoFont As New Font("Consolas", 9.75F)
    Public ReadOnly MonoFontBold As New Font("Consolas", 9.75F, FontStyle.Bold)

    ' 艇番の色（1 白・2 黒・3 赤・4 青・5 黄・6 緑）。
    Private ReadOnly BoatColors As Color() = {Color.Gray, Color.White, Color.Black, ColorTranslator.FromHtml("#E53935"),
        ColorTranslator.FromHtml("#1E63D6"), ColorTranslator.FromHtml("#F5D22E"), ColorTranslator.FromHtml("#2E9E4F")}

    Public Sub StyleForm(form As Form)
        form.BackColor = BgColor
        form.ForeColor = TextColor
        form.Font = UiFont
    End Sub

    ''' <summary>平らなボタン。accent を渡すとその色の縁と文字にする。</summary>
    Public Sub StyleButton(b As Button, Optional accent As Color? = Nothing)
        b.FlatStyle = FlatStyle.Flat
        b.BackColor = RaisedColor
        ' If(accent, X) takes accent's value when set and X otherwise, so the one optional
        ' parameter drives both text and border color.
        b.ForeColor = If(accent, TextColor)
        b.FlatAppearance.BorderColor = If(accent, BorderColor)
        ' Hovering mixes 12% of the accent, or of the text color, into the raised background.
        b.FlatAppearance.MouseOverBackColor = Blend(RaisedColor, If(accent, TextColor), 0.12)
        b.Cursor = Cursors.Hand
        b.UseVisualStyleBackColor = False
    End Sub

    Public Sub StyleTextBox(tb As TextBox)
        tb.BackColor = RaisedColor
        tb.ForeColor = TextColor
        tb.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Public Sub StyleGrid(grid As DataGridView)
        grid.BackgroundColor = BgColor
        grid.GridColor = BorderColor
        grid.BorderStyle = BorderStyle.None
        grid.EnableHeadersVisualStyles = False
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        grid.ColumnHeadersDefaultCellStyle.BackColor = PanelColor
        grid.ColumnHeadersDefaultCellStyle.ForeColor = DimColor
        grid.ColumnHeadersDefaultCellStyle.Font = SmallFont
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        grid.DefaultCellStyle.BackColor = BgColor
        grid.DefaultCellStyle.ForeColor = TextColor
        grid.DefaultCellStyle.SelectionBackColor = RaisedColor
        grid.DefaultCellStyle.SelectionForeColor = AccentColor
        grid.DefaultCellStyle.Font = UiFont
        ' Grids get the same reflection-based double buffering as forms.
        EnableDoubleBuffer(grid)
    End Sub

    ''' <summary>
    ''' 暗いスクロールバーは Windows のテーマ API でしか切り替えられないため、ここでは何もしない
    ''' （標準のスクロールバーのまま）。
    ''' </summary>
    Public Sub UseDarkScrollbars(c As Control)
    End Sub

    ''' <summary>ちらつきを抑える（Control.DoubleBuffered は Protected なので反射で立てる）。</summary>
    Public Sub EnableDoubleBuffer(c As Control)
        ' DoubleBuffered is protected on Control, so it is set through reflection with NonPublic
        ' instance binding; looking it up on Control itself makes this work for any derived
        ' control.
        GetType(Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(c, True, Nothing)
    End Sub

    Public Function CreateMenu() As ContextMenuStrip
        ' No image margin, so item text starts at the left edge.
        Return New ContextMenuStrip With {.BackColor = PanelColor, .ForeColor = TextColor, .Font = UiFont, .ShowImageMargin = False}
    End Function

    ''' <summary>メニューに 1 項目足す。onClick が Nothing なら説明だけの行。hint は右に薄く添える。</summary>
    Public Function AddMenuItem(menu As ContextMenuStrip, text As String, onClick As Action, hint As String, enabled As Boolean) As ToolStripMenuItem
        ' Disabled items are also dimmed in color; hint goes into ShortcutKeyDisplayString, which
        ' the menu draws right-aligned.
        Dim item As New ToolStripMenuItem(text) With {.Enabled = enabled, .ForeColor = If(enabled, TextColor, DimColor), .ShortcutKeyDisplayString = hint}
        ' Without onClick the item is still added, but clicking it does nothing.
        If onClick IsNot Nothing Then AddHandler item.Click, Sub() onClick()
        menu.Items.Add(item)
        Return item
    End Function

    ''' <summary>会場ごとに決まった色味（24 場を色相環に並べる）。</summary>
    Public Function VenueColor(jcd As Integer) As Color
        ' Each venue code moves 7 steps of 15° around the wheel; as 7 and 24 share no factor,
        ' codes 1 to 24 get 24 different hues. E.g. jcd 1 → 105°, jcd 4 → (28 mod 24) × 15 = 60°.
        Dim hue = ((jcd * 7) Mod 24) * 15.0
        Return FromHsv(hue, 0.55, 0.9)
    End Function

    Private Function FromHsv(hue As Double, sat As Double, value As Double) As Color
        ' Sector i (0–5) picks which channel is highest and f is the position inside that 60°
        ' sector; Mod 6 folds 360° back to sector 0.
        Dim i = CInt(Math.Floor(hue / 60)) Mod 6
        Dim f = hue / 60 - Math.Floor(hue / 60)
        ' v is the strongest channel, p the weakest, q falls and t rises across the sector.
        Dim v = CInt(value * 255), p = CInt(value * (1 - sat) * 255), q = CInt(value * (1 - f * sat) * 255), t = CInt(value * (1 - (1 - f) * sat) * 255)
        ' e.g. hue 105 gives i = 1 and f = 0.75, returning (q, v, p): green highest, red a little
        ' above blue.
        Select Case i
            Case 0 : Return Color.FromArgb(v, t, p)
            Case 1 : Return Color.FromArgb(q, v, p)
            Case 2 : Return Color.FromArgb(p, v, t)
            Case 3 : Return Color.FromArgb(p, q, v)
            Case 4 : Return Color.FromArgb(t, p, v)
            Case Else : Return Color.FromArgb(v, p, q)
        End Select
    End Function

    ''' <summary>a と b を t（0..1）の割合で混ぜる。</summary>
    Public Function Blend(a As Color, b As Color, t As Double) As Color
        ' t is clamped, so ratios outside 0..1 return a or b exactly.
        t = Math.Max(0, Math.Min(1, t))
        ' Differences are taken as Integer so they may be negative; e.g. red 100 toward 200 at t =
        ' 0.12 gives 112. No alpha is passed, so the result is opaque.
        Return Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * t), CInt(a.G + (CInt(b.G) - a.G) * t), CInt(a.B + (CInt(b.B) - a.B) * t))
    End Function

    Public Function BoatBack(boat As Integer) As Color
        ' Index 0 of BoatColors is the gray fallback for numbers outside 1 to 6.
        Return If(boat >= 1 AndAlso boat <= 6, BoatColors(boat), BoatColors(0))
    End Function

    Public Function BoatFore(boat As Integer) As Color
        ' Boats 1 and 5 get black numbers; all others, including out-of-range numbers, get white.
        Return If(boat = 1 OrElse boat = 5, Color.Black, Color.White)
    End Function

    ''' <summary>艇番の色の四角に番号を描く。</summary>
    Public Sub DrawBoatChip(g As Graphics, boat As Integer, rect As RectangleF, font As Font)
        Using path = RoundedRect(rect, 3), brush As New SolidBrush(BoatBack(boat)), pen As New Pen(BorderColor)
            g.FillPath(brush, path)
            ' Only boat 2 gets the border line, since its chip is black on the dark background.
            If boat = 2 Then g.DrawPath(pen, path)
        End Using
        TextRenderer.DrawText(g, boat.ToString(), font, Rectangle.Round(rect), BoatFore(boat),
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
    End Sub

    ''' <summary>組番（"1-2-3" や "1=2"）を艇番の色の四角と区切りで描く。数字でない部分はそのまま文字で描く。</summary>
    Public Sub DrawCombination(g As Graphics, combination As String, bounds As Rectangle, font As Font)
        ' Chip size is the cell height minus 6, held between 8 and 22; a 26 px grid row gives 20
        ' px chips.
        Dim size = Math.Max(8, Math.Min(22, bounds.Height - 6))
        Dim x As Single = bounds.X + 4
        Dim y As Single = bounds.Y + (bounds.Height - size) / 2.0F
        ' Nothing is drawn as an empty string, so nothing is painted.
        For Each ch In If(combination, "")
            ' Only the digits 1–6 become chips, each advancing x by size + 2; "1-2-3" draws three
            ' chips with dim dashes between them.
            If ch >= "1"c AndAlso ch <= "6"c Then
                DrawBoatChip(g, AscW(ch) - AscW("0"c), New RectangleF(x, y, size, size), font)
                x += size + 2
            Else
                ' The measured width is reduced by 4 px, so separators take less room than their
                ' measured text.
                Dim w = TextRenderer.MeasureText(ch.ToString(), font).Width - 4
                TextRenderer.DrawText(g, ch.ToString(), font, New Rectangle(CInt(x), bounds.Y, w, bounds.Height), DimColor,
                                      TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                x += w + 2
            End If
        Next
    End Sub

    Public Function RoundedRect(rect As RectangleF, radius As Single) As GraphicsPath
        Return RoundShape.RoundedPath(rect, radius)
    End Function

    ''' <summary>締切までの残り（締切後は「締切」）。</summary>
    Public Function FormatRemaining(span As TimeSpan) As String
        ' Zero or a negative span returns "締切".
        If span <= TimeSpan.Zero Then Return "締切"
        ' e.g. 1 h 5 min 30 s gives "あと 1時間05分"; 4 min 7 s gives "あと 4:07". Under one hour,
        ' Minutes covers the whole remainder.
        If span.TotalHours >= 1 Then Return $"あと {CInt(Math.Floor(span.TotalHours))}時間{span.Minutes:00}分"
        Return $"あと {span.Minutes}:{span.Seconds:00}"
    End Function

    ''' <summary>残りが少ないほど目立つ色（1 分以内は赤、5 分以内は琥珀）。</summary>
    Public Function RemainingColor(span As TimeSpan) As Color
        ' Boundaries are inclusive: exactly 60 s is red and exactly 300 s amber.
        If span.TotalSeconds <= 60 Then Return RedColor
        If span.TotalSeconds <= 300 Then Return AmberColor
        Return TextColor
    End Function

End Module

''' <summary>角の丸い四角の輪郭。</summary>
Friend Module RoundShape

    Public Function RoundedPath(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The corner diameter is capped by the shorter side, so a large radius on a 10×6 rectangle
        ' gives fully rounded 6 px ends.
        Dim d = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))
        ' A zero or negative diameter, from a zero radius or an empty rectangle, falls back to a
        ' plain rectangle.
        If d <= 0 Then
            path.AddRectangle(rect)
            Return path
        End If
        ' Arcs run clockwise from the top-left corner; CloseFigure joins the last arc back to the
        ' first.
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

End Module
