Imports System.Windows.Forms
Imports SyraFen.App
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Settings

''' <summary>A main window opened behind the licence check, as a test creates it, with the day's races loaded.</summary>
Friend NotInheritable Class MainWindow
    Implements IDisposable

    Public ReadOnly Form As MainForm

    Private Sub New(form As MainForm)
        Me.Form = form
    End Sub

    ''' <summary>Opens the window; unless kept is set, the choices earlier tests saved go back to their defaults first.</summary>
    Public Shared Async Function OpenAsync(Optional kept As Boolean = False) As Task(Of MainWindow)
        Dim unused = StandIn.Site
        If Not kept Then
            Dim settings = SettingsStore.Load(Nothing)
            Dim defaults As New AppSettings()
            settings.Ui.AutoFollowNextRace = defaults.Ui.AutoFollowNextRace
            settings.Ui.HideFinishedRaces = defaults.Ui.HideFinishedRaces
            settings.Ui.AutoLive = defaults.Ui.AutoLive
            settings.Ui.LiveWide = defaults.Ui.LiveWide
            settings.Ui.SelectedBetType = defaults.Ui.SelectedBetType
            settings.Monitor.EnabledVenues.Clear()
            SettingsStore.Save(settings, Nothing)
        End If
        ' Nothing newer to offer, so no update question waits on the screen.
        StandIn.Site.UpdateServer.Version = "1.0.0"
        Dim w As New MainWindow(Ui.Run(Function()
                                           Dim f As New MainForm()
                                           f.Show()
                                           Return f
                                       End Function))
        Assert.True(Await Ui.WaitFor(Function() w.Monitor.IsInitialLoadComplete AndAlso w.RaceList.Items.Count > 0, 30), "the day's races never loaded")
        ' The start-up balance read logs in on the betting site and closes its browser; it is let finish.
        Dim pill = w.Part(Of StatusPill)("_statusPill")
        Assert.True(Await Ui.WaitFor(Function() Not {"未取得", "確認中…"}.Contains(Ui.Field(Of String)(pill, "_balance")), 60), "the start-up balance read never ended")
        Return w
    End Function

    Public Function Part(Of T)(name As String) As T
        Return Ui.Run(Function() Ui.Field(Of T)(Form, name))
    End Function

    Public ReadOnly Property Monitor As OddsMonitor
        Get
            Return Part(Of OddsMonitor)("_monitor")
        End Get
    End Property

    Public ReadOnly Property RaceList As RaceListView
        Get
            Return Part(Of RaceListView)("_raceList")
        End Get
    End Property

    Public ReadOnly Property Grid As OddsGrid
        Get
            Return Part(Of OddsGrid)("_grid")
        End Get
    End Property

    Public ReadOnly Property SelectedRace As RaceKey?
        Get
            Return Part(Of RaceKey?)("_selectedRace")
        End Get
    End Property

    ''' <summary>The toolbar button with this caption.</summary>
    Public Function Tool(caption As String) As ToolButton
        Return Ui.Run(Function() Ui.Find(Of ToolButton)(Form).First(Function(b) b.Text = caption))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.Run(Sub() Form.Close())
        StandIn.WaitUntil(Function() Ui.Run(Function() Form.IsDisposed), 20).Wait()
    End Sub

End Class
