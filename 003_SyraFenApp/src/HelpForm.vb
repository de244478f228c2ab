' Builds a scrollable help window out of wrapped labels stacked in one column, then adds a bottom
' bar of buttons. Three shared helpers each append a heading, a paragraph or one label per bullet
' to the given panel, and all of them wrap at the same fixed width. OpenUrl hands a web or mail
' address to the shell and shows a warning if nothing can open it.
Imports SyraFen.Core.Settings

''' <summary>ヘルプの表示。操作の流れ・禁止事項・著作権・免責をまとめる。</summary>
Friend NotInheritable Class HelpForm
    Inherits Form

    Public Sub New()
        Text = $"ヘルプ - {ProductName}"
        Theme.StyleForm(Me)
        Size = New Drawing.Size(720, 780)
        MinimumSize = New Drawing.Size(560, 480)
        StartPosition = FormStartPosition.CenterParent

        ' TopDown with WrapContents off keeps every label in a single column, and AutoScroll lets
        ' that column scroll once it is taller than the window.
        Dim body As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .Padding = New Padding(20, 14, 20, 14)}
        ' The 720-wide form minus 20 padding on each side leaves 680 of room, so 640-wide text
        ' leaves space for the vertical scrollbar. Near the 560 minimum width, the labels become
        ' wider than the panel and it scrolls sideways.
        Dim wd As Integer = 640
        ' Passing a font here overrides the helper's default heading font, so only this title is
        ' larger.
        Heading(body, $"{ProductName}　{AppUpdate.VersionText(DateTime.Now)}", wd, Theme.TitleFont)
        Para(body, "全場のオッズをリアルタイムに表示し、買い目の組み立てと、テレボートへの買い目の入力を手伝うソフトです。", wd)

        Dim teleboatSteps As String() = {"券種・方式・金額を選び、「テレボートに入力する」を押すと、テレボートに自動でログインして、投票内容確認の画面まで買い目を入力します。",
                "開いたテレボートの画面で、買い目と金額を確かめ、購入金額と投票用パスワードを入れて「投票する」を押してください。投票は、ご自身で行います（このソフトは、投票の確定はしません）。",
                "「テレボート」の画面で、ログイン情報（加入者番号・暗証番号・認証用パスワード）を保存します。このPCのこのユーザーだけが読める形で暗号化します。投票用パスワードは保存しません。",
                "設定の「テレボートでの購入」で、1回の上限金額・最大点数・締切の何秒前まで入力するか、を変えられます。"}
        Heading(body, "使い方の流れ", wd)
        Bullets(body, wd, "左の一覧でレースを選ぶと、オッズと出走表が出ます。",
                "右下のライブ映像は2画面です。「締切になったレースのライブに自動で切り替える」にチェックがあると、いちばん新しく締切になったレースを上に、その前に締切になった別の場のレースを下に映します。次のレースが締切になると、そのレースが上に入り、上にあったレースは下へ移ります。次のレースが締切になるまでは、消さずに映し続けます（音は上の画面だけ）。",
                "チェックを外すと、上下それぞれの会場を自分で選べます（「映さない」を選んだ画面は畳みます）。下の画面の「▲ 上と入れ替え」で上下を入れ替えられます。「▲ ライブを大きく」で出走表を畳むと、映像が大きくなります。",
                "オッズ表の行を右クリックして「舟券の画面に入れる」を選ぶと、その組番を「舟券を買う」の画面の買い目に入れます（Ctrl・Shift を押しながらクリックすると、何行でも選べます）。",
                "「舟券を買う」では、券種・方式・艇をボタンで選びます。各着の「全」で6艇すべてを選べます（1着①・2着「全」・3着「全」で「1-全-全」の20点）。")
        Bullets(body, wd, teleboatSteps)
        Bullets(body, wd, "「購入記録」の画面で、テレボートに入れた買い目と、テレボートの契約一覧（実際に買った分）を確かめられます。")

        Heading(body, "禁止事項", wd)
        Para(body, "次のことを禁止します。", wd)
        Bullets(body, wd, "本ソフトウェアの全部または一部を、複製・転載・再配布・販売・貸与すること（インターネット上での公開・共有を含みます）",
                "1つのライセンスを、複数のPCまたは複数の人で共用すること",
                "本ソフトウェアの解析（逆コンパイル・逆アセンブルなど）・改変・リバースエンジニアリング",
                "ライセンス認証や使用期限の仕組みを回避し、または無効にすること",
                "本ソフトウェアで表示した情報を、営利の目的で第三者に提供すること",
                "法令または公序良俗に反する目的で使用すること")

        Heading(body, "著作権", wd)
        Para(body, "本ソフトウェアおよび付属の文書の著作権その他の知的財産権は、株式会社サンプル商会に帰属します。利用者に譲渡されることはありません。", wd)

        Heading(body, "免責事項", wd)
        Bullets(body, wd, "表示するオッズ・結果などは BOAT RACE 公式サイトの情報をもとにしていますが、正確さ・速さを保証するものではありません。",
                "舟券の購入は、ご自身の判断と責任で行ってください。本ソフトウェアの利用によって生じた損害について、当社は責任を負いません。",
                "テレボートへの買い目の入力の補佐は、テレボートの規約をご確認のうえ、ご自身の責任でご利用ください。",
                "20歳未満の方は舟券を購入できません。のめり込みにご注意ください。")

        Heading(body, "お問い合わせ", wd)
        Para(body, $"販売元: 株式会社サンプル商会{Environment.NewLine}メール: support@boatsoft.example{Environment.NewLine}ホームページ: https://boatsoft.example/boat/", wd)

        ' With RightToLeft, the first control added sits at the right edge, so the close button
        ' lands rightmost and the web button ends up leftmost.
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 52, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(12, 8, 12, 8), .BackColor = Theme.PanelColor}
        Dim closeButton As New Button With {.Text = "閉じる", .AutoSize = True, .MinimumSize = New Drawing.Size(100, 34)}
        Theme.StyleButton(closeButton)
        AddHandler closeButton.Click, Sub() Close()
        Dim mailButton As New Button With {.Text = "メールで問い合わせる", .AutoSize = True, .MinimumSize = New Drawing.Size(160, 34), .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(mailButton)
        AddHandler mailButton.Click, Sub() OpenUrl("mailto:support@boatsoft.example")
        Dim webButton As New Button With {.Text = "ホームページを開く", .AutoSize = True, .MinimumSize = New Drawing.Size(160, 34), .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(webButton, Theme.AccentColor)
        AddHandler webButton.Click, Sub() OpenUrl("https://boatsoft.example/boat/")
        bar.Controls.AddRange({closeButton, mailButton, webButton})

        ' The bar is added after the fill panel, so it is docked first and the fill panel takes
        ' only the space above it instead of running underneath.
        Controls.Add(body)
        Controls.Add(bar)

        ' The scrollbar styling waits until the form is first displayed, when its controls have
        ' window handles.
        AddHandler Shown, Sub() Theme.UseDarkScrollbars(body)
    End Sub

    ''' <summary>
    ''' When no font is given, the heading font is used. A zero maximum height with AutoSize makes
    ''' the label wrap at the width and grow downward.
    ''' </summary>
    Private Shared Sub Heading(parent As Control, text As String, width As Integer, Optional font As Drawing.Font = Nothing)
        parent.Controls.Add(New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Drawing.Size(width, 0), .Font = If(font, Theme.HeadingFont), .ForeColor = Theme.AccentColor, .Margin = New Padding(0, 14, 0, 6)})
    End Sub

    Private Shared Sub Para(parent As Control, text As String, width As Integer)
        parent.Controls.Add(New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Drawing.Size(width, 0), .ForeColor = Theme.TextColor, .Margin = New Padding(0, 0, 0, 6)})
    End Sub

    ''' <summary>
    ''' Each item gets a "・" prefix and an 8-pixel left margin, which indents it under the
    ''' paragraphs; an empty list adds nothing.
    ''' </summary>
    Private Shared Sub Bullets(parent As Control, width As Integer, ParamArray items As String())
        For Each item As String In items
            parent.Controls.Add(New Label With {.Text = "・" & item, .AutoSize = True, .MaximumSize = New Drawing.Size(width, 0), .ForeColor = Theme.TextColor, .Margin = New Padding(8, 0, 0, 4)})
        Next
    End Sub

    Private Sub OpenUrl(url As String)
        Try
            ' UseShellExecute is required so that an http or mailto address opens in its
            ' registered handler instead of being started as a program.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception When TypeOf ex Is ComponentModel.Win32Exception OrElse TypeOf ex Is InvalidOperationException
            MessageBox.Show(Me, $"開けませんでした: {url}{Environment.NewLine}{ex.Message}", "ヘルプ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
