Imports System.Windows.Forms
Imports SyraFen.App

''' <summary>The main window, created behind the licence check as the tests do, against the race stand-in.</summary>
Public Class MainFormTests

    <Fact>
    Public Async Function ShowsTheDaysVenuesRacesAndOdds() As Task
        Dim unused = StandIn.Site
        Dim form = Ui.Run(Function()
                              Dim f As New MainForm()
                              f.Show()
                              Return f
                          End Function)
        Try
            Dim list = Ui.Run(Function() Ui.Field(Of RaceListView)(form, "_raceList"))
            Assert.True(Await Ui.WaitFor(Function() list.Items.Count > 0, 30), "no races listed")
            Ui.Run(Sub() list.SelectedIndex = 0)
            Dim grid = Ui.Run(Function() Ui.Field(Of OddsGrid)(form, "_grid"))
            Assert.True(Await Ui.WaitFor(Function() grid.Rows.Count > 0, 30), "no odds shown")
            Await Task.Delay(3000)
            Process.Start("import", "-window root /tmp/mainform.png").WaitForExit()
        Finally
            Ui.Run(Sub() form.Dispose())
        End Try
    End Function

End Class
