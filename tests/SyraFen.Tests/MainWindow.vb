Imports System.Windows.Forms
Imports SyraFen.App
Imports SyraFen.Core.Monitoring

''' <summary>A main window opened behind the licence check, as a test creates it, with the day's races loaded.</summary>
Friend NotInheritable Class MainWindow
    Implements IDisposable

    Public ReadOnly Form As MainForm

    Private Sub New(form As MainForm)
        Me.Form = form
    End Sub

    Public Shared Async Function OpenAsync() As Task(Of MainWindow)
        Dim unused = StandIn.Site
        ' Nothing newer to offer, so no update question waits on the screen.
        StandIn.Site.UpdateServer.Version = "1.0.0"
        Dim w As New MainWindow(Ui.Run(Function()
                                           Dim f As New MainForm()
                                           f.Show()
                                           Return f
                                       End Function))
        Assert.True(Await Ui.WaitFor(Function() w.Monitor.IsInitialLoadComplete AndAlso w.RaceList.Items.Count > 0, 30), "the day's races never loaded")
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
