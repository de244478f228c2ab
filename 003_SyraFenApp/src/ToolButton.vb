''' <summary>ツールバーのボタンの種類（色の強さ）。</summary>
Friend Enum ToolButtonKind
    ''' <summary>主な操作（アクセント色で塗る）。</summary>
    Primary
    ''' <summary>画面を開く操作（縁取り）。</summary>
    View
    ''' <summary>管理の操作（控えめ）。</summary>
    Quiet
End Enum

''' <summary>ヘッダーのツールバーに並ぶ小ボタン。</summary>
Friend NotInheritable Class ToolButton
    Inherits Button

    ''' <summary>
    ''' Set only in the constructor, and the colours and font below are chosen from it there, so the
    ''' look never follows a later change of kind.
    ''' </summary>
    Public ReadOnly Property Kind As ToolButtonKind

    Public Sub New(kind As ToolButtonKind, caption As String)
        Me.Kind = kind
        Text = caption
        AutoSize = True
        ' The button sizes itself to its caption, growing and shrinking with it.
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' A width of 0 sets no width floor; the height never drops below 30.
        MinimumSize = New Size(0, 30)
        Padding = New Padding(6, 0, 6, 0)
        Font = If(kind = ToolButtonKind.Quiet, Theme.SmallFont, Theme.UiFontBold)
        Select Case kind
            Case ToolButtonKind.Primary
                ' The button is styled first, so the colour assignments after it are the ones that
                ' remain.
                Theme.StyleButton(Me, Theme.AccentColor)
                BackColor = Theme.AccentColor
                ForeColor = Theme.BgColor
                ' The hover colour is the accent colour blended with white at 0.2.
                FlatAppearance.MouseOverBackColor = Theme.Blend(Theme.AccentColor, Color.White, 0.2)
            Case ToolButtonKind.View
                ' The back colour is left as the styling call sets it; only the text colour
                ' changes.
                Theme.StyleButton(Me, Theme.AccentColor)
                ForeColor = Theme.TextColor
            ' This branch covers Quiet and any other value of the enum.
            Case Else
                Theme.StyleButton(Me)
                BackColor = Theme.PanelColor
                ForeColor = Theme.DimColor
        End Select
    End Sub

End Class
