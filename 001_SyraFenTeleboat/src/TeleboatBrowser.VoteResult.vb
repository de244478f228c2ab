' Recognises the betting result page, reads the error popup text and parses the result page into a
' TeleboatBetResult through Playwright locators. IsResultPageAsync and PopupTextAsync are shared,
' stateless checks on a page. ReadResultAsync first fills the header totals, then adds one line
' per bet, and logs a summary at the end. ReadResultAsync does not check the page type itself.
Imports Microsoft.Playwright

Partial Public NotInheritable Class TeleboatBrowser

    ''' <summary>
    ''' 現在のページが結果を含むページ（result.do）かどうかを判定する。
    ''' </summary>
    Private Shared Async Function IsResultPageAsync(page As IPage) As Task(Of Boolean)
        ' The result heading is checked first, and the screen id is only a fallback.
        If Await page.Locator("#voteHeadArea h3:has-text('投票結果')").CountAsync() > 0 Then
            Return True
        End If

        Dim screenId = page.Locator("#screenId")
        ' With no #screenId element, the page is not treated as a result page.
        If Await screenId.CountAsync() = 0 Then Return False
        Dim id = (Await screenId.InnerTextAsync()).Trim()
        ' Ordinal prefix match, so any id starting with either code counts.
        Return id.StartsWith("E629", StringComparison.Ordinal) OrElse id.StartsWith("E729", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' エラー画面（#errorPop）のタイトルとエラーメッセージ本体を連結して返す。
    ''' なければ空文字。判定（タイトル検索）・ログ出力の両方から使う。
    ''' </summary>
    Private Shared Async Function PopupTextAsync(page As IPage) As Task(Of String)
        Try
            Dim lines As New List(Of String)()
            ' The title comes before the message, so the joined text reads title then body, and
            ' only the first match of each selector is used.
            For Each selector As String In {"#errorPop h1", "#errorPop .errorTxt"}
                Dim loc = page.Locator(selector)
                If Await loc.CountAsync() > 0 Then
                    lines.Add((Await loc.First.InnerTextAsync()).Trim())
                End If
            Next

            ' Blank parts are dropped, so there is no stray space, and the result is empty when
            ' neither part exists.
            Return String.Join(" ", lines.Where(Function(line) line.Length > 0))
        Catch ex As PlaywrightException
            ' Any PlaywrightException gives an empty string instead of propagating.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 結果ページ（result.do）の投票結果テーブルをパースして返す。
    ''' </summary>
    Private Async Function ReadResultAsync(page As IPage) As Task(Of TeleboatBetResult)
        Dim result As New TeleboatBetResult()

        Dim headerRows = page.Locator("#confirmationArea .establishmentBox table tr")
        Dim rowCount = Await headerRows.CountAsync()
        For i As Integer = 0 To rowCount - 1
            Dim row = headerRows.Nth(i)
            ' Rows lacking either a th or a td cell are skipped before First is read.
            If Await row.Locator("th").CountAsync() = 0 OrElse Await row.Locator("td").CountAsync() = 0 Then Continue For

            Dim label = (Await row.Locator("th").First.InnerTextAsync()).Trim()
            Dim value = (Await row.Locator("td").First.InnerTextAsync()).Trim()
            ' Labels are matched by substring, and the first matching case wins.
            Select Case True
                Case label.Contains("契約番号")
                    result.ContractNo = value
                Case label.Contains("購入成立金額")
                    ' For example, "1,200円" becomes "1200" and then 1200, while unparsable text
                    ' leaves the field at 0.
                    Dim num = value.Replace("円", "").Replace(",", "")
                    Integer.TryParse(num, result.AcceptedAmountYen)
                Case label.Contains("購入成立ベット数")
                    Dim num = value.Replace("件", "").Replace(",", "")
                    Integer.TryParse(num, result.AcceptedCount)
            End Select
        Next

        ' Only rows with an index cell are bet lines, so header rows are excluded.
        Dim dataRows = page.Locator("#voteListArea .voteListAreaInner table tr:has(td.indexNo)")
        Dim lineCount = Await dataRows.CountAsync()
        For i As Integer = 0 To lineCount - 1
            Dim row = dataRows.Nth(i)
            Dim combination = (Await row.Locator("td.col5").InnerTextAsync()).Trim()
            Dim amountText = (Await row.Locator("td.col6").InnerTextAsync()).Trim()
            Dim resultText = (Await row.Locator("td.col10").InnerTextAsync()).Trim()

            Dim amount As Integer
            ' An unparsable amount becomes 0.
            Integer.TryParse(amountText.Replace("円", "").Replace(",", ""), amount)

            ' A line is accepted only when its status text exactly equals 成立.
            result.Lines.Add(New TeleboatBetResultLine() With {
                .Combination = combination,
                .AmountYen = amount,
                .Accepted = (resultText = "成立"),
                .ResultText = resultText
            })
        Next

        ' Amounts are shown with thousands separators (1200 as "1,200"), and non-accepted lines
        ' are appended with their status in parentheses.
        Log($"投票結果: 契約番号 {result.ContractNo}  成立 {result.AcceptedCount}件 {result.AcceptedAmountYen:#,0}円" _
            & If(result.Lines.Any(Function(l) Not l.Accepted),
                $"  成立しなかった行: {String.Join(" ", result.Lines.Where(Function(l) Not l.Accepted).Select(Function(l) $"{l.Combination}（{l.ResultText}）"))}",
                ""), False)
        Return result
    End Function

End Class
