Imports SyraFen.Core.Models

''' <summary>
''' レース一覧（締切順）。1 行に場の色・場名とレース番号・締切・残り時間・発売状況を描く。
''' 一覧を入れ替えても選んでいるレースはキーで選び直す。
''' </summary>
Friend NotInheritable Class RaceListView
    Inherits ListBox

    ''' <summary>
    ''' True while the list changes its own selection; OnSelectedIndexChanged then raises no
    ''' SelectedRaceChanged.
    ''' </summary>
    Private _updating As Boolean

    ''' <summary>残り時間の基準になる今の時刻。</summary>
    Public Property NowProvider As Func(Of Date) = Function() Date.Now

    Public Event SelectedRaceChanged As EventHandler

    Public Sub New()
        ' Owner drawing with a fixed 34 px row; every row is painted by OnDrawItem.
        DrawMode = DrawMode.OwnerDrawFixed
        ItemHeight = 34
        ' Without integral height the list may end in a partial row instead of shrinking to whole
        ' rows.
        IntegralHeight = False
        BorderStyle = BorderStyle.None
        BackColor = Theme.BgColor
        ForeColor = Theme.TextColor
        Font = Theme.UiFont
        Theme.EnableDoubleBuffer(Me)
    End Sub

    Public ReadOnly Property SelectedRace As RaceInfo
        Get
            ' Nothing when no row is selected.
            Return TryCast(SelectedItem, RaceInfo)
        End Get
    End Property

    ''' <summary>一覧を締切順に入れ替える。選んでいたレースが残っていれば選んだままにする（イベントは出さない）。</summary>
    Public Sub SetRaces(races As IEnumerable(Of RaceInfo))
        ' The key is taken before Items.Clear drops the selection.
        Dim keep = SelectedRace?.Key
        _updating = True
        BeginUpdate()
        Try
            Items.Clear()
            ' Sorted by deadline, ties broken by venue code (Jcd).
            For Each r In races.OrderBy(Function(x) x.Deadline).ThenBy(Function(x) x.Key.Jcd)
                Items.Add(r)
            Next
            ' If the race is gone the list stays unselected; either way no event is raised.
            If keep.HasValue Then SelectIndexOf(keep.Value)
        Finally
            EndUpdate()
            ' Reset in Finally so an exception while filling cannot leave events suppressed.
            _updating = False
        End Try
    End Sub

    ''' <summary>キーのレースを選ぶ（一覧になければ何もしない）。</summary>
    Public Sub SelectRace(key As RaceKey)
        _updating = True
        Try
            SelectIndexOf(key)
        Finally
            _updating = False
        End Try
    End Sub

    Private Sub SelectIndexOf(key As RaceKey)
        For i = 0 To Items.Count - 1
            ' The first race with an equal key is selected; no match leaves the selection as it
            ' was.
            If CType(Items(i), RaceInfo).Key = key Then
                SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>その位置の行のレース（なければ Nothing）。</summary>
    Public Function RaceAt(location As Point) As RaceInfo
        Dim i = IndexFromPoint(location)
        ' IndexFromPoint gives a negative value below the last row; the range check covers that
        ' and any index past the end.
        Return If(i >= 0 AndAlso i < Items.Count, CType(Items(i), RaceInfo), Nothing)
    End Function

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        ' Only selection changes made by the user reach subscribers.
        If Not _updating Then RaiseEvent SelectedRaceChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' A right click selects nothing; the menu is opened on MouseUp by the owner.
        If e.Button = MouseButtons.Right Then Return
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        ' Called with index -1 when the list is empty; such calls draw nothing.
        If e.Index < 0 OrElse e.Index >= Items.Count Then Return
        Dim race = CType(Items(e.Index), RaceInfo)
        Dim g = e.Graphics
        Dim selected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Using bg As New SolidBrush(If(selected, Theme.RaisedColor, Theme.BgColor))
            g.FillRectangle(bg, e.Bounds)
        End Using
        Using tone As New SolidBrush(Theme.VenueColor(race.Key.Jcd))
            ' A 4 px stripe in the venue's Theme.VenueColor, inset 4 px at top and bottom.
            g.FillRectangle(tone, e.Bounds.X, e.Bounds.Y + 4, 4, e.Bounds.Height - 8)
        End Using
        Dim remaining = race.Deadline - NowProvider.Invoke()
        ' A race counts as closed once its deadline passes by the provided clock, even if its
        ' status has not changed yet.
        Dim closed = remaining <= TimeSpan.Zero OrElse race.Status = RaceSaleStatus.Closed OrElse race.Status = RaceSaleStatus.Cancelled
        Dim fore = If(closed, Theme.FaintColor, Theme.TextColor)
        Dim flags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding
        Dim b = e.Bounds
        ' Columns: name from x+12 (120 wide), deadline from x+134 (50 wide), status from x+190 to
        ' 6 px before the right edge.
        TextRenderer.DrawText(g, race.Key.DisplayName, If(selected, Theme.UiFontBold, Theme.UiFont), New Rectangle(b.X + 12, b.Y, 120, b.Height), If(selected, Theme.AccentColor, fore), flags)
        TextRenderer.DrawText(g, race.Deadline.ToString("HH:mm"), Theme.MonoFont, New Rectangle(b.X + 134, b.Y, 50, b.Height), fore, flags)
        ' Cancelled takes precedence over closed; open races show Theme.FormatRemaining text
        ' colored by Theme.RemainingColor.
        Dim state = If(race.Status = RaceSaleStatus.Cancelled, "中止", If(closed, "締切", Theme.FormatRemaining(remaining)))
        TextRenderer.DrawText(g, state, Theme.SmallFont, New Rectangle(b.X + 190, b.Y, b.Width - 196, b.Height),
                              If(closed, Theme.FaintColor, Theme.RemainingColor(remaining)), flags)
    End Sub

End Class
