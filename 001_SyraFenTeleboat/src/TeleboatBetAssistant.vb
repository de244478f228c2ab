Imports SyraFen.Core.Purchase

''' <summary>
''' SubmittedVote decides the ledger state in PrepareAsync: True becomes Unknown, False becomes
''' Failed.
''' </summary>
Public NotInheritable Class TeleboatBetException
    Inherits Exception

    ''' <summary>テレボートの「投票する」を実際に押した後に失敗したか。</summary>
    Public ReadOnly Property SubmittedVote As Boolean

    Public Sub New(message As String, Optional submittedVote As Boolean = False)
        MyBase.New(message)
        Me.SubmittedVote = submittedVote
    End Sub

    Public Sub New(message As String, inner As Exception, Optional submittedVote As Boolean = False)
        MyBase.New(message, inner)
        Me.SubmittedVote = submittedVote
    End Sub

End Class

''' <summary>投票結果照会 1 行（券面は購入時に見ているので、成否と金額だけを対応づける）。</summary>
Public NotInheritable Class TeleboatBetResultLine
    Public Property Combination As String = ""
    Public Property AmountYen As Integer
    Public Property Accepted As Boolean             ' ○＝受付成功 / ×＝失敗
    Public Property ResultText As String = ""

End Class

''' <summary>
''' 投票の結果（確認画面の合計金額・契約番号・受付の明細）。
''' </summary>
Public NotInheritable Class TeleboatBetResult
    Public Property ConfirmTotalYen As Integer      ' 確認画面に出た合計金額
    Public Property Submitted As Boolean            ' 「投票する」を押したか
    Public Property ContractNo As String = ""
    Public Property AcceptedAmountYen As Integer    ' 受付済み（○）金額の合計
    Public Property AcceptedCount As Integer        ' 受付済み（○）の件数
    Public Property Lines As New List(Of TeleboatBetResultLine)

    ''' <summary>明細が 1 件以上あり、全件が○＝受付成功なら True。</summary>
    Public ReadOnly Property AllAccepted As Boolean
        Get
            ' The Count check matters because All returns True on an empty list. Without it,
            ' unread line details would count as full acceptance.
            Return Lines.Count > 0 AndAlso Lines.All(Function(l) l.Accepted)
        End Get
    End Property

End Class

Public NotInheritable Class TeleboatContractEntry
    Public Property ContractNo As String = ""
    Public Property ContractTime As String = ""
    Public Property Venue As String = ""
    Public Property TotalAmountYen As Integer
    Public Property PayoutAmountYen As Integer?
    Public Property Hit As Boolean

End Class

Public NotInheritable Class TeleboatAccountSnapshot
    Public Property LoggedIn As Boolean
    Public Property Balance As Integer?
    Public Property Contracts As IReadOnlyList(Of TeleboatContractEntry) = Array.Empty(Of TeleboatContractEntry)()

End Class

''' <summary>
''' <c>IBetAssistant</c> の実体。注文を <see cref="TeleboatBrowser.VoteAsync"/> に渡し、
''' テレボートがどこまで通ったかを台帳の状態に写し取る。
''' </summary>
Public NotInheritable Class TeleboatBetAssistant
    Implements IBetAssistant

    Private ReadOnly _browser As TeleboatBrowser
    Private ReadOnly _getCredentials As Func(Of TeleboatCredentials)

    Public Sub New(browser As TeleboatBrowser, getCredentials As Func(Of TeleboatCredentials))
        _browser = browser
        _getCredentials = getCredentials
    End Sub

    ''' <summary>
    ''' 投票実行の後、読み取った成立件数・契約番号から状態を決める。
    ''' 「注文どおりに成立した」と読めていれば投票済（受付番号つき）、
    ''' 食い違うときは要確認（自動再投票しない）とする。
    ''' </summary>
    Public Shared Function FromSubmitted(r As TeleboatBetResult, expectedCount As Integer) As BetPrepareResult
        Dim summary As String = $"成立 {r.AcceptedCount}件 {r.AcceptedAmountYen:#,0}円" &
            If(r.ContractNo <> "", $"（契約番号 {r.ContractNo}）", "")

        ' Line details win when they were read: there must be exactly one line per combination and
        ' every line must be ○. Example: orders with 2, 1 and 3 combinations give expectedCount 6,
        ' so six ○ lines means Confirmed and five means Unknown. With no lines, only
        ' AcceptedCount is compared.
        Dim accepted As Boolean = If(r.Lines.Count > 0,
            (r.Lines.Count = expectedCount AndAlso r.AllAccepted),
            (r.AcceptedCount = expectedCount))
        ' A zero AcceptedCount is tolerated when the lines already prove acceptance. A nonzero
        ' count that differs from expectedCount still falls through to Unknown.
        If accepted AndAlso (r.AcceptedCount = 0 OrElse r.AcceptedCount = expectedCount) Then
            Return New BetPrepareResult With {
                .Status = LedgerStatus.Confirmed, .TotalYen = r.ConfirmTotalYen,
                .ReceiptNo = r.ContractNo, .Message = summary}
        End If

        ' Lists only the lines marked ×. It is empty when the mismatch comes from line or accepted
        ' counts, and then that part of the message is omitted.
        Dim shortfalls As List(Of String) =
            r.Lines.Where(Function(l) Not l.Accepted).
            Select(Function(l) $"{l.Combination}（{l.ResultText}）").ToList()
        ' Unknown keeps the receipt number and confirm total so the user can check the
        ' purchase; nothing re-votes automatically.
        Return New BetPrepareResult With {
            .Status = LedgerStatus.Unknown, .TotalYen = r.ConfirmTotalYen,
            .ReceiptNo = r.ContractNo, .Message = $"注文どおりに成立しませんでした: {summary}／入れた点数 {expectedCount}件" &
                If(shortfalls.Count > 0, $"／成立しなかった: {String.Join(" ", shortfalls)}", "") &
                "（テレボートの照会で確かめてください）"}
    End Function

    Public Async Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), mode As VoteMode,
                                       ct As Threading.CancellationToken) As Task(Of BetPrepareResult) _
        Implements IBetAssistant.PrepareAsync

        Dim cred = _getCredentials()
        ' Fails before touching the browser.
        If cred Is Nothing OrElse Not cred.IsComplete Then
            Return New BetPrepareResult With {
                .Status = LedgerStatus.Failed,
                .Message = "テレボートのログイン情報が保存されていません（テレボート接続の画面で保存してください）"}
        End If

        Dim note As String = ""
        ' Downgrades the mode silently. The note then replaces the usual Prepared message.
        If mode <> VoteMode.PrepareOnly AndAlso Not cred.HasVotePassword Then
            ' 投票用パスワード未保存なら最後の「投票する」は自動で押せない。
            mode = VoteMode.PrepareOnly
            note = "投票用パスワードが保存されていないため、投票内容確認の画面で止めました" &
                "（テレボート接続の画面で保存すると、投票まで自動で行います）。"
        End If

        ' Counts combinations, not orders.
        Dim expectedCount As Integer = orders.Sum(Function(o) o.Combinations.Count)
        Try
            Dim confirm = Await _browser.VoteAsync(cred, orders, mode, ct).ConfigureAwait(False)
            Select Case mode
                Case VoteMode.PrepareOnly
                    Return New BetPrepareResult With {
                        .Status = LedgerStatus.Prepared, .TotalYen = confirm.ConfirmTotalYen,
                        .Message = If(note <> "", note,
                            $"入力済み（合計 {confirm.ConfirmTotalYen:#,0}円・投票はテレボートの画面で）")}
                Case VoteMode.DryRun
                    Return New BetPrepareResult With {
                        .Status = LedgerStatus.DryRun, .TotalYen = confirm.ConfirmTotalYen,
                        .Message = $"動作確認: 購入金額と投票用パスワードまで入れて、「投票する」は押していません（合計 {confirm.ConfirmTotalYen:#,0}円）"}
                ' Any other mode presses the vote button, so the outcome comes from the read-back
                ' counts.
                Case Else
                    Return FromSubmitted(confirm, expectedCount)
            End Select
        Catch ex As TeleboatBetException
            Return New BetPrepareResult With {
                .Status = If(ex.SubmittedVote, LedgerStatus.Unknown, LedgerStatus.Failed),
                .Message = ex.Message &
                    If(ex.SubmittedVote, "（買えたかどうかを、テレボートの照会（契約一覧）で確かめてください）", "")}
        End Try
    End Function

End Class
