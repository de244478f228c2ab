Partial Class MainForm

    Private ReadOnly _datePicker As New DateTimePicker()
    Private ReadOnly _nextLabel As New Label()
    Private ReadOnly _countdownLabel As New Label()
    Private ReadOnly _statusPill As New StatusPill()

    ' 左の開催場ボタンを並べる帯。
    Private ReadOnly _venueStrip As New FlowLayoutPanel()
    Private ReadOnly _hideFinished As New CheckBox()
    Private ReadOnly _autoFollow As New CheckBox()
    Private ReadOnly _raceList As New RaceListView()
    Private ReadOnly _raceTitle As New Label()
    Private ReadOnly _raceMeta As New Label()
    Private ReadOnly _racerStrip As New RacerStrip()
    Private ReadOnly _betTabs As New FlowLayoutPanel()
    Private ReadOnly _grid As New OddsGrid()
    Private ReadOnly _gridInfo As New Label()
    Private ReadOnly _liveRaceButton As New Button()
    Private _liveButton As Button                                       ' ヘッダーの「ライブ中継」ボタン
    Private ReadOnly _liveMenu As ContextMenuStrip = Theme.CreateMenu()    ' その開催場一覧（ボタンから開く）
    Private ReadOnly _venueMenu As ContextMenuStrip = Theme.CreateMenu()   ' 左の開催場ボタンの右クリック用（ライブ中継）
    Private ReadOnly _gridMenu As ContextMenuStrip = Theme.CreateMenu()    ' オッズ一覧の右クリック用（選んだ買い目を舟券の画面へ）
    Private ReadOnly _raceMenu As ContextMenuStrip = Theme.CreateMenu()    ' レース一覧の右クリック（中継・公式ページ）
    Private _liveTop As New LivePanel With {.IsMain = True}           ' 上段のライブ/リプレイ（音はここだけ）
    Private _liveBottom As New LivePanel()                             ' 下段のライブ/リプレイ
    Private ReadOnly _autoLive As New CheckBox()
    Private ReadOnly _foldTop As New Button()
    Private _liveBar As Panel
    Private _topBand As Control
    Private ReadOnly _logBox As New TextBox()
    Private ReadOnly _statusRequests As New ToolStripStatusLabel()
    Private ReadOnly _statusClock As New ToolStripStatusLabel()
    Private ReadOnly _statusDir As New ToolStripStatusLabel()
    Private ReadOnly _statusVersion As New ToolStripStatusLabel()
    Private ReadOnly _uiTimer As New Timer With {.Interval = 500}
    Private ReadOnly _toolTip As New ToolTip()

End Class
