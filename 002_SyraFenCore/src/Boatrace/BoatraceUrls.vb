' Builds the URLs the program uses for boat races from a date, a venue number (jcd) or a RaceKey.
' Site pages start from BaseUrl, which an environment variable can redirect. The live stream and
' player URLs use fixed hosts and ignore that override. Odds page paths come from
' OddsPageInfo.PathName, so only the query string is assembled here.
Imports SyraFen.Core.Models

Namespace Boatrace
    ''' <summary>
    ''' ボートレース関連の URL 組み立てを一元化するヘルパー。
    ''' 各公式ページパス名は OddsPageInfo が唯一の真実なので、ここでは組み立てに徹する。
    ''' </summary>
    Public Module BoatraceUrls
        Public Const DefaultBaseUrl As String = "https://www.boatrace.jp"
        Public Const BaseUrlVariable As String = "SYRAFEN_BOATRACE_URL"

        ''' <summary>サイトの URL。環境変数で上書き可（テスト時）</summary>
        Public ReadOnly Property BaseUrl As String
            Get
                ' The variable is read on every access, so a change takes effect on the next URL
                ' built; a blank or missing value falls back to DefaultBaseUrl.
                Dim url = Environment.GetEnvironmentVariable(BaseUrlVariable)
                If String.IsNullOrWhiteSpace(url) Then Return DefaultBaseUrl
                ' Surrounding spaces and all trailing slashes are removed so the appended
                ' "/owpc/..." paths never produce a double slash; a value ending in "//" loses
                ' both slashes.
                Return url.Trim().TrimEnd("/"c)
            End Get
        End Property

        ''' <summary>
        ''' Index 0 is empty so a venue number can index the array directly; LivePlayer appends the
        ''' entry right after the two-digit number.
        ''' </summary>
        Private ReadOnly PlayerStadiums As String() = {
            "", "kiryu", "toda", "edogawa", "heiwajima", "tamagawa", "hamanako",
            "gamagori", "tokoname", "tsu", "mikuni", "biwako", "suminoe", "amagasaki",
            "naruto", "marugame", "kojima", "miyajima", "tokuyama", "shimonoseki",
            "wakamatsu", "ashiya", "fukuoka", "karatsu", "omura"
        }

        Public Function RaceIndexOfDay(raceDate As Date) As String
            Return $"{BaseUrl}/owpc/pc/race/index?hd={raceDate:yyyyMMdd}"
        End Function

        Public Function VenueRaces(raceDate As Date, jcd As Integer) As String
            ' The "00" format zero-pads the venue number, so jcd 5 becomes "05"; the same padding
            ' is used by LiveStream and LivePlayer.
            Return $"{BaseUrl}/owpc/pc/race/raceindex?jcd={jcd:00}&hd={raceDate:yyyyMMdd}"
        End Function

        Public Function Odds(race As RaceKey, page As OddsPage) As String
            Return $"{BaseUrl}/owpc/pc/race/{OddsPageInfo.PathName(page)}" &
                   $"?rno={race.RaceNo}&jcd={race.JcdText}&hd={race.Hd}"
        End Function

        Public Function RaceCard(race As RaceKey) As String
            Return $"{BaseUrl}/owpc/pc/race/racelist?rno={race.RaceNo}&jcd={race.JcdText}&hd={race.Hd}"
        End Function

        Public Function LiveStream(jcd As Integer) As String
            Return $"https://race.boatcast.jp/?jo={jcd:00}"
        End Function

        Public Function LivePlayer(jcd As Integer) As String
            ' Rejects venue numbers outside 1 to VenueCatalog.VenueCount before they are used as
            ' an index into PlayerStadiums.
            If jcd < 1 OrElse jcd > VenueCatalog.VenueCount Then Throw New ArgumentOutOfRangeException(NameOf(jcd))
            Return $"https://front.player.boatrace-cdn.jp/player/live?service=boatcast" &
                   $"&stadium={jcd:00}{PlayerStadiums(jcd)}" &
                   "&sourceType=mix&dvr=1&audioMode=0&autoplay=1&bitrate=low"
        End Function

        Public Function PayoutList(raceDate As Date) As String
            Return $"{BaseUrl}/owpc/pc/race/pay?hd={raceDate:yyyyMMdd}"
        End Function

        Public Function RaceResultPage(race As RaceKey) As String
            Return $"{BaseUrl}/owpc/pc/race/raceresult?rno={race.RaceNo}&jcd={race.JcdText}&hd={race.Hd}"
        End Function

        Public Function RacerPhoto(toban As String) As String
            ' toban is inserted verbatim, without escaping.
            Return $"{BaseUrl}/racerphoto/{toban}.jpg"
        End Function

        Public Function BeforeInfo(race As RaceKey) As String
            Return $"{BaseUrl}/owpc/pc/race/beforeinfo?rno={race.RaceNo}&jcd={race.JcdText}&hd={race.Hd}"
        End Function
    End Module
End Namespace
