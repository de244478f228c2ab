' Draws the footer's rounded status pill. On the left is a running or stopped badge, and on the
' right is a captioned balance value. SetRunning and SetBalance repaint only when their value
' changes. OnPaint records where the badge ends in _badgeRight. The mouse-move and click handlers
' use that boundary to turn the cursor into a hand and to raise BalanceClicked only over the
' balance area.
Imports System.Drawing.Drawing2D

''' <summary>フッターの監視状態チップ（[●監視中] 購入可能額）。
''' 角丸で内側のラベルバッジと値を1つのピルにまとめて描く自前コントロール。</summary>
Friend NotInheritable Class StatusPill
    Inherits Control

    Private Shared ReadOnly ValueFont As New Font("Consolas", 10.5F)
    Private Shared ReadOnly PillColor As Color = ColorTranslator.FromHtml("#1B1F22")
    Private Shared ReadOnly RunningColor As Color = ColorTranslator.FromHtml("#2FC183")
    Private Shared ReadOnly RunningText As Color = ColorTranslator.FromHtml("#08140F")
    Private Shared ReadOnly StoppedColor As Color = ColorTranslator.FromHtml("#262C30")
    Private Shared ReadOnly CaptionColor As Color = ColorTranslator.FromHtml("#8B9297")

    Private _running As Boolean
    ''' <summary>
    ''' Shown until SetBalance is first called.
    ''' </summary>
    Private _balance As String = "未取得"
    Private _balanceColor As Color = Theme.DimColor
    ''' <summary>
    ''' Hit-test boundary for the balance area. This starting value applies only until the first
    ''' paint replaces it with the measured badge edge.
    ''' </summary>
    Private _badgeRight As Integer = 90

    ''' <summary>購入可能額の表示部がクリックされた</summary>
    Public Event BalanceClicked As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Size = New Size(252, 34)
        Margin = Padding.Empty
    End Sub

    Public Sub SetRunning(running As Boolean)
        If _running <> running Then
            _running = running
            Invalidate()
        End If
    End Sub

    Public Sub SetBalance(text As String, color As Color)
        If _balance <> text OrElse _balanceColor <> color Then
            _balance = text
            _balanceColor = color
            Invalidate()
        End If
    End Sub

    ''' <summary>購入可能額の表示部ではカーソルを手の形にする</summary>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim cur = If(e.X >= _badgeRight, Cursors.Hand, Cursors.Default)
        ' Assigns the cursor only when it differs, so moving the mouse within one region does not
        ' keep resetting it.
        If Cursor <> cur Then Cursor = cur
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left AndAlso e.X >= _badgeRight Then RaiseEvent BalanceClicked(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clears with the parent's background so the corners outside the rounded pill blend into
        ' the surrounding panel.
        g.Clear(If(Parent Is Nothing, Theme.PanelColor, Parent.BackColor))
        g.SmoothingMode = SmoothingMode.AntiAlias
        '' ピル全体
        Using path = RoundShape.RoundedPath(New RectangleF(0.5F, 0.5F, Width - 1, Height - 1), 6),
              brush As New SolidBrush(PillColor)
            g.FillPath(brush, path)
        End Using

        Dim sf = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter
        '' 稼働状態のラベルバッジ
        Dim run = If(_running, "●  監視中", "停止")
        ' The badge is sized to its measured text plus 22px of padding, so its width differs
        ' between the running and stopped labels.
        Dim rw As Integer = TextRenderer.MeasureText(run, Theme.UiFontBold, New Size(Integer.MaxValue, Integer.MaxValue), sf).Width + 22
        Dim badge As New RectangleF(4, 4, rw, Height - 8)
        Using path = RoundShape.RoundedPath(badge, 4), brush As New SolidBrush(If(_running, RunningColor, StoppedColor))
            g.FillPath(brush, path)
        End Using
        TextRenderer.DrawText(g, run, Theme.UiFontBold, Rectangle.Round(badge),
                              If(_running, RunningText, Theme.DimColor), sf Or TextFormatFlags.HorizontalCenter)
        ' The clickable balance zone begins 4px past the badge, and the caption starts 10px past
        ' it.
        _badgeRight = CInt(badge.Right) + 4

        '' 購入可能額（ラベル + 値）
        Dim vx As Integer = CInt(badge.Right) + 10
        Dim cap = "購入可能額"
        Dim cw As Integer = TextRenderer.MeasureText(cap, Theme.SmallFont, New Size(Integer.MaxValue, Integer.MaxValue), sf).Width
        TextRenderer.DrawText(g, cap, Theme.SmallFont, New Rectangle(vx, 0, cw + 2, Height), CaptionColor, sf)
        vx += cw + 6
        ' The value gets the remaining width, with a minimum of 10px so the rectangle stays
        ' positive when the control is narrow.
        TextRenderer.DrawText(g, _balance, ValueFont, New Rectangle(vx, 0, Math.Max(10, Width - vx - 4), Height), _balanceColor, sf)
    End Sub
End Class
