Imports SyraFen.Core.Settings

''' <summary>起動：ライセンスを確かめ、使えるときだけメイン画面を開く。更新を適用したら起動し直す。</summary>
Friend Module Program

    ''' <summary>更新を適用したので、閉じたあとに起動し直す。</summary>
    Public Property RestartAfterUpdate As Boolean

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim settings = SettingsStore.Load(Nothing)
        ' Blocks on the license check before any window exists; exceptions inside its request are
        ' turned into a decision rather than thrown here.
        Dim decision = LicenseManager.CheckAsync(settings).GetAwaiter().GetResult()
        ' Saved every time, because CheckAsync records its result in settings.License.
        SettingsStore.Save(settings, Nothing)
        If Not decision.Allowed Then
            Using form As New LicenseForm(settings, True)
                ' Anything but OK from the license form ends the program without opening the main
                ' window.
                If form.ShowDialog() <> DialogResult.OK Then Return
            End Using
        End If

        Application.Run(New MainForm())

        ' Application.Run returns once the main form closes, so the new process is started while
        ' this one is exiting.
        If RestartAfterUpdate Then
            Process.Start(New ProcessStartInfo(Application.ExecutablePath) With {.UseShellExecute = False})
        End If
    End Sub

End Module
