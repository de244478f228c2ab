' A WinForms panel that shows one live-video area: a header bar with the title, an optional venue
' combo and the browser and swap buttons, then a body holding either a placeholder text or a
' WebView2 player, then an optional bets strip at the bottom. ShowRace, ShowVenue and ShowWaiting
' record the wanted venue code, refresh the buttons and call Sync, which builds the WebView2 on
' first need from one shared environment and navigates only when the wanted code differs from the
' shown one. The panel's own height is derived from padding, header, video height and bets strip,
' and BetsHeightChanged lets the owner re-lay out. Sound plays only when IsMain is set, and a
' crashed browser process makes the panel rebuild and reload.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SyraFen.Core.Boatrace
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models

''' <summary>
''' ライブ映像 1 面（ライブエリア）。枠のバーに見出しと切替ボタン、下が WebView2 の映像面。
''' 2 つを上下に並べて、本体とサブを出す。映像はサブでは音を止め、
''' 本体のときだけ音を出す。
''' </summary>
Friend NotInheritable Class LivePanel
    Inherits Panel

#Region "WebView2 の環境"

    ' 全画面で 1 つ共有する非同期の WebView2 環境。最初に要ったときに作る。
    Private Shared _environment As Task(Of CoreWebView2Environment)

    ''' <summary>
    ''' The Task is cached rather than its result, so every panel and every concurrent caller shares
    ''' one creation. It is remade when it is null or faulted, so a failed start is retried, and
    ''' OnProcessFailed clears it after the browser process exits.
    ''' </summary>
    Private Shared Function GetEnvironmentAsync() As Task(Of CoreWebView2Environment)
        If _environment Is Nothing OrElse _environment.IsFaulted Then
            Dim options As New CoreWebView2EnvironmentOptions(
                additionalBrowserArguments:="--autoplay-policy=no-user-gesture-required")
            _environment = CoreWebView2Environment.CreateAsync(
                Nothing, IO.Path.Combine(AppPaths.SettingsDirectory, "WebView2"), options)
        End If
        Return _environment
    End Function

#End Region

#Region "見た目の定数"

    Public Const HeaderHeight As Integer = 30

    Private ReadOnly _title As New Label()
    Private ReadOnly _swapButton As New Button()
    Private ReadOnly _browserButton As New Button()
    Private ReadOnly _venueBox As New ComboBox()

    ''' <summary>
    ''' Parallel to the combo items by index, with index 0 always being code 0 and NoVenueText.
    ''' SetVenues replaces both together so they stay aligned.
    ''' </summary>
    Private _venueCodes As New List(Of Integer) From {0}
    Private _manualMode As Boolean
    Private Const NoVenueText As String = "（映さない）"

    Private ReadOnly _body As New Panel()
    Private ReadOnly _placeholder As New Label()
    Private ReadOnly _betsPanel As New Panel()
    Private ReadOnly _betsLabel As New Label()
    Private ReadOnly _resultLabel As New Label()

    Public Sub New()
        Padding = New Padding(0, 4, 0, 4)
        BackColor = Theme.BgColor

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = HeaderHeight,
            .Padding = New Padding(0, 3, 0, 3)
        }
        _title.Dock = DockStyle.Fill
        _title.Font = Theme.UiFontBold
        _title.ForeColor = Theme.TextColor
        _title.TextAlign = ContentAlignment.MiddleLeft

        For Each btn As Button In {_browserButton, _swapButton}
            ' The swap button is 104 wide and the browser button 70, both 24 high.
            btn.Size = New Size(If(btn Is _swapButton, 104, 70), 24)
            btn.Dock = DockStyle.Right
            btn.Visible = False
            Theme.StyleButton(btn, Nothing)
            btn.Font = Theme.SmallFont
        Next
        _browserButton.Text = "ブラウザ"
        _swapButton.Text = "▲ 上と入れ替え"
        AddHandler _browserButton.Click, Sub(s, e)
                                             ' Does nothing when no venue is wanted or when no
                                             ' OpenInBrowser handler has been set.
                                             If _wantedJcd > 0 Then OpenInBrowser?.Invoke(_wantedJcd)
                                         End Sub
        AddHandler _swapButton.Click, Sub(s, e) RaiseEvent SwapRequested(Me, EventArgs.Empty)

        _venueBox.Dock = DockStyle.Left
        _venueBox.Width = 124
        _venueBox.DropDownStyle = ComboBoxStyle.DropDownList
        _venueBox.FlatStyle = FlatStyle.Flat
        _venueBox.BackColor = Theme.PanelColor
        _venueBox.ForeColor = Theme.TextColor
        _venueBox.Font = Theme.UiFont
        _venueBox.Visible = False
        _venueBox.Items.Add(NoVenueText)
        _venueBox.SelectedIndex = 0
        AddHandler _venueBox.SelectionChangeCommitted,
            Sub(s, e) RaiseEvent VenueSelected(Me, EventArgs.Empty)
        ' WinForms docks controls in reverse order of adding, so the venue combo takes the left
        ' edge, the browser button the far right and the swap button sits left of it. The Fill
        ' title is docked last and gets the space that remains.
        header.Controls.Add(_title)
        header.Controls.Add(_swapButton)
        header.Controls.Add(_browserButton)
        header.Controls.Add(_venueBox)

        _body.Dock = DockStyle.Fill
        _body.BackColor = Theme.PanelColor
        _placeholder.Dock = DockStyle.Fill
        _placeholder.TextAlign = ContentAlignment.MiddleCenter
        _placeholder.ForeColor = Theme.FaintColor
        _placeholder.Font = Theme.SmallFont
        _body.Controls.Add(_placeholder)

        _betsPanel.Dock = DockStyle.Bottom
        _betsPanel.Padding = New Padding(8, 6, 8, 6)
        _betsPanel.BackColor = Theme.RaisedColor
        _betsPanel.Visible = False
        For Each lb As Label In {_betsLabel, _resultLabel}
            lb.Dock = DockStyle.Top
            lb.AutoSize = False
        Next
        _betsLabel.Font = Theme.UiFont
        _betsLabel.ForeColor = Theme.TextColor
        _resultLabel.Font = Theme.UiFontBold
        ' The label added last is docked first, so the bets text sits above the result line.
        _betsPanel.Controls.Add(_resultLabel)
        _betsPanel.Controls.Add(_betsLabel)

        ' The body is added first so it fills whatever the bottom bets strip and the top header
        ' leave.
        Controls.Add(_body)
        Controls.Add(_betsPanel)
        Controls.Add(header)
    End Sub

    ''' <summary>映している今回のレースの識別子。レースを映していないときは無い。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Race As RaceKey?

#End Region

#Region "映像と音"

    Private _web As WebView2
    Private _initializing As Boolean
    Private _unavailable As Boolean
    Private _isMain As Boolean

    ''' <summary>このライブエリアが本体なら True。映像の音をそれに合わせる。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IsMain As Boolean
        Get
            Return _isMain
        End Get
        Set(value As Boolean)
            _isMain = value
            ' The swap button shows only on a non-main panel. The sound changes at once if the
            ' view already exists.
            UpdateButtons()
            ApplyMute()
        End Set
    End Property

    ''' <summary>映そうとしている会場のコード（0 は映さない）。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Venue As Integer
        Get
            Return _wantedJcd
        End Get
    End Property

    Private Sub ApplyMute()
        Try
            ' Before the view is built this does nothing. CreateWebAsync calls it again once the
            ' view is ready.
            If _web?.CoreWebView2 IsNot Nothing Then _web.CoreWebView2.IsMuted = Not _isMain
        Catch ex As InvalidOperationException
            ' 解放済み
        End Try
    End Sub

#End Region

#Region "手動モード（会場コンボを出す）"

    ''' <summary>手動モード。True のとき会場を選ぶコンボをタイトル帯に出す。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ManualMode As Boolean
        Get
            Return _manualMode
        End Get
        Set(value As Boolean)
            _manualMode = value
            _venueBox.Visible = value
            ' The title is indented by 8 only while the combo is shown beside it.
            _title.Padding = New Padding(If(value, 8, 0), 0, 0, 0)
        End Set
    End Property

    ''' <summary>会場コンボで今選んでいる会場のコード（0 は映さない）。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedVenue As Integer
        Get
            Dim idx = _venueBox.SelectedIndex
            ' An index outside the list, such as -1 when nothing is selected, reads as 0 (no
            ' venue).
            Return If(idx >= 0 AndAlso idx < _venueCodes.Count, _venueCodes(idx), 0)
        End Get
        Set(value As Integer)
            Dim idx = _venueCodes.IndexOf(value)
            ' An unknown code falls back to index 0. For example, with codes {0, 2, 5}, setting 5
            ' selects index 2 and setting 7 selects index 0.
            _venueBox.SelectedIndex = If(idx >= 0, idx, 0)
        End Set
    End Property

    ''' <summary>手動モードで会場が「映さない」なら True。</summary>
    Public ReadOnly Property IsCollapsed As Boolean
        Get
            ' Collapses only in manual mode. Outside it, venue 0 does not collapse the panel.
            Return _manualMode AndAlso SelectedVenue = 0
        End Get
    End Property

    ''' <summary>会場コンボの中身を差し替える。中身が同じときと、
    ''' コンボを開いているときは何もしない。</summary>
    Public Sub SetVenues(venues As IReadOnlyList(Of KeyValuePair(Of Integer, String)))
        ' For venues [(2, "A"), (5, "B")], codes become {0, 2, 5} and labels become {NoVenueText,
        ' "A", "B"}.
        Dim codes = New Integer() {0}.Concat(venues.Select(Function(v) v.Key)).ToList()
        Dim labels = New String() {NoVenueText}.Concat(venues.Select(Function(v) v.Value)).ToList()
        ' Both codes and labels are compared, so a renamed venue still refreshes the list. An
        ' unchanged list leaves the selection alone.
        If codes.SequenceEqual(_venueCodes) AndAlso labels.SequenceEqual(_venueBox.Items.Cast(Of String)()) Then Return
        ' A skipped update is not lost: the lists still differ, so the next call with the same
        ' venues applies it.
        If _venueBox.DroppedDown Then Return ' いま選んでいるときは差し替えない。
        Dim prev = SelectedVenue
        _venueBox.BeginUpdate()
        _venueBox.Items.Clear()
        _venueBox.Items.AddRange(labels.ToArray())
        _venueBox.EndUpdate()
        _venueCodes = codes
        ' The index is set from code here, and SelectionChangeCommitted fires only for user
        ' choices, so VenueSelected is not raised even when the selection falls back to 0.
        SelectedVenue = prev ' 選んでいた会場がなくなったら 0（映さない）に戻る
    End Sub

#End Region

#Region "映像の高さと、下の見解欄"

    Private _videoHeight As Integer = 270

    ''' <summary>映像面の高さ（上の帯と見解欄を除く）。変わると全体の高さを合わせ直す。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property VideoHeight As Integer
        Get
            Return _videoHeight
        End Get
        Set(value As Integer)
            If _videoHeight <> value Then
                _videoHeight = value
                UpdateHeight()
            End If
        End Set
    End Property

    ''' <summary>下の見解欄が要るか（賭けがある面だけ）。</summary>
    Private _hasBets As Boolean

    ''' <summary>下の見解欄がいま占める高さ（見解欄がないときは 0）。
    ''' 見解欄が変わると BetsHeightChanged を上げる。</summary>
    Public ReadOnly Property BetsHeight As Integer
        Get
            ' Reports 0 without bets even though the hidden panel keeps its last Height.
            Return If(_hasBets, _betsPanel.Height, 0)
        End Get
    End Property

    Public Event BetsHeightChanged As EventHandler

    Private Sub UpdateHeight()
        Dim inner = ClientSize.Width - Padding.Horizontal

        ' 見解欄。賭けと、結果があればそれも入れ、どちらも全部出る高さにする。
        Dim betsHeight = 0
        If _hasBets Then
            ' The wrap width is kept at 50 or more so a very narrow panel never measures with zero
            ' or a negative width.
            Dim innerW = Math.Max(inner - _betsPanel.Padding.Horizontal, 50)
            _betsLabel.Height = TextHeight(_betsLabel, innerW)
            ' An empty result takes no space. Otherwise 4 pixels are added as a gap below the bets
            ' text.
            _resultLabel.Height = If(_resultLabel.Text = "", 0, TextHeight(_resultLabel, innerW) + 4)
            betsHeight = _betsLabel.Height + _resultLabel.Height + _betsPanel.Padding.Vertical
            _betsPanel.Height = betsHeight
        End If

        ' For example, a vertical padding of 8, plus a header of 30, plus a video of 270, with no
        ' bets, gives 308.
        Dim total = Padding.Vertical + HeaderHeight + _videoHeight + betsHeight
        ' Setting Height raises OnResize, which calls this again. The width is unchanged, so the
        ' second pass finds the same total and stops.
        If Height <> total Then Height = total
    End Sub

    Private Shared Function TextHeight(l As Label, width As Integer) As Integer
        ' The width is bounded and the height unbounded, so WordBreak returns the full wrapped
        ' height.
        Return TextRenderer.MeasureText(l.Text, l.Font, New Size(width, Integer.MaxValue), TextFormatFlags.WordBreak).Height
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        UpdateHeight()
    End Sub

#End Region

#Region "見出しとボタン"

    Public Event SwapRequested As EventHandler
    Public Event VenueSelected As EventHandler

    ''' <summary>見解欄の中身と結果の色を変える。当たりは強調色、それ以外は控えめな色。</summary>
    Public Sub SetBets(betsText As String, resultText As String, isHit As Boolean)
        Dim resultColor = If(isHit, Theme.AccentColor, Theme.DimColor)
        ' Returns only when text and colour are all unchanged. This avoids a re-layout and a
        ' needless BetsHeightChanged.
        If _betsLabel.Text = betsText AndAlso _resultLabel.Text = resultText Then
            If _resultLabel.ForeColor = resultColor Then Return
        End If
        _betsLabel.Text = betsText
        _resultLabel.Text = resultText
        _resultLabel.ForeColor = resultColor
        ' The strip shows only when bets text exists. A result with empty bets stays hidden.
        _hasBets = (betsText <> "")
        _betsPanel.Visible = _hasBets
        UpdateHeight()
        ' Raised on every real change, even when the height stays the same.
        RaiseEvent BetsHeightChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub ShowRace(race As RaceInfo)
        ' _Race is the backing field of the read-only Race property.
        _Race = race.Key
        SetTitle($"{race.Key.VenueName} {race.Key.RaceNo}R（{race.Deadline:HH:mm} 締切）")
        _wantedJcd = race.Key.Jcd
        UpdateButtons()
        Sync()
    End Sub

    Public Sub ShowVenue(jcd As Integer, title As String)
        _Race = Nothing
        SetTitle(title)
        SetBets("", "", False)
        _wantedJcd = jcd
        UpdateButtons()
        Sync()
    End Sub

    Public Sub ShowWaiting(message As String, Optional heading As String = "")
        _Race = Nothing
        SetTitle(heading)
        ' After the runtime is found missing, the explanatory placeholder text is kept and not
        ' overwritten.
        If _placeholder.Text <> message AndAlso Not _unavailable Then _placeholder.Text = message
        SetBets("", "", False)
        ' With 0, Sync sends an existing view to about:blank and shows the placeholder, but never
        ' builds a view just for that.
        _wantedJcd = 0
        UpdateButtons()
        Sync()
    End Sub

    Private Sub SetTitle(text As String)
        If _title.Text <> text Then _title.Text = text
    End Sub

    Private Sub UpdateButtons()
        Dim show = _wantedJcd > 0
        _browserButton.Visible = show
        _swapButton.Visible = show AndAlso Not _isMain
    End Sub

#End Region

#Region "映像ペインの中身の差し込み"

    Public Event LogMessage As EventHandler(Of String)

    ''' <summary>「ブラウザ」ボタンで、映そうとしている会場のコードを渡して呼ぶ。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property OpenInBrowser As Action(Of Integer)

    ''' <summary>
    ''' The code currently navigated. OnProcessFailed sets it to -1, which matches no wanted code,
    ''' to force a reload.
    ''' </summary>
    Private _shownJcd As Integer
    Private _wantedJcd As Integer

    ''' <summary>映そうとしている会場と映している会場の差を映像面に反映する。
    ''' WebView2 がまだなければ先に作る。</summary>
    Private Async Sub Sync()
        Try
            ' Once the runtime is known to be missing, nothing is ever tried again.
            If _unavailable OrElse _wantedJcd = _shownJcd Then Return
            If _web Is Nothing Then
                ' While a creation is awaited, later calls return here. The awaiting call then
                ' reads the latest _wantedJcd below, so changes made meanwhile are still applied.
                If _wantedJcd = 0 OrElse _initializing Then Return
                _initializing = True
                Try
                    Await CreateWebAsync()
                Finally
                    _initializing = False
                End Try
                ' Still Nothing when CreateWebAsync found no runtime.
                If _web Is Nothing Then Return
            End If
            ' Checked again because the wanted code may have changed back during the await.
            If _wantedJcd = _shownJcd Then Return
            _shownJcd = _wantedJcd
            _web.CoreWebView2.Navigate(If(_wantedJcd = 0, "about:blank", BoatraceUrls.LivePlayer(_wantedJcd)))
            _web.Visible = _wantedJcd > 0
            _placeholder.Visible = (_wantedJcd = 0)
        Catch ex As Exception
            RaiseEvent LogMessage(Me, $"[注意] ライブ映像を表示できませんでした: {ex.Message}")
        End Try
    End Sub

    ''' <summary>WebView2 を作って据え、音の設定を当てる。
    ''' ランタイムが無ければ、表示できないことを伝える。</summary>
    Private Async Function CreateWebAsync() As Task
        ' Kept hidden until Sync navigates it to a venue.
        Dim web As New WebView2() With {
            .Dock = DockStyle.Fill,
            .DefaultBackgroundColor = Theme.PanelColor,
            .Visible = False
        }
        Dim environment As CoreWebView2Environment
        Try
            environment = Await GetEnvironmentAsync()
            _body.Controls.Add(web)
            ' Both the view and the placeholder fill the body, so it is brought to the front to
            ' cover the placeholder.
            web.BringToFront()
            Await web.EnsureCoreWebView2Async(environment)
        Catch ex As WebView2RuntimeNotFoundException
            web.Dispose()
            ' Marks the panel as permanently unable to show video, so Sync stops trying.
            _unavailable = True
            _placeholder.Text = "この PC には WebView2 ランタイム（Edge）がないため、ここにライブを映せません。「ライブ中継」ボタンからブラウザで開いてください。"
            _placeholder.Visible = True
            RaiseEvent LogMessage(Me, "[注意] WebView2 ランタイムが見つからないため、ライブ映像を画面の中に映せません。")
            Return
        Catch
            ' Any other failure leaves no half-built view in the body; Sync reports it, and a
            ' later Sync tries again.
            web.Dispose()
            Throw
        End Try

        Dim settings = web.CoreWebView2.Settings
        settings.AreDefaultContextMenusEnabled = False
        settings.AreDevToolsEnabled = False
        settings.IsStatusBarEnabled = False
        settings.IsZoomControlEnabled = False
        ' ライブ映像がほかのウィンドウを開こうとしても、開かずそのまま既定のブラウザに渡す。
        AddHandler web.CoreWebView2.NewWindowRequested,
            Sub(s, e)
                ' Marking the request handled stops WebView2 from opening its own window. Only
                ' absolute http or https addresses are handed to the shell.
                e.Handled = True
                Dim target As Uri = Nothing
                If Not Uri.TryCreate(e.Uri, UriKind.Absolute, target) OrElse
                    (target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps) Then Return
                Try
                    Process.Start(New ProcessStartInfo(e.Uri) With {.UseShellExecute = True})
                Catch ex As ComponentModel.Win32Exception
                    ' 開けなかったら何もしない
                End Try
            End Sub
        AddHandler web.CoreWebView2.ProcessFailed,
            Sub(s, e) BeginInvoke(Sub() OnProcessFailed(e.ProcessFailedKind))
        ' Assigned only after full setup, so a non-null _web always means a ready view for Sync.
        _web = web
        ApplyMute()
    End Function

    Private Sub OnProcessFailed(kind As CoreWebView2ProcessFailedKind)
        ' Ignored once the view has already been discarded.
        If _web Is Nothing Then Return
        RaiseEvent LogMessage(Me, $"[注意] ライブ映像の表示が止まったので開き直します（{kind}）。")
        ' Only an exited browser process discards the view and the shared environment, so the next
        ' Sync builds both anew. Other failure kinds keep the view and just reload.
        If kind = CoreWebView2ProcessFailedKind.BrowserProcessExited Then
            _body.Controls.Remove(_web)
            _web.Dispose()
            _web = Nothing
            _environment = Nothing
        End If
        _shownJcd = -1 ' 映している会場を忘れて開き直す
        ' If the view was discarded, this rebuilds it only when a venue is wanted.
        Sync()
    End Sub

#End Region

End Class
