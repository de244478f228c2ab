Imports System.Net.Http
Imports System.Threading
Imports SyraFen.Core.Updates

''' <summary>このアプリの更新：バージョンの表示、確認、ダウンロード・検証・適用の案内。</summary>
Friend Module AppUpdate

    ''' <summary>このアプリのバージョン。</summary>
    Public ReadOnly Property CurrentVersion As Version
        Get
            ' The version stamped on this assembly, passed through AppVersion.Normalize;
            ' LicenseManager sends this same value to the license server.
            Return AppVersion.Normalize(GetType(AppUpdate).Assembly.GetName().Version)
        End Get
    End Property

    ''' <summary>「Ver 1.0.0　ライセンス有効（…）」のような表示。</summary>
    Public Function VersionText(now As Date) As String
        ' The license part is whatever LicenseManager.Current holds at call time, so the text
        ' changes after each license check.
        Return $"Ver {AppVersion.ToDisplay(CurrentVersion)}　{LicenseManager.StatusText(now)}"
    End Function

    Public Async Function CheckAsync(ct As CancellationToken) As Task(Of UpdateCheckResult)
        ' A new client per check, disposed when the check ends; the 20-second timeout bounds the
        ' whole request.
        Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
            Return Await UpdateChecker.CheckAsync(http, CurrentVersion, ct).ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>確認の失敗（通信・タイムアウト・マニフェストの読み違い）か。</summary>
    Public Function IsCheckFailure(ex As Exception) As Boolean
        ' HttpClient reports its timeout as TaskCanceledException, so timeouts fall under this
        ' test alongside network, JSON and IO errors; any other exception type returns False.
        Return TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException OrElse
               TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is IO.IOException
    End Function

    ''' <summary>
    ''' 更新を勧め、承諾されたらダウンロード・検証・適用まで行う。適用できたら True（呼び出し側が再起動する）。
    ''' 自動で適用できない更新（最低バージョン未満・URL やハッシュが不正）は、その旨を伝えて False。
    ''' </summary>
    Public Function OfferAndInstall(owner As IWin32Window, result As UpdateCheckResult) As Boolean
        Dim latest = AppVersion.ToDisplay(result.LatestVersion)
        ' An update that cannot be applied automatically only gets an information box; nothing is
        ' downloaded.
        If Not result.CanAutoUpdate Then
            MessageBox.Show(owner, $"新しいバージョン {latest} がありますが、このバージョン（{AppVersion.ToDisplay(result.CurrentVersion)}）からは自動で更新できません。配布ページから入れ直してください。",
                            "更新", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        ' Any answer other than Yes, including closing the box, declines the update.
        If MessageBox.Show(owner, $"新しいバージョン {latest} があります。今すぐ更新しますか？{Environment.NewLine}（更新が終わるとアプリを再起動します）",
                           "更新", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
        Using progress As New UpdateProgressForm(result)
            ' ShowDialog returns only when the form closes itself after the install finished or
            ' failed.
            progress.ShowDialog(owner)
            If progress.Failure IsNot Nothing Then
                MessageBox.Show(owner, $"更新できませんでした（何も変えていません）。{Environment.NewLine}{progress.Failure.Message}", "更新", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
        End Using
        ' Reaching here means download, hash check and extraction all finished without an
        ' exception.
        Return True
    End Function

    ''' <summary>ダウンロード・検証・適用の進み具合を出しながら更新する小窓。</summary>
    Private NotInheritable Class UpdateProgressForm
        Inherits Form

        Private ReadOnly _result As UpdateCheckResult
        Private ReadOnly _label As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        Public Property Failure As Exception

        Public Sub New(result As UpdateCheckResult)
            _result = result
            Text = "更新"
            Theme.StyleForm(Me)
            Size = New Size(420, 140)
            FormBorderStyle = FormBorderStyle.FixedDialog
            ' With no control box the window has no close button, so it stays open until OnShown
            ' calls Close.
            ControlBox = False
            StartPosition = FormStartPosition.CenterParent
            Controls.Add(_label)
        End Sub

        Protected Overrides Async Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ' Progress(Of T) captures the synchronization context current when it is built here in
            ' OnShown, so the lambda may set the label even though the installer reports from
            ' threads other than the UI thread.
            Dim report As New Progress(Of UpdateProgress)(
                Sub(p)
                    Select Case p.Stage
                        ' Integer division by 1024 gives whole kilobytes; e.g. 1,536,000 bytes
                        ' shows "1,500 KB", and the total is appended only when the server sent a
                        ' length.
                        Case UpdateStage.Downloading : _label.Text = $"ダウンロードしています… {p.DoneBytes \ 1024:#,0} KB" & If(p.TotalBytes > 0, $" / {p.TotalBytes \ 1024:#,0} KB", "")
                        Case UpdateStage.Verifying : _label.Text = "ファイルを確かめています…"
                        Case Else : _label.Text = "更新を適用しています…"
                    End Select
                End Sub)
            Try
                Using http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(5)}
                    ' CancellationToken.None means the install cannot be cancelled, leaving the
                    ' five-minute timeout as the only limit; the await keeps the UI context, so
                    ' Close below runs on the UI thread.
                    Await UpdateInstaller.DownloadVerifyApplyAsync(http, _result, AppDomain.CurrentDomain.BaseDirectory, report, CancellationToken.None)
                End Using
            Catch ex As Exception
                ' Every exception is stored instead of raised, since an Async Sub has no caller to
                ' receive it; OfferAndInstall reads Failure once the dialog has closed.
                Failure = ex
            End Try
            Close()
        End Sub
    End Class

End Module
