' Paints a horizontal strip of six boat cards for one race. SetData stores the race, the entry
' card and the win and place odds snapshots, then requests a repaint. OnPaint splits the width
' into six equal cards. It passes each card to DrawCard along with the racer found by RacerOf and
' that boat's win popularity rank. Only the background is drawn until a race has been set, and
' racer photos come from the replaceable PhotoProvider delegate.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports SyraFen.Core.Models

''' <summary>出走表の横一列表示（各艇カード）。</summary>
Friend NotInheritable Class RacerStrip
    Inherits Control

    ''' <summary>
    ''' Painting state. SetData replaces all four fields together, and any of them may be Nothing;
    ''' OnPaint only requires _race.
    ''' </summary>
    Private _race As RaceInfo
    Private _card As IReadOnlyList(Of RacerEntry)
    Private _win As OddsSnapshot
    Private _place As OddsSnapshot

    ''' <summary>選手写真を返すプロバイダー。該当なしは null。</summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Browsable(False)>
    Public Property PhotoProvider As Func(Of String, Image) = Function(t) Nothing

    '' 写真枠サイズ
    Private Const PhotoW As Integer = 54
    Private Const PhotoH As Integer = 76

    Private Shared ReadOnly NameFont As New Font("Yu Gothic UI", 11, FontStyle.Bold)
    Private Shared ReadOnly BadgeFont As New Font("Yu Gothic UI", 10.5F, FontStyle.Bold)
    Private Shared ReadOnly OddsFont As New Font("Consolas", 11, FontStyle.Bold)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Theme.BgColor
        Height = 132
    End Sub

    ''' <summary>
    ''' Stores the four references as given and invalidates, so the next paint reflects the new
    ''' data; this is the only way the strip's content changes.
    ''' </summary>
    Public Sub SetData(race As RaceInfo, card As IReadOnlyList(Of RacerEntry), win As OddsSnapshot, place As OddsSnapshot)
        _race = race
        _card = card
        _win = win
        _place = place
        Invalidate()
    End Sub

    Private Function RacerOf(boat As Integer) As RacerEntry
        ' Prefers the entry from the supplied card list and falls back to the race's own racer
        ' list; the result is Nothing if neither has that boat or both lists are absent.
        Return If(_card?.FirstOrDefault(Function(r) r.Boat = boat), _race?.Racers.FirstOrDefault(Function(r) r.Boat = boat))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(BackColor)
        If _race Is Nothing Then Return
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Maps each win-odds combination to its popularity rank. Without win odds the map is
        ' empty, so every boat gets rank 0 and no rank label or accent border is drawn.
        Dim pop = If(_win?.Ranked().ToDictionary(Function(r) r.Combination, Function(r) r.Popularity), New Dictionary(Of String, Integer))
        Dim gap As Integer = 6
        ' Six cards share the width minus five 6px gaps. For example, Width 960 gives (960-30)/6 =
        ' 155 per card, which is wide enough for photos, while Width 900 gives 145, which is not.
        Dim boatW = (Width - gap * 5) / 6.0F
        For boat = 1 To 6
            Dim card As New RectangleF((boat - 1) * (boatW + gap), 2, boatW, Height - 4)
            ' Win odds are keyed by the boat number as an invariant-culture string such as "3"; a
            ' boat with no rank gets 0.
            Dim p = If(pop.ContainsKey(boat.ToString(CultureInfo.InvariantCulture)), pop(boat.ToString(CultureInfo.InvariantCulture)), 0)
            DrawCard(g, boat, card, RacerOf(boat), p)
        Next
    End Sub

    Private Sub DrawCard(g As Graphics, boat As Integer, card As RectangleF, racer As RacerEntry, pop As Integer)
        Using path = Theme.RoundedRect(card, 4), bg As New SolidBrush(Theme.PanelColor),
               pen As New Pen(If(pop = 1, Theme.AccentColor, Theme.BorderColor))
            g.FillPath(bg, path)
            g.DrawPath(pen, path)
        End Using
        Dim sf = TextFormatFlags.NoPadding Or TextFormatFlags.Top Or TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine
        Dim x As Integer = CInt(card.X), y As Integer = CInt(card.Y), cw As Integer = CInt(card.Width)
        '' 幅が十分ある場合、左上に選手写真を配置
        Dim showPhoto = cw >= 150
        Dim nameX As Integer = x + 8
        If showPhoto Then
            Dim photoRect As New Rectangle(x + 6, y + 6, PhotoW, PhotoH)
            Dim img As Image = If(racer Is Nothing, Nothing, PhotoProvider.Invoke(racer.Toban))
            If img IsNot Nothing Then
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(img, photoRect)
            Else
                ' 写真未取得（もしくは実体のない選手カードのとき）に、枠・色付きのブロックを表示
                Using backing As New SolidBrush(Theme.Blend(Theme.PanelColor, Theme.BoatBack(boat), 0.18))
                    g.FillRectangle(backing, photoRect)
                End Using
            End If
            Using pen As New Pen(Theme.BoatBack(boat), 2)
                g.DrawRectangle(pen, photoRect)
            End Using
            Theme.DrawBoatChip(g, boat, New RectangleF(x + 3, y + 3, 22, 22), Theme.UiFontBold)
            ' Name column starts after the 6px inset, the 54px photo and an 8px gap.
            nameX = x + 6 + PhotoW + 8
        Else
            Theme.DrawBoatChip(g, boat, New RectangleF(x + 6, y + 6, 24, 24), Theme.UiFontBold)
            nameX = x + 36
        End If
        ' Width runs from the name start to 6px before the card's right edge; the rank label below
        ' reuses it.
        Dim nameW As Integer = x + cw - 6 - nameX
        TextRenderer.DrawText(g, If(racer?.Name, ""), NameFont, New Rectangle(nameX, y + 5, nameW, 22), Theme.TextColor, sf)

        '' 級別・人気
        Dim cls = If(racer?.RacerClass, "")
        Dim classBadge = New Rectangle(nameX, y + 29, 34, 21)
        If cls <> "" Then
            Using path = Theme.RoundedRect(classBadge, 3), bg As New SolidBrush(ClassColor(cls))
                g.FillPath(bg, path)
            End Using
            TextRenderer.DrawText(g, cls, BadgeFont, classBadge, Theme.BgColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        End If
        If pop > 0 Then
            ' The rank label sits 6px right of the class badge. The label shows even when the
            ' badge is not drawn, so it keeps a fixed position.
            TextRenderer.DrawText(g, $"{pop}人気", Theme.UiFontBold, New Rectangle(classBadge.Right + 6, classBadge.Y, nameW - classBadge.Width - 6, classBadge.Height), If(pop = 1, Theme.AccentColor, Theme.DimColor), sf Or TextFormatFlags.VerticalCenter)
        End If

        '' 個別選手の情報
        Dim infoF = Theme.SmallFont
        ' A Nothing racer makes this condition Nothing, which counts as false, so empty slots skip
        ' the detail lines.
        If racer?.HasDetails Then
            Dim infoX As Integer = If(showPhoto, nameX, x + 8)
            Dim infoW As Integer = If(showPhoto, nameW, cw - 14)
            ' Builds the profile line from branch, age and weight, dropping parts that are empty.
            ' Age 0 and NaN weight are omitted, so a racer with only a branch shows just that
            ' word.
            Dim profile = String.Join(" ", {racer.Branch, If(racer.Age > 0, $"{racer.Age}歳", ""), If(Double.IsNaN(racer.WeightKg), "", Fmt(racer.WeightKg, "0.0", "kg"))}.Where(Function(s) s <> ""))
            TextRenderer.DrawText(g, profile, infoF, New Rectangle(infoX, y + 54, infoW, 16), Theme.DimColor, sf)
            TextRenderer.DrawText(g, $"全国{Fmt(racer.NationalWinRate, "0.00")} 当地{Fmt(racer.LocalWinRate, "0.00")}", infoF, New Rectangle(infoX, y + 70, infoW, 16), Theme.TextColor, sf)
            Dim fy = y + If(showPhoto, 86, 88)
            Dim flt = $"F{racer.FCount} L{racer.LCount}"
            ' The F/L text is measured so the ST and rate line can start 4px after it, whatever
            ' its width.
            Dim fw = TextRenderer.MeasureText(g, flt, infoF, Nothing, TextFormatFlags.NoPadding).Width
            If Not showPhoto Then fy = y + 88
            ' The counts turn red when either the F or the L count is above zero.
            TextRenderer.DrawText(g, flt, infoF, New Rectangle(x + 8, fy, fw + 2, 16), If(racer.FCount > 0 OrElse racer.LCount > 0, Theme.RedColor, Theme.DimColor), sf)
            Dim rates = $"ST{FmtSt(racer.AvgSt)} モ{Fmt(racer.Motor2Rate, "0", "%")} ボ{Fmt(racer.Boat2Rate, "0", "%")}"
            TextRenderer.DrawText(g, rates, infoF,
                                  New Rectangle(x + 8 + fw + 4, fy, cw - fw - 18, 16), Theme.DimColor, sf)
        End If

        '' オッズ
        Dim key = boat.ToString(CultureInfo.InvariantCulture)
        Dim winText = "単 -"
        ' Win text falls back to "単 -" when the snapshot, the key or an available value is
        ' missing, while the place text below falls back to an empty string.
        If _win IsNot Nothing AndAlso _win.Values.ContainsKey(key) AndAlso _win.Values(key).IsAvailable Then winText = $"単 {_win.Values(key)}"
        Dim placeText As String = ""
        If _place IsNot Nothing AndAlso _place.Values.ContainsKey(key) AndAlso _place.Values(key).IsAvailable Then placeText = $"複 {_place.Values(key)}"
        ' Both odds strings share one rectangle near the card bottom: win is drawn left-aligned
        ' and place right-aligned.
        Dim oddsRect As New Rectangle(x + 8, CInt(card.Bottom) - 23, cw - 14, 19)
        TextRenderer.DrawText(g, winText, OddsFont, oddsRect, If(pop = 1, Theme.AccentColor, Theme.TextColor), sf Or TextFormatFlags.VerticalCenter)
        TextRenderer.DrawText(g, placeText, infoF, oddsRect, Theme.DimColor, sf Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
    End Sub

    ''' <summary>級別ごとの色</summary>
    Private Shared Function ClassColor(cls As String) As Color
        Select Case cls
            Case "A1" : Return Theme.RedColor
            Case "A2" : Return Theme.AmberColor
            Case "B1" : Return Theme.BlueColor
            Case Else : Return Theme.DimColor
        End Select
    End Function

    ''' <summary>
    ''' NaN marks a missing figure and becomes "-". Otherwise the value is formatted with the
    ''' invariant culture and the suffix is appended, so 38.46 with "0" and "%" gives "38%".
    ''' </summary>
    Private Shared Function Fmt(v As Double, format As String, Optional suffix As String = "") As String
        Return If(Double.IsNaN(v), "-", v.ToString(format, CultureInfo.InvariantCulture) & suffix)
    End Function

    ''' <summary>平均スタートタイミングを「.xx」形式で</summary>
    Private Shared Function FmtSt(v As Double) As String
        ' The ".00" format drops the leading zero, so 0.15 becomes ".15".
        Return If(Double.IsNaN(v), "-", v.ToString(".00", CultureInfo.InvariantCulture))
    End Function

End Class
