Imports System.Windows.Forms
Imports Microsoft.Playwright
Imports SyraFen.App
Imports SyraFen.Teleboat

''' <summary>The betting-site window: saving the login, automatic and manual login, and closing the browser.</summary>
Public Class TeleboatFormTests

    <Fact>
    Public Async Function LogsInAutomaticallyAndByHandAndClosesTheBrowser() As Task
        Using w = Await MainWindow.OpenAsync()
            Ui.Run(Sub() w.Tool("テレボート").PerformClick())
            Dim form = w.Part(Of TeleboatForm)("_teleboatForm")
            Dim browser = w.Part(Of TeleboatBrowser)("_teleboat")
            Dim status = Ui.Field(Of Label)(form, "_status")
            ' Finds the button by its label and clicks it on the UI thread, waiting for the click
            ' to finish.
            Dim press = Sub(text As String) Ui.Run(Sub() Ui.Find(Of Button)(form).First(Function(b) b.Text = text).PerformClick())
            Dim a = StandIn.Site.BettingSite.DemoAccount
            Ui.Run(Sub()
                       Ui.Field(Of TextBox)(form, "_memberNo").Text = a.MemberNo
                       Ui.Field(Of TextBox)(form, "_pin").Text = a.Pin
                       Ui.Field(Of TextBox)(form, "_authPassword").Text = a.AuthPassword
                   End Sub)
            ' Saving shows a message box. Ui.Run would block until that modal box closed, so the
            ' click is posted and the box is answered below.
            w.Form.BeginInvoke(New Action(Sub() Ui.Find(Of Button)(form).First(Function(b) b.Text = "保存").PerformClick()))
            Await Ui.AnswerMessageBoxAsync(DialogResult.OK)
            ' The saved member number must be readable back from CredentialStore.
            Assert.Equal(a.MemberNo, CredentialStore.Load().MemberNo)
            ' The message box is gone a moment before the window enables its buttons again; a click before that is lost.
            Assert.True(Await Ui.WaitFor(Function() Ui.Find(Of Button)(form).All(Function(b) b.Enabled), 10))

            ' Automatic login fills the saved credentials itself. Up to 60 s is allowed, and the
            ' status text is shown if it fails.
            press("自動入力でログイン")
            Assert.True(Await Ui.WaitFor(Function() status.Text.StartsWith("ログイン中です"), 60), Ui.Run(Function() status.Text))
            ' After closing, both the status line and the browser's IsOpen must show it closed.
            press("ブラウザを閉じる")
            Assert.True(Await Ui.WaitFor(Function() status.Text.StartsWith("ブラウザは閉じています"), 20))
            Assert.False(browser.IsOpen)

            ' By hand: the user types into the login page that the browser shows.
            press("手動でログイン")
            Assert.True(Await Ui.WaitFor(Function() status.Text.StartsWith("ブラウザでログインしてください"), 60))
            ' Takes the first page of the browser's private context and types into the same fields
            ' a user would.
            Dim page = Ui.Field(Of IBrowserContext)(browser, "_context").Pages(0)
            Await page.Locator("#memberNo").FillAsync(a.MemberNo)
            Await page.Locator("#pin").FillAsync(a.Pin)
            Await page.Locator("#authPassword").FillAsync(a.AuthPassword)
            Await page.Locator("#loginButton").ClickAsync()
            Assert.True(Await Ui.WaitFor(Function() status.Text.StartsWith("ログイン中です"), 60), Ui.Run(Function() status.Text))
            press("ブラウザを閉じる")
            Assert.True(Await Ui.WaitFor(Function() Not browser.IsOpen, 20))
            Ui.Run(Sub() form.Close())
        End Using
    End Function

End Class
