' Drives the Teleboat betting page through Playwright so that a given venue, race, bet type and
' the normal betting mode are selected. Each helper first reads the page's current state, from the
' venue title text or a "current" class, and clicks only when that state differs. It then waits
' for a selector that confirms the change, so a selection that never appears ends in a Playwright
' timeout rather than a silent mismatch.
Imports System.Text.Json
Imports Microsoft.Playwright
Imports SyraFen.Core.Models

Partial Public NotInheritable Class TeleboatBrowser

    ''' <summary>
    ''' An empty venue title is taken to mean the venue list is showing, so the venue is picked from
    ''' that list; otherwise the page's change dialog is used to switch venues.
    ''' </summary>
    Private Async Function SelectJyoAsync(page As IPage, jyoCode As Integer, ct As Threading.CancellationToken) As Task
        Dim name = VenueCatalog.VenueName(jyoCode)
        Dim cur = Await ReadVenueTitleAsync(page)
        If cur = name Then Return
        If cur.Length = 0 Then
            ' Codes are zero-padded to two digits, so jyoCode 4 gives "li#jyo04".
            Dim listed = page.Locator($"li#jyo{jyoCode:00}")
            If Await listed.CountAsync() = 0 Then
                Throw New TeleboatBetException($"テレボートの開催一覧に{name}がありません。", False)
            End If
            ' A listed venue carrying the borderNone class is treated as not on sale, and this is
            ' checked before any click.
            If Await page.Locator($"li#jyo{jyoCode:00}.borderNone").CountAsync() > 0 Then
                Throw New TeleboatBetException($"{name}は今テレボートで発売していません（開催一覧でグレー表示）。", False)
            End If
            Log($"開催一覧から場を選びます: {name}", False)
            Await listed.Locator("a").First.ClickAsync()
        Else
            Log($"場を変更します: {name}（現在: {cur}）", False)
            Dim chg = page.Locator("#boatraceChnage a")
            Await chg.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 15000})
            Await chg.ClickAsync()
            Dim item = page.Locator($"#j{jyoCode:00}")
            Await item.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
            Await item.ClickAsync()
            Await page.Locator("#jyoChange").ClickAsync()
        End If
        ' Both branches end here: the switch counts as done only once the title h2 shows the
        ' expected venue name.
        Await page.Locator($"#boatraceTitle h2:has-text('{name}')").WaitForAsync(New LocatorWaitForOptions With {.Timeout = 15000})
    End Function

    Private Async Function SelectRaceAsync(page As IPage, raceNo As Integer, ct As Threading.CancellationToken) As Task
        Dim sel = $"#selRaceNo{raceNo:00}"
        Dim el = page.Locator(sel)
        Await el.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
        Dim cls = Await el.GetAttributeAsync("class")
        ' A missing class attribute is treated as not selected, so the tab is clicked.
        If Not (cls IsNot Nothing AndAlso cls.Contains("current")) Then
            Log($"レースを変更します: {raceNo}R", False)
            Await el.ClickAsync()
            Await page.Locator($"{sel}.current").WaitForAsync(New LocatorWaitForOptions With {.Timeout = 10000})
        End If
    End Function

    Private Async Function SelectBetTypeAsync(page As IPage, betType As BetType, ct As Threading.CancellationToken) As Task
        Dim sel = $"#betkati{KachishikiCode(betType)}"
        Dim tab = page.Locator(sel)
        Await tab.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
        Dim cls = Await tab.GetAttributeAsync("class")
        If Not (cls IsNot Nothing AndAlso cls.Contains("current")) Then
            Await tab.ClickAsync()
            Await page.Locator($"{sel}.current").WaitForAsync(New LocatorWaitForOptions With {.Timeout = 10000})
        End If
    End Function

    Private Async Function SelectNormalModeAsync(page As IPage, ct As Threading.CancellationToken) As Task
        Dim normalModeTab = page.Locator("#betway1")
        Await normalModeTab.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
        Dim cls = Await normalModeTab.GetAttributeAsync("class")
        If Not (cls IsNot Nothing AndAlso cls.Contains("current")) Then
            Await normalModeTab.ClickAsync()
        End If
        ' Runs even when no click happened, so the method returns only once the betting table is
        ' visible.
        Await page.Locator("#regTable").WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
    End Function

End Class
