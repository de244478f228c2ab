Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.WinForms
Imports SyraFen.App
Imports SyraFen.Core.Boatrace
Imports SyraFen.Core.Settings

''' <summary>The two live panels that follow the races, and the folder opened outside the program.</summary>
Public Class LiveTests

    ''' <summary>
    ''' Reads the panel's private _web field by its name. The wait below treats Nothing as not ready
    ''' yet.
    ''' </summary>
    Private Shared Function Web(panel As LivePanel) As WebView2
        Return Ui.Run(Function() Ui.Field(Of WebView2)(panel, "_web"))
    End Function

    <Fact>
    Public Async Function AutoModeShowsTheLatestClosedRaceOnTopWithSoundAndSwaps() As Task
        Using w = Await MainWindow.OpenAsync()
            Dim top = w.Part(Of LivePanel)("_liveTop"), bottom = w.Part(Of LivePanel)("_liveBottom")
            ' Both panels need a race and a browser before anything can be compared.
            Assert.True(Await Ui.WaitFor(Function() top.Race.HasValue AndAlso bottom.Race.HasValue AndAlso Web(top) IsNot Nothing AndAlso Web(bottom) IsNot Nothing, 20))
            Dim topRace = Ui.Run(Function() top.Race.Value), bottomRace = Ui.Run(Function() bottom.Race.Value)
            ' The expected top race is the one whose deadline passed most recently. For example,
            ' with deadlines of 10:30, 10:45 and 11:00 and a time of 10:50, it is the 10:45 race.
            Dim now = DateTime.UtcNow.AddHours(9)
            Dim closed = w.Monitor.GetRaces().Where(Function(r) r.Deadline <= now).OrderBy(Function(r) r.Deadline).Last()
            Assert.Equal(closed.Key, topRace)
            ' The two panels must show different venues.
            Assert.NotEqual(topRace.Jcd, bottomRace.Jcd)
            ' The top panel plays its venue's live player with sound, and the bottom panel is
            ' muted, so only one stream is heard.
            Assert.Equal(BoatraceUrls.LivePlayer(topRace.Jcd), Ui.Run(Function() Web(top).CoreWebView2.Source))
            Assert.False(Ui.Run(Function() Web(top).CoreWebView2.IsMuted))
            Assert.True(Ui.Run(Function() Web(bottom).CoreWebView2.IsMuted))

            ' The swap button belongs to the bottom panel. After the click, the top panel must
            ' hold the race the bottom panel showed, which is read again on each poll.
            Ui.Run(Sub() Ui.Field(Of Button)(bottom, "_swapButton").PerformClick())
            Assert.True(Await Ui.WaitFor(Function() w.Part(Of LivePanel)("_liveTop").Race.Value = bottomRace, 5))
        End Using
    End Function

    <Fact>
    Public Async Function ManualVenuesAreKeptAcrossStartsAndNoVenueFoldsThePanel() As Task
        ' chosen is declared outside both windows so the second start can be compared against the
        ' first.
        Dim chosen As Integer
        Using w = Await MainWindow.OpenAsync()
            ' Auto mode is switched off first, so the venues set below are manual choices.
            Ui.Run(Sub() w.Part(Of CheckBox)("_autoLive").Checked = False)
            Dim top = w.Part(Of LivePanel)("_liveTop"), bottom = w.Part(Of LivePanel)("_liveBottom")
            ' The highest Jcd of the day's venues is chosen.
            chosen = w.Monitor.GetVenues().OrderBy(Function(v) v.Jcd).Last().Jcd
            ' The venue box has to be filled before a venue can be selected in it.
            Assert.True(Await Ui.WaitFor(Function() Ui.Field(Of ComboBox)(top, "_venueBox").Items.Count > 1, 10))
            Ui.Run(Sub()
                       top.SelectedVenue = chosen
                       ' Venue 0 on the bottom panel is the no-venue choice, which the test
                       ' expects to fold that panel.
                       bottom.SelectedVenue = 0
                   End Sub)
            ' The selections are set in code, so the handler is called by its name instead of
            ' through a user event.
            Ui.Call(w.Form, "OnLiveVenueSelected")
            Assert.True(Await Ui.WaitFor(Function() top.Venue = chosen AndAlso bottom.IsCollapsed, 10))
            ' The choice has to be written to the settings, because the next start reads it from
            ' there.
            Assert.Equal(chosen, w.Part(Of AppSettings)("_settings").Ui.LiveTopVenue)
        End Using
        ' kept:=True skips the reset in OpenAsync, so the saved venue and manual mode carry over
        ' into the new window.
        Using w = Await MainWindow.OpenAsync(kept:=True)
            Dim top = w.Part(Of LivePanel)("_liveTop")
            Assert.True(Await Ui.WaitFor(Function() top.ManualMode AndAlso top.SelectedVenue = chosen AndAlso top.Venue = chosen, 15))
            ' Auto live is switched back on before this window closes.
            Ui.Run(Sub() w.Part(Of CheckBox)("_autoLive").Checked = True)
        End Using
    End Function

    <Fact>
    Public Async Function FoldingTheCardBandAndTheLogFolder() As Task
        Using w = Await MainWindow.OpenAsync()
            Dim band = w.Part(Of Control)("_topBand")
            Dim fold = w.Part(Of Button)("_foldTop")
            ' The first click hides the band and sets LiveWide in the settings. The second click
            ' shows the band again.
            Ui.Run(Sub() fold.PerformClick())
            Assert.False(Ui.Run(Function() band.Visible))
            Assert.True(w.Part(Of AppSettings)("_settings").Ui.LiveWide)
            Ui.Run(Sub() fold.PerformClick())
            Assert.True(Ui.Run(Function() band.Visible))

            ' The log folder is opened outside the program. The test sees this only through the
            ' file at StandIn.OpenedLog, which has to come to contain the folder path, and the
            ' folder itself must then exist.
            Ui.Run(Sub() w.Tool("ログフォルダ").PerformClick())
            Dim dir = w.Part(Of AppSettings)("_settings").LogDirectory
            Assert.True(Await StandIn.WaitUntil(Function() IO.File.Exists(StandIn.OpenedLog) AndAlso IO.File.ReadAllText(StandIn.OpenedLog).Contains(dir), 10))
            Assert.True(IO.Directory.Exists(dir))
        End Using
    End Function

End Class
