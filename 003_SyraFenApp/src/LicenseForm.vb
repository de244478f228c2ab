' Dialog that shows the current license decision and lets the user enter a key and check it again.
' The startup flag decides where the dialog is centred, whether the close button reads as "exit",
' and whether a successful check closes it with OK. ShowState reads LicenseManager.Current.
' CheckAsync normalizes the key, stores it in the settings, awaits LicenseManager's check, saves
' the settings and calls ShowState again. While that runs, a flag and the disabled button keep a
' second check from starting.
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Licensing
Imports SyraFen.Core.Settings

''' <summary>
''' ライセンス確認・購入ダイアログ。起動時（未認証・失効）に出して確認をやり直し、
''' 購入手続きを案内できる。認証通過なら DialogResult=OK で閉じる。
''' </summary>
Friend NotInheritable Class LicenseForm
    Inherits Form

    ''' <summary>
    ''' The entered key is written into this object's License section, and the whole settings are
    ''' saved after every check.
    ''' </summary>
    Private ReadOnly _settings As AppSettings
    Private ReadOnly _startup As Boolean
    Private ReadOnly _state As New Label
    Private ReadOnly _message As New Label
    Private ReadOnly _keyBox As New TextBox
    Private ReadOnly _checkButton As New Button
    ''' <summary>
    ''' This flag is true while a check is awaiting; it stops repeated clicks or Enter presses from
    ''' starting overlapping checks.
    ''' </summary>
    Private _checking As Boolean

    Public Sub New(settings As AppSettings, startup As Boolean)
        _settings = settings
        _startup = startup
        Me.Text = "ライセンス - ZalriVan Boat"
        Theme.StyleForm(Me)
        Me.Size = New Drawing.Size(620, 470)
        ' Using the starting size as the minimum, together with the fixed dialog border, keeps the
        ' window from being resized.
        Me.MinimumSize = Me.Size
        Me.StartPosition = If(startup, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Dim content As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(20, 16, 20, 10)}
        _state.AutoSize = True
        _state.MaximumSize = New Drawing.Size(560, 0)
        _state.Font = Theme.HeadingFont
        _state.Margin = New Padding(0, 0, 0, 6)
        _message.AutoSize = True
        _message.MaximumSize = New Drawing.Size(560, 0)
        _message.ForeColor = Theme.AmberColor
        _message.Margin = New Padding(0, 0, 0, 10)
        content.Controls.Add(_state)
        content.Controls.Add(_message)
        content.Controls.Add(New Label With {.AutoSize = True, .MaximumSize = New Drawing.Size(560, 0), .ForeColor = Theme.TextColor, .Margin = New Padding(0, 0, 0, 10),
            .Text = "初めて起動したPCは、30日間無料でお試しいただけます。続けてお使いいただくには、お申込み（年 9,800円・税込）が必要です。クレジットカードでのお支払いは、すぐにライセンスキーが出ます。お振込みは、確認ができしだいキーをメールでお送りします。届いたキーを下に入れて「確認する」を押してください。1つのキーは1台のPCでお使いいただけます。"})
        content.Controls.Add(New Label With {.Text = "ライセンスキー", .AutoSize = True, .ForeColor = Theme.DimColor, .Margin = New Padding(0, 4, 0, 2)})
        Theme.StyleTextBox(_keyBox)
        _keyBox.Width = 360
        _keyBox.Font = Theme.MonoFontBold
        ' Typed letters are upper-cased at once; the key is still normalized again when it is
        ' checked.
        _keyBox.CharacterCasing = CharacterCasing.Upper
        _keyBox.Text = settings.License.Key
        content.Controls.Add(_keyBox)
        ' This hint label shows the expected key format below the box; it is not placeholder text
        ' inside it.
        content.Controls.Add(New Label With {.Text = "OEB-XXXX-XXXX-XXXX-XXXX", .AutoSize = True, .ForeColor = Theme.FaintColor, .Font = Theme.SmallFont})
        _checkButton.Text = "確認する"
        _checkButton.AutoSize = True
        _checkButton.MinimumSize = New Drawing.Size(120, 34)
        _checkButton.Margin = New Padding(0, 8, 0, 0)
        Theme.StyleButton(_checkButton, Theme.AccentColor)
        ' Await in an Async Sub handler keeps the UI responsive, and the code after it continues
        ' on the UI thread, so it can touch the controls.
        AddHandler _checkButton.Click, Async Sub(s, e) Await CheckAsync()
        content.Controls.Add(_checkButton)
        content.Controls.Add(New Label With {.AutoSize = True, .MaximumSize = New Drawing.Size(560, 0), .ForeColor = Theme.DimColor, .Margin = New Padding(0, 12, 0, 0),
            .Text = "PCを替えるときや、キーが届かないときは support@boatsoft.example へご連絡ください。"})

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 52, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(12, 8, 12, 8), .BackColor = Theme.PanelColor}
        Dim closeButton As New Button With {.Text = If(startup, "終了する", "閉じる"), .AutoSize = True, .MinimumSize = New Drawing.Size(100, 34)}
        Theme.StyleButton(closeButton)
        AddHandler closeButton.Click, Sub()
                                          ' An explicit Cancel lets the caller tell a closed
                                          ' dialog apart from the OK that a successful startup
                                          ' check sets.
                                          Me.DialogResult = DialogResult.Cancel
                                          Me.Close()
                                      End Sub
        Dim subscribeButton As New Button With {.Text = "お申込みのページを開く", .AutoSize = True, .MinimumSize = New Drawing.Size(170, 34), .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(subscribeButton)
        AddHandler subscribeButton.Click, Sub() OpenUrl("https://boatsoft.example/boat/subscribe.html")
        bar.Controls.AddRange({closeButton, subscribeButton})

        Controls.Add(content)
        Controls.Add(bar)
        ' Pressing Enter anywhere in the dialog, including the key box, runs the check.
        Me.AcceptButton = _checkButton
        ShowState()
    End Sub

    Private Sub ShowState()
        ' The time comes from ServerClock and is passed into both the status text and the
        ' near-expiry test.
        Dim decision = LicenseManager.Current
        Dim now = New ServerClock().Now
        ' There is no decision until a check has run, so the message line is cleared.
        If decision Is Nothing Then
            _state.Text = "まだ確認していません"
            _state.ForeColor = Theme.DimColor
            _message.Text = ""
            Return
        End If
        If decision.Allowed Then
            _state.Text = LicenseManager.StatusText(now)
            ' An allowed license shows amber when it is near expiry and the accent color
            ' otherwise.
            _state.ForeColor = If(LicenseManager.IsNearExpiry(now), Theme.AmberColor, Theme.AccentColor)
        Else
            ' Only a trial whose status is "expired" gets the trial-ended text; every other
            ' refusal shows the "not yet usable on this PC" text.
            _state.Text = If(decision.IsTrial AndAlso decision.Status = "expired", "無料のお試しの期間が終わりました", "このPCでは、まだお使いいただけません")
            _state.ForeColor = Theme.RedColor
        End If
        _message.Text = decision.Message
    End Sub

    Private Sub OpenUrl(url As String)
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As ComponentModel.Win32Exception
            ' The dialog's own title is reused as the caption; only Win32Exception is caught here.
            MessageBox.Show(Me, $"ブラウザを開けませんでした。{Environment.NewLine}{url}", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Function CheckAsync() As Task
        If _checking Then Return
        _checking = True
        _checkButton.Enabled = False
        _message.Text = "確かめています…"
        Try
            _settings.License.Key = LicenseClient.NormalizeKey(_keyBox.Text)
            Dim decision = Await LicenseManager.CheckAsync(_settings)
            SettingsStore.Save(_settings)
            ' The form may have been closed while the check was awaited, and updating disposed
            ' controls would throw.
            If IsDisposed Then Return
            ShowState()
            ' The dialog closes with OK only when opened at startup; opened later, it stays open
            ' to show the result.
            If decision.Allowed AndAlso _startup Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Finally
            ' Resetting in Finally clears the flag and re-enables the button even if the check
            ' throws.
            _checking = False
            If Not IsDisposed Then _checkButton.Enabled = True
        End Try
    End Function
End Class
