' Immutable outcome of one update check: the constructor normalizes the running version and parses
' the manifest version once, and IsNewer and CanAutoUpdate derive their answers from those two
' values.
Namespace Updates

    ''' <summary>UpdateChecker が返す結果</summary>
    Public NotInheritable Class UpdateCheckResult

        Public Sub New(manifest As UpdateManifest, currentVersion As Version)
            _Manifest = manifest
            _CurrentVersion = AppVersion.Normalize(currentVersion)
            ' An empty or malformed manifest version leaves LatestVersion as Nothing, which makes
            ' IsNewer false.
            _LatestVersion = AppVersion.Parse(manifest.Version)
        End Sub

        Private _Manifest As UpdateManifest
        Public ReadOnly Property Manifest As UpdateManifest
            Get
                Return _Manifest
            End Get
        End Property

        Private _CurrentVersion As Version
        Public ReadOnly Property CurrentVersion As Version
            Get
                Return _CurrentVersion
            End Get
        End Property

        Private _LatestVersion As Version
        Public ReadOnly Property LatestVersion As Version
            Get
                Return _LatestVersion
            End Get
        End Property

        ''' <summary>最新バージョンが現在より新しいか（正規化後の比較）</summary>
        Public ReadOnly Property IsNewer As Boolean
            Get
                Return LatestVersion IsNot Nothing AndAlso LatestVersion > CurrentVersion
            End Get
        End Property

        ''' <summary>
        ''' 自動アップデート可能か。
        ''' 全部満たす必要: IsNewer / URL/SHA256 が健全 / MinVersion を満たしている
        ''' </summary>
        Public ReadOnly Property CanAutoUpdate As Boolean
            Get
                If Not IsNewer Then Return False
                If Not IsWebUrl(Manifest.UpdateZipUrl) OrElse Not UpdateInstaller.IsSha256Hex(Manifest.UpdateZipSha256) Then Return False
                Dim minV = AppVersion.Parse(Manifest.MinVersion)
                Return minV Is Nothing OrElse CurrentVersion >= minV
            End Get
        End Property

        Private Shared Function IsWebUrl(url As String) As Boolean
            Dim u As Uri = Nothing
            ' Accepts only absolute http or https URLs; relative paths and other schemes fail.
            Return Uri.TryCreate(url, UriKind.Absolute, u) _
                AndAlso (u.Scheme = Uri.UriSchemeHttps OrElse u.Scheme = Uri.UriSchemeHttp)
        End Function
    End Class

End Namespace
