' Maps each odds page to its site path segment, to the bet types and section headings it contains,
' and back from a bet type to its page. BoatraceUrls.Odds takes the path from PathName. Sections
' pairs each bet type with the heading under which its table appears on the page. The two lists
' hold the same five pages and differ only in order.
Imports System.Collections.Generic
Imports SyraFen.Core.Models

Namespace Boatrace
    ''' <summary>
    ''' オッズページ（URLパス名）ごとのマッピング。
    ''' boatrace.jp の URL と、各ページ内で BetType がどの見出し (&lt;h3&gt;) の下に
    ''' 掲載されているかをまとめた唯一の定義。ページ数の増減はここだけで吸収する。
    ''' </summary>
    Public Module OddsPageInfo

        ''' <summary>
        ''' Lists the pages in declaration order; FocusFetchOrder below holds the same five with
        ''' WinPlace moved up to second place.
        ''' </summary>
        Public ReadOnly AllPages As IReadOnlyList(Of OddsPage) =
            {OddsPage.Trifecta, OddsPage.Trio, OddsPage.ExactaQuinella, _
             OddsPage.QuinellaPlace, OddsPage.WinPlace}

        Public ReadOnly FocusFetchOrder As IReadOnlyList(Of OddsPage) =
            {OddsPage.Trifecta, OddsPage.WinPlace, OddsPage.ExactaQuinella, _
             OddsPage.Trio, OddsPage.QuinellaPlace}

        ''' <summary>boatrace.jp 側の URL パス名 (odds3t / odds2tf など)。</summary>
        Public Function PathName(page As OddsPage) As String
            Select Case page
                Case OddsPage.Trifecta : Return "odds3t"
                Case OddsPage.Trio : Return "odds3f"
                Case OddsPage.ExactaQuinella : Return "odds2tf"
                Case OddsPage.QuinellaPlace : Return "oddsk"
                Case OddsPage.WinPlace : Return "oddstf"
                ' Any value outside the five named pages throws here rather than producing a URL
                ' with an empty path.
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(page))
            End Select
        End Function

        ''' <summary>
        ''' ページ内に掲載されているセクション (BetType と &lt;h3&gt; 見出し) の一覧。
        ''' 1 ページに 1 つのものもあれば、2連単/2連複のように複数のものもある。
        ''' </summary>
        Public Function Sections(page As OddsPage) As IReadOnlyList( _
                Of (BetType As BetType, Heading As String))
            Select Case page
                Case OddsPage.Trifecta
                    Return {(BetType.Trifecta, "3連単オッズ")}
                Case OddsPage.Trio
                    Return {(BetType.Trio, "3連複オッズ")}
                Case OddsPage.ExactaQuinella
                    ' Two sections share this page, so callers must handle more than one entry;
                    ' WinPlace likewise returns both Win and Place.
                    Return {(BetType.Exacta, "2連単オッズ"), _
                            (BetType.Quinella, "2連複オッズ")}
                Case OddsPage.QuinellaPlace
                    Return {(BetType.QuinellaPlace, "拡連複オッズ")}
                Case OddsPage.WinPlace
                    Return {(BetType.Win, "単勝オッズ"), _
                            (BetType.Place, "複勝オッズ")}
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(page))
            End Select
        End Function

        ''' <summary>BetType から属するページを逆引き。</summary>
        Public Function PageOf(bt As BetType) As OddsPage
            ' Acts as the inverse of Sections: every bet type listed there maps back to the page
            ' that lists it.
            Select Case bt
                Case BetType.Trifecta : Return OddsPage.Trifecta
                Case BetType.Trio : Return OddsPage.Trio
                Case BetType.Exacta, BetType.Quinella : Return OddsPage.ExactaQuinella
                Case BetType.QuinellaPlace : Return OddsPage.QuinellaPlace
                ' Win, Place and any other value fall through to WinPlace, so unlike PathName and
                ' Sections this never throws.
                Case Else : Return OddsPage.WinPlace
            End Select
        End Function

    End Module
End Namespace
