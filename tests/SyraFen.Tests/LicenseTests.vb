Imports System.Windows.Forms
Imports SyraFen.App
Imports SyraFen.Core.Licensing
Imports SyraFen.Core.Settings

''' <summary>The licence check at start, in its dialog and at expiry, against the stand-in that always refuses.</summary>
Public Class LicenseTests

    ''' <summary>
    ''' Picks the first button in the form whose caption matches text exactly. LINQ First throws if
    ''' there is no match, so a renamed button makes the test fail at this lookup, not at a later
    ''' click.
    ''' </summary>
    Private Shared Function Button(form As Form, text As String) As Button
        Return Ui.Run(Function() Ui.Find(Of Button)(form).First(Function(b) b.Text = text))
    End Function

    <Fact>
    Public Async Function StartIsRefusedAndTheDialogEndsTheProgram() As Task
        ' Only the read of StandIn.Site matters here, and its value is thrown away.
        Dim unused = StandIn.Site
        Dim mainRan = False
        ' Main runs under Task.Run so the test thread stays free to wait for the licence dialog.
        ' mainRan is set only after Main has returned, so it is True only if a MainForm was still
        ' open at that point.
        Dim start = Task.Run(Sub()
                                 Ui.Run(Sub() Program.Main())
                                 mainRan = Application.OpenForms.OfType(Of MainForm)().Any()
                             End Sub)
        ' The dialog has to appear by itself during start, within the given wait. The test never
        ' opens it directly.
        Dim dialog = Await Ui.WaitForForm(Of LicenseForm)(20)
        Assert.NotNull(dialog)
        ' The label texts are copied into one list, so both asserts check the same state. The
        ' heading must match exactly, while the reason only needs to contain 登録されていません.
        Dim texts = Ui.Run(Function() Ui.Find(Of Label)(dialog).Select(Function(l) l.Text).ToList())
        Assert.Contains("このPCでは、まだお使いいただけません", texts)
        Assert.Contains(texts, Function(t) t.Contains("登録されていません"))
        ' The refusal has to be recorded in LicenseManager.Current as well as shown in the dialog.
        Assert.False(LicenseManager.Current.Allowed)
        ' The 終了する button has to end the program. Awaiting start completes only once Main returns,
        ' and mainRan then shows whether a main window was left open.
        Ui.Run(Sub() Button(dialog, "終了する").PerformClick())
        Await start
        Assert.False(mainRan)
    End Function

    <Fact>
    Public Async Function TypedKeyIsNormalisedSavedAndRefusedWithTheServersMessage() As Task
        Dim unused = StandIn.Site
        Dim settings As New AppSettings()
        Dim dialog = Ui.Run(Function()
                                ' The dialog is built over a fresh AppSettings, so the test can
                                ' later read back what the dialog wrote into that same object.
                                Dim f As New LicenseForm(settings, False)
                                f.Show()
                                Return f
                            End Function)
        Try
            Ui.Run(Sub()
                       ' The input has full-width letters, a full-width hyphen, lower case and a
                       ' trailing space. The asserts below expect OEB-AB12, which means the key is
                       ' narrowed, upper-cased and trimmed before it is saved.
                       Ui.Find(Of TextBox)(dialog).Single().Text = "ｏｅｂ－ab12 "
                       Button(dialog, "確認する").PerformClick()
                   End Sub)
            Dim message = Ui.Field(Of Label)(dialog, "_message")
            ' The check runs asynchronously, so the message label is polled until it carries the
            ' refusal text.
            Assert.True(Await Ui.WaitFor(Function() message.Text.Contains("登録されていません"), 15))
            ' The normalised key must end up in three places: the in-memory settings, the shown
            ' message, and the stored settings that SettingsStore.Load reads back.
            Assert.Equal("OEB-AB12", settings.License.Key)
            Assert.Contains("OEB-AB12", Ui.Run(Function() message.Text))
            Assert.Equal("OEB-AB12", SettingsStore.Load(Nothing).License.Key)
            Assert.Equal("invalid", settings.License.LastStatus)
        Finally
            ' The dialog is closed even when an assert fails. A leftover LicenseForm would still
            ' be listed among the open forms that later tests search.
            Ui.Run(Sub() dialog.Close())
        End Try
    End Function

    <Fact>
    Public Async Function UnreachableServerRefusesUnlessAnOkIsSavedWithinTheGraceDays() As Task
        Dim unused = StandIn.Site
        ' The old value is kept so the Finally block can restore it. The override points
        ' CheckAsync at port 1 on the loopback address, where the check cannot connect.
        Dim url = Environment.GetEnvironmentVariable("SYRAFEN_LICENSE_URL")
        Environment.SetEnvironmentVariable("SYRAFEN_LICENSE_URL", "http://127.0.0.1:1/license")
        Try
            ' Fresh settings hold no earlier ok, so the failed connection becomes a refusal whose
            ' message reports that communication failed.
            Dim never = Await LicenseManager.CheckAsync(New AppSettings())
            Assert.False(never.Allowed)
            Assert.Contains("通信できませんでした", never.Message)

            ' All dates below are built in UTC+9. For example, a check made 2 days ago, with an
            ' expiry 30 days ahead stored as a yyyy-MM-dd string, puts the saved ok within the
            ' grace days.
            Dim nowJst = DateTime.UtcNow.AddHours(9)
            Dim saved As New AppSettings()
            saved.License.LastStatus = "ok"
            saved.License.LastExpires = nowJst.AddDays(30).ToString("yyyy-MM-dd")
            saved.License.LastCheckedAt = nowJst.AddDays(-2)
            ' The URL is still unreachable, but the saved ok now lets the check pass, and it is
            ' marked as coming from the cache.
            Dim offline = Await LicenseManager.CheckAsync(saved)
            Assert.True(offline.Allowed AndAlso offline.FromCache)
            ' CheckAsync also publishes its decision. Assert.Same requires Current to be that
            ' exact object, not an equal copy.
            Assert.Same(offline, LicenseManager.Current)
            Assert.Contains("オフライン", LicenseManager.StatusText(nowJst))
            ' The expiry is 30 days after nowJst. With 30 days left nothing is near expiry, while
            ' 25 days later, with about 5 days left, it is. The threshold therefore lies between
            ' those two amounts.
            Assert.False(LicenseManager.IsNearExpiry(nowJst))
            Assert.True(LicenseManager.IsNearExpiry(nowJst.AddDays(25)))
        Finally
            ' Passing Nothing back deletes the variable, so a machine that had no override is left
            ' without one.
            Environment.SetEnvironmentVariable("SYRAFEN_LICENSE_URL", url)
        End Try
    End Function

    <Fact>
    Public Async Function PassingTheExpiryRechecksAndARefusalClosesTheMainWindow() As Task
        Using w = Await MainWindow.OpenAsync()
            ' The replaced decision is still allowed, but its expiry was yesterday. The open main
            ' window must notice this, check again, get a refusal and show the dialog without any
            ' other prompt.
            LicenseManager.Current = New LicenseDecision With {.Allowed = True, .Status = "ok", .Expires = StandIn.Today.AddDays(-1)}
            Dim dialog = Await Ui.WaitForForm(Of LicenseForm)(10)
            Assert.NotNull(dialog)
            Assert.False(LicenseManager.Current.Allowed)
            ' After 終了する the main window has to close itself and be disposed within the wait.
            Ui.Run(Sub() Button(dialog, "終了する").PerformClick())
            Assert.True(Await Ui.WaitFor(Function() w.Form.IsDisposed, 20))
        End Using
    End Function

End Class
