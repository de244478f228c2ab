Imports System.Windows.Forms
Imports SyraFen.App
Imports SyraFen.Core.Updates

''' <summary>The update check and install, against the update stand-in.</summary>
Public Class UpdateTests

    <Fact>
    Public Async Function StartupCheckOffersTheNewVersionAndAcceptingAppliesItAndRestarts() As Task
        ' The applied update writes its version into this file next to the test binaries. It is
        ' checked and then deleted.
        Dim applied = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update-version.txt")
        Using w = Await MainWindow.OpenAsync()
            ' The window opened with nothing newer; now the server has 1.1.0 and the version is clicked.
            StandIn.Site.UpdateServer.Version = "1.1.0"
            Dim version = w.Part(Of ToolStripStatusLabel)("_statusVersion")
            ' Posted, not run and waited for: a check that ends at once shows its box inside the click.
            w.Form.BeginInvoke(New Action(Sub() version.PerformClick()))
            ' Answering No leaves the offer on the status label and in the log, and applies
            ' nothing.
            Await Ui.AnswerMessageBoxAsync(DialogResult.No)
            Assert.True(Await Ui.WaitFor(Function() version.Text.Contains("新しいバージョン 1.1.0"), 10))
            Assert.Contains("1.1.0 が公開されています", Ui.Run(Function() w.Part(Of TextBox)("_logBox").Text))
            Assert.False(IO.File.Exists(applied))

            ' A user answers some seconds after the check: the download must still match the manifest's hash.
            Await Task.Delay(5000)
            w.Form.BeginInvoke(New Action(Sub() version.PerformClick()))
            Await Ui.AnswerMessageBoxAsync(DialogResult.Yes)
            ' Accepting downloads and applies the update, sets RestartAfterUpdate and closes the
            ' main window.
            Assert.True(Await StandIn.WaitUntil(Function() Program.RestartAfterUpdate, 20))
            Assert.True(Await Ui.WaitFor(Function() w.Form.IsDisposed, 20))
            Assert.Equal("1.1.0", IO.File.ReadAllText(applied))
        End Using
        ' The flag and the file are shared with other tests, so both are reset.
        Program.RestartAfterUpdate = False
        IO.File.Delete(applied)
    End Function

    <Fact>
    Public Async Function WrongHashLowMinimumOrNoServerApplyNothing() As Task
        ' Starts the server so SYRAFEN_UPDATE_MANIFEST is set before CheckAsync reads it.
        Dim unused = StandIn.Site
        Dim target = IO.Path.Combine(IO.Path.GetTempPath(), "update-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(target)
        Dim server = StandIn.Site.UpdateServer
        server.Version = "1.1.0"
        Try
            ' The check itself still offers the update. Only the download step rejects it, with
            ' InvalidDataException, and nothing is written into the target.
            server.HashOverride = New String("0"c, 64)
            Dim badHash = Await AppUpdate.CheckAsync(Threading.CancellationToken.None)
            Assert.True(badHash.CanAutoUpdate)
            Using http As New Net.Http.HttpClient()
                Await Assert.ThrowsAsync(Of IO.InvalidDataException)(Function() UpdateInstaller.DownloadVerifyApplyAsync(http, badHash, target, Nothing, Threading.CancellationToken.None))
            End Using
            Assert.Empty(IO.Directory.GetFiles(target))
            server.HashOverride = Nothing

            ' Raising MinVersion keeps the offer newer but turns off automatic update.
            server.MinVersion = "1.0.5"
            Dim tooOld = Await AppUpdate.CheckAsync(Threading.CancellationToken.None)
            Assert.True(tooOld.IsNewer)
            Assert.False(tooOld.CanAutoUpdate)
            server.MinVersion = "1.0.0"

            server.Version = "1.0.0"
            Assert.False((Await AppUpdate.CheckAsync(Threading.CancellationToken.None)).IsNewer)
        Finally
            server.HashOverride = Nothing
            server.MinVersion = "1.0.0"
        End Try

        Dim url = Environment.GetEnvironmentVariable("SYRAFEN_UPDATE_MANIFEST")
        ' Points the manifest at an address the check cannot reach. IsCheckFailure must recognise
        ' the exception that results, and the real URL is restored afterwards.
        Environment.SetEnvironmentVariable("SYRAFEN_UPDATE_MANIFEST", "http://127.0.0.1:1/config.json")
        Try
            Dim failure = Await Record.ExceptionAsync(Function() AppUpdate.CheckAsync(Threading.CancellationToken.None))
            Assert.True(AppUpdate.IsCheckFailure(failure))
        Finally
            Environment.SetEnvironmentVariable("SYRAFEN_UPDATE_MANIFEST", url)
        End Try
    End Function

    <Fact>
    Public Async Function DownloadVerifiesAndAppliesTheZip() As Task
        Dim unused = StandIn.Site
        StandIn.Site.UpdateServer.Version = "1.2.0"
        Dim target = IO.Path.Combine(IO.Path.GetTempPath(), "update-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(target)
        ' An existing file is kept beside the new one with ".old" added to its name.
        IO.File.WriteAllText(IO.Path.Combine(target, "update-version.txt"), "old")
        Dim stages As New List(Of UpdateStage)
        Dim result = Await AppUpdate.CheckAsync(Threading.CancellationToken.None)
        Using http As New Net.Http.HttpClient()
            Await UpdateInstaller.DownloadVerifyApplyAsync(http, result, target, New SyncProgress(Sub(p) stages.Add(p.Stage)), Threading.CancellationToken.None)
        End Using
        Assert.Equal("1.2.0", IO.File.ReadAllText(IO.Path.Combine(target, "update-version.txt")))
        Assert.Equal("old", IO.File.ReadAllText(IO.Path.Combine(target, "update-version.txt.old")))
        ' Distinct keeps the first-seen order, so the three stages must each appear, in this
        ' order.
        Assert.Equal("Downloading Verifying Applying", String.Join(" ", stages.Distinct()))
        StandIn.Site.UpdateServer.Version = "1.0.0"
    End Function

    ''' <summary>
    ''' Reports on the caller's thread right away, unlike Progress(Of T), which posts its callbacks.
    ''' So every stage is in the list once the await returns.
    ''' </summary>
    Private NotInheritable Class SyncProgress
        Implements IProgress(Of UpdateProgress)
        Private ReadOnly _report As Action(Of UpdateProgress)
        Public Sub New(report As Action(Of UpdateProgress))
            _report = report
        End Sub
        Public Sub Report(value As UpdateProgress) Implements IProgress(Of UpdateProgress).Report
            _report(value)
        End Sub
    End Class

End Class
