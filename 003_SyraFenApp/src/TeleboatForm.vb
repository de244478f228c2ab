' Builds a window where the user enters, saves and deletes Teleboat login details, and where a
' shared TeleboatBrowser can be told to log in automatically, wait for a manual login, or close.
' The constructor lays out a two-column table of headings, notes, fields and button rows, then
' loads any stored credentials and shows the browser state. Every button click goes through
' RunGuardedAsync, which reports exceptions in a message box and then refreshes the status label.
' Credentials are handed to the browser through UseCredentialsForRedaction on load, on save and
' before a manual login.
Imports SyraFen.Teleboat

''' <summary>テレボート接続設定（ログイン情報の保存と、使用するブラウザの操作）。</summary>
Friend NotInheritable Class TeleboatForm
    Inherits Form

    ''' <summary>
    ''' The browser is supplied by the caller, and this form never disposes it; it only opens it,
    ''' logs in or closes it, and checks IsBusy first.
    ''' </summary>
    Private ReadOnly _browser As TeleboatBrowser
    Private ReadOnly _memberNo As New TextBox()
    Private ReadOnly _pin As New TextBox()
    Private ReadOnly _authPassword As New TextBox()
    Private ReadOnly _votePassword As New TextBox()
    Private ReadOnly _status As New Label()
    ''' <summary>
    ''' Only the three browser buttons are collected here, so RunGuardedAsync never disables Save
    ''' and Delete.
    ''' </summary>
    Private ReadOnly _actionButtons As New List(Of Button)
    ''' <summary>Set with a failure message, so the next UpdateStatus leaves it in place.</summary>
    Private _keepStatusOnce As Boolean

    Public Sub New(browser As TeleboatBrowser)
        _browser = browser
        Text = "テレボート接続"
        Theme.StyleForm(Me)
        Size = New Size(620, 580)
        ' This copies the starting 620x580 size, so the window can grow but never shrink below it.
        MinimumSize = Size
        StartPosition = FormStartPosition.CenterParent

        Dim outer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(16)
        }
        outer.AutoScroll = True
        ' Column 0 is a fixed 150 pixels for captions, and column 1 takes the remaining width for
        ' boxes and button rows.
        outer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        outer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        AddSection(outer, "ログイン情報（このPCのこのユーザーだけが読める形で暗号化して保存）")
        AddField(outer, "加入者番号", _memberNo, secret:=False)
        AddField(outer, "暗証番号", _pin, secret:=True)
        AddField(outer, "認証用パスワード", _authPassword, secret:=True)
        AddNote(outer, "「舟券を買う」の「テレボートに入力する」で、投票内容確認の画面まで買い目を入力します。" &
            "購入金額と投票用パスワードは、開いたテレボートの画面でご自身で入れてください（投票用パスワードは保存しません）。")
        ' The returned buttons are discarded, which keeps Save and Delete out of _actionButtons.
        AddButtonRow(outer,
            ("保存", Sync(AddressOf SaveCredentials)),
            ("削除", Sync(AddressOf DeleteCredentials)))

        AddSection(outer, "ブラウザ")
        AddNote(outer, "ログイン画面には reCAPTCHA（画面に出ないボット判定）があります。" &
            "自動入力でログインできないときは、開いたブラウザで手動でログインしてください。" &
            "投票・購入可能額の確認・契約一覧の取得は、そのつど自動でログインします" &
            "（この画面で開いたブラウザも、それらの操作が始まると閉じられます）。")
        ' CType gives each AddressOf the Func(Of Task) delegate type that the tuple parameter
        ' expects.
        Dim rowButtons = AddButtonRow(outer,
            ("自動入力でログイン", CType(AddressOf LoginAutoAsync, Func(Of Task))),
            ("手動でログイン", CType(AddressOf LoginManualAsync, Func(Of Task))),
            ("ブラウザを閉じる", CType(AddressOf CloseBrowserAsync, Func(Of Task))))
        _actionButtons.AddRange(rowButtons)

        _status.AutoSize = False
        _status.Dock = DockStyle.Bottom
        _status.Height = 48
        _status.Padding = New Padding(16, 6, 16, 6)
        _status.ForeColor = Theme.DimColor
        _status.BackColor = Theme.PanelColor
        ' Docking runs from the last-added control back to the first, so _status takes its bottom
        ' strip first and outer fills what is left.
        Controls.Add(outer)
        Controls.Add(_status)

        ' A read failure sets the status text and _keepStatusOnce, so the UpdateStatus call just
        ' after it leaves that message visible.
        LoadCredentials()
        UpdateStatus()
    End Sub

    Private Shared Sub AddSection(layout As TableLayoutPanel, title As String)
        Dim label As New Label() With {
            .Text = title,
            .AutoSize = True,
            .Font = Theme.UiFontBold,
            .ForeColor = Theme.AccentColor,
            .Margin = New Padding(0, 14, 0, 6)
        }
        layout.Controls.Add(label)
        ' Spanning both columns makes the heading fill its whole row, so the next control starts a
        ' new row at column 0.
        layout.SetColumnSpan(label, 2)
    End Sub

    Private Shared Sub AddNote(layout As TableLayoutPanel, text As String)
        Dim label As New Label() With {
            .Text = text,
            .AutoSize = True,
            .MaximumSize = New Size(540, 0),
            .ForeColor = Theme.DimColor,
            .Font = Theme.SmallFont,
            .Margin = New Padding(0, 0, 0, 6)
        }
        layout.Controls.Add(label)
        layout.SetColumnSpan(label, 2)
    End Sub

    ''' <summary>
    ''' Each field fills exactly one row: the caption goes in column 0 and the box in column 1.
    ''' </summary>
    Private Shared Sub AddField(layout As TableLayoutPanel, label As String, box As TextBox, secret As Boolean)
        layout.Controls.Add(New Label() With {
            .Text = label,
            .AutoSize = True,
            .ForeColor = Theme.TextColor,
            .Margin = New Padding(0, 6, 0, 0)
        })
        Theme.StyleTextBox(box)
        box.Width = 220
        box.UseSystemPasswordChar = secret
        layout.Controls.Add(box)
    End Sub

    Private Function AddButtonRow(layout As TableLayoutPanel, ParamArray buttons() As (text As String, handler As Func(Of Task))) As List(Of Button)
        Dim panel As New FlowLayoutPanel() With {
            .AutoSize = True,
            .WrapContents = True,
            .Margin = New Padding(0, 4, 0, 4)
        }
        Dim created As New List(Of Button)
        For Each definition In buttons
            Dim button As New Button() With {
                .Text = definition.text,
                .AutoSize = True,
                .MinimumSize = New Size(120, 30),
                .Margin = New Padding(0, 0, 8, 0)
            }
            Theme.StyleButton(button)
            Dim handler = definition.handler
            ' The Click handler has to be an Async Sub, so exceptions from the handler are caught
            ' inside RunGuardedAsync instead of escaping the event.
            AddHandler button.Click, Async Sub(s, e) Await RunGuardedAsync(handler)
            panel.Controls.Add(button)
            created.Add(button)
        Next
        ' This empty label fills column 0, so the button panel lands in column 1 under the text
        ' boxes.
        layout.Controls.Add(New Label() With {.AutoSize = True})
        layout.Controls.Add(panel)
        Return created
    End Function

    ''' <summary>同期の処理を、非同期処理の形に包む。</summary>
    Private Shared Function Sync(action As Action) As Func(Of Task)
        ' The action runs synchronously before the completed task is returned, so its exceptions
        ' are thrown by the delegate call itself, which is still inside RunGuardedAsync's Try.
        Return Function()
                   action()
                   Return Task.CompletedTask
               End Function
    End Function

    ''' <summary>
    ''' Trimming keeps stray spaces out of the store and the login. VotePassword is always empty, so
    ''' it is never saved from here.
    ''' </summary>
    Private Function CurrentCredentials() As TeleboatCredentials
        Return New TeleboatCredentials() With {
            .MemberNo = _memberNo.Text.Trim(),
            .Pin = _pin.Text.Trim(),
            .AuthPassword = _authPassword.Text.Trim(),
            .VotePassword = ""
        }
    End Function

    ''' <summary>
    ''' When the store returns Nothing, the boxes stay empty. Only cryptographic and IO errors are
    ''' caught; any other exception leaves the constructor.
    ''' </summary>
    Private Sub LoadCredentials()
        Try
            Dim credentials = CredentialStore.Load()
            If credentials Is Nothing Then
                Return
            End If
            _memberNo.Text = credentials.MemberNo
            _pin.Text = credentials.Pin
            _authPassword.Text = credentials.AuthPassword
            _votePassword.Text = credentials.VotePassword
            _browser.UseCredentialsForRedaction(credentials)
        Catch ex As Exception When TypeOf ex Is System.Security.Cryptography.CryptographicException OrElse TypeOf ex Is System.IO.IOException
            _status.Text = "保存済みのログイン情報を読めませんでした（別の Windows ユーザーで保存した可能性があります）。入力し直してください。"
            _keepStatusOnce = True
        End Try
    End Sub

    Private Sub SaveCredentials()
        Dim credentials = CurrentCredentials()
        ' Save is refused unless IsComplete passes; LoginAutoAsync applies the same check.
        If Not credentials.IsComplete Then
            MessageBox.Show(Me, "加入者番号・暗証番号・認証用パスワードを入力してください。", "テレボート",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        CredentialStore.Save(credentials)
        _browser.UseCredentialsForRedaction(credentials)
        MessageBox.Show(Me, "暗号化して保存しました。" &
                        "「舟券を買う」の「テレボートに入力する」で、投票内容確認の画面まで買い目を入力します。",
                        "テレボート", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub DeleteCredentials()
        If MessageBox.Show(Me, "保存したログイン情報を削除しますか？", "テレボート",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        CredentialStore.Delete()
        ' All four boxes are cleared after the stored copy is deleted, including the vote password
        ' box.
        For Each box In {_memberNo, _pin, _authPassword, _votePassword}
            box.Clear()
        Next
    End Sub

    ''' <summary>自動操作がブラウザを使っている最中なら案内を出して、True を返す。</summary>
    Private Function NoticeIfBusy() As Boolean
        ' Only the browser actions make this check, because Save and Delete never touch the
        ' browser.
        If Not _browser.IsBusy Then
            Return False
        End If
        MessageBox.Show(Me, "アプリが自動でテレボートを操作しています（購入可能額の確認・購入など）。" &
                        Environment.NewLine & "終わってから、もう一度押してください。",
                        "テレボート", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return True
    End Function

    Private Sub UpdateStatus()
        ' A failure message (LoginAutoAsync, LoadCredentials) sets this flag. Returning here once
        ' keeps it visible after the UpdateStatus that follows it (RunGuardedAsync's Finally
        ' block, or the constructor); the next one shows the browser state again.
        If _keepStatusOnce Then
            _keepStatusOnce = False
            Return
        End If
        ' IsLoggedIn is checked before IsOpen, so a browser that is open and logged in reports the
        ' logged-in message.
        If _browser.IsLoggedIn Then
            _status.Text = "ログイン中です（投票画面が開いています）。"
            _status.ForeColor = Theme.AccentColor
        ElseIf _browser.IsOpen Then
            _status.Text = "ブラウザは開いていますが、まだログインしていません。"
            _status.ForeColor = Theme.AmberColor
        Else
            _status.Text = "ブラウザは閉じています。「舟券を買う」画面で「投票する」を押すと、自動でログインします。"
            _status.ForeColor = Theme.DimColor
        End If
    End Sub

    ''' <summary>ボタンを押している間は、関連のボタンをすべて無効にし、終わったら状態表示を更新する。</summary>
    Private Async Function RunGuardedAsync(handler As Func(Of Task)) As Task
        ' Disabling the buttons before the await stops a second click from starting another
        ' browser operation while one is still running.
        For Each button In _actionButtons
            button.Enabled = False
        Next
        Try
            Await handler()
        Catch ex As Exception
            ' Any exception is shown as a warning and the form stays open; the Finally block still
            ' re-enables the buttons and refreshes the status.
            MessageBox.Show(Me, ex.Message, "テレボート", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            For Each button In _actionButtons
                button.Enabled = True
            Next
            UpdateStatus()
        End Try
    End Function

    Private Async Function LoginAutoAsync() As Task
        If NoticeIfBusy() Then
            Return
        End If
        Dim credentials = CurrentCredentials()
        If Not credentials.IsComplete Then
            MessageBox.Show(Me, "加入者番号・暗証番号・認証用パスワードを入力してください。", "テレボート",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' This text stays up during the await. On success, the UpdateStatus call in
        ' RunGuardedAsync replaces it; on failure, the flag keeps the failure text through that
        ' call.
        _status.Text = "ログインしています…"
        Dim ok = Await _browser.LoginAsync(credentials, 30)
        If Not ok Then
            _status.Text = "自動入力ではログインできませんでした。ブラウザで手動ログインし、「手動でログイン」を押してください。"
            _keepStatusOnce = True
        End If
    End Function

    Private Async Function LoginManualAsync() As Task
        If NoticeIfBusy() Then
            Return
        End If
        ' The box values are passed even if they are unsaved or incomplete, and before the browser
        ' is opened.
        _browser.UseCredentialsForRedaction(CurrentCredentials())
        Await _browser.OpenAsync()
        _status.Text = "ブラウザでログインしてください（最大5分待ちます）。"
        ' The wait's result is ignored, and the buttons stay disabled for up to five minutes.
        ' Afterwards, the status is rebuilt from the browser's own state.
        Await _browser.WaitForManualLoginAsync(TimeSpan.FromMinutes(5))
    End Function

    Private Async Function CloseBrowserAsync() As Task
        If NoticeIfBusy() Then
            Return
        End If
        ' CloseAsync is only reached when the browser is not busy; the outcome is then shown by
        ' UpdateStatus.
        Await _browser.CloseAsync()
    End Function

End Class
