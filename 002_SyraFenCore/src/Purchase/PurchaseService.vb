' Coordinates a manual purchase from start to finish. It checks the safety rules and the ledger
' for repeats, hands the orders to the assistant in the mode that settings allow, records one
' ledger entry per order and reports each step through LogMessage. PrepareBatchAsync is serialized
' by a single-slot semaphore, so only one batch runs at a time, while CheckBatch can also be
' called on its own for display. If the assistant throws during a real submission, the outcome is
' recorded as unknown rather than failed, because the bet may already have been placed.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Threading
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models

Namespace Purchase

    ''' <summary>手動投票の入力・安全規則・テレボートへの投票を仲立ちする</summary>
    Public NotInheritable Class PurchaseService

        Private ReadOnly _settings As PurchaseSettings
        Private ReadOnly _ledger As PurchaseLedger
        Private ReadOnly _guard As PurchaseGuard
        Private ReadOnly _assistant As IBetAssistant
        Private ReadOnly _clock As IClock
        ''' <summary>
        ''' Capacity of one; held for the whole of PrepareBatchAsync and read by IsBusy.
        ''' </summary>
        Private ReadOnly _single As New SemaphoreSlim(1, 1)

        ''' <summary>状況を伝えるためのイベント</summary>
        Public Event LogMessage As EventHandler(Of PurchaseLogEventArgs)

        ''' <summary>投票サービスを生成する</summary>
        Public Sub New(settings As PurchaseSettings, ledger As PurchaseLedger, assistant As IBetAssistant, clock As IClock)
            _settings = settings
            _ledger = ledger
            _assistant = assistant
            _clock = clock
            ' The guard receives the same settings and clock objects, so later changes to settings
            ' are seen by both.
            _guard = New PurchaseGuard(settings, clock)
        End Sub

        ''' <summary>安全規則の判定 (UI からの手動投票の実施可否を表示するため)</summary>
        Public ReadOnly Property Guard As PurchaseGuard
            Get
                Return _guard
            End Get
        End Property

        ''' <summary>現在の実行モード</summary>
        Public ReadOnly Property Mode As VoteMode
            Get
                Return _settings.CurrentMode()
            End Get
        End Property

        ''' <summary>
        ''' 複数の買い目をまとめて判定する
        ''' 安全規則に加えて、このレースで台帳に投票済みの可能性がある買い目が含まれていれば理由に加える。
        ''' </summary>
        ''' <param name="orders">購入する買い目一覧</param>
        ''' <param name="race">対象のレース</param>
        ''' <param name="balanceYen">残高金額</param>
        Public Function CheckBatch(orders As IReadOnlyList(Of BetOrder), race As RaceInfo, Optional balanceYen As Integer? = Nothing) As GuardResult
            Dim r = _guard.CheckBatch(orders, race, balanceYen)
            ' In PrepareOnly mode nothing is submitted, so the ledger check is skipped and only
            ' the guard's result is returned.
            If orders Is Nothing OrElse orders.Count = 0 OrElse _settings.CurrentMode = VoteMode.PrepareOnly Then Return r
            ' Only the first order's race is used, both to pick the ledger day and to match
            ' entries.
            Dim op = orders(0).Race.ToString()

            ' Builds the set of "bet type name + combination" strings for every ledger entry of
            ' this race that MayBeVoted marks; the proposed strings below use the same format, so
            ' the two can be compared directly.
            Dim logged = (
                            From e In _ledger.Entries(orders(0).Race.RaceDate)
                            Where e.Race = op AndAlso e.MayBeVoted
                            From x In e.Combinations.Select(
                                Function(c) $"{BetTypeInfo.DisplayName(e.BetType)} {c}")
                            Select x
                    ).ToHashSet(StringComparer.Ordinal)
            ' 今回の入力で指定されている組み合わせのうち、台帳にあるもの
            Dim proposed As List(Of String) = (
                            From o In orders
                            From x In o.Combinations.Select(
                                Function(c) $"{BetTypeInfo.DisplayName(o.BetType)} {c}")
                            Select x
                    ).Where(Function(x) logged.Contains(x)).Distinct().ToList()
            ' For example, a logged 1-2 and a new order with the same bet type and 1-2 give one
            ' match; at most five matches are listed, with a trailing marker when there are more.
            If proposed.Count > 0 Then
                r.Reasons.Add(($"このレースですでに投票した買い目が入っています（" &
                        $"{String.Join("、", proposed.Take(5))}{If(proposed.Count > 5, " ほか", "")}。" &
                        $"要確認の記録は、テレボートの照会で確かめてください）"))
            End If
            Return r
        End Function

        ''' <summary>投票処理中か</summary>
        Public ReadOnly Property IsBusy As Boolean
            Get
                ' CurrentCount is zero exactly while a batch holds the semaphore.
                Return _single.CurrentCount = 0
            End Get
        End Property


        ''' <summary>ログメッセージ発生</summary>
        Private Sub Log(message As String, isError As Boolean)
            RaiseEvent LogMessage(Me, New PurchaseLogEventArgs With {
                .Time = _clock.Now,
                .Message = message,
                .IsError = isError
            })
        End Sub


        ''' <summary>
        ''' 手動の投票注文を処理する
        ''' </summary>
        ''' <param name="orders">購入する買い目一覧</param>
        ''' <param name="race">対象のレース</param>
        ''' <param name="balanceYen">残高金額</param>
        ''' <param name="ct">キャンセル</param>
        ''' <returns>台帳へ記録されたエントリ一覧</returns>
        Public Async Function PrepareBatchAsync(orders As IReadOnlyList(Of BetOrder), race As RaceInfo, ct As CancellationToken, Optional balanceYen As Integer? = Nothing) As Task(Of IReadOnlyList(Of LedgerEntry))
            ' Cancellation while waiting throws before the Try, so Release in Finally is only
            ' reached once the slot has actually been taken.
            Await _single.WaitAsync(ct).ConfigureAwait(False)
            Try
                ' === 安全規則を確認し、却下時の理由を通知 ===
                Dim guardResult = CheckBatch(orders, race, balanceYen)
                Dim summary = If(orders IsNot Nothing AndAlso orders.Count > 0, String.Join(" + ", orders.Select(Function(o) o.Describe())), "（買い目なし）")
                ' A rejected batch is logged with all its reasons and returns an empty list
                ' without calling the assistant or writing to the ledger.
                If Not guardResult.Allowed Then
                    Log($"テレボートに入れませんでした: {summary} 理由: {String.Join(" / ", guardResult.Reasons)}", True)
                    Return Array.Empty(Of LedgerEntry)()
                End If

                ' 注文の生成時刻を記録する
                Dim createdAt = _clock.Now
                ' Every order in the batch gets the same creation time.
                For Each order In orders
                    order.CreatedAt = createdAt
                Next

                ' === 実行モードを決め、通知 ===
                Dim currentMode = _settings.CurrentMode()
                Log(
                    If(currentMode = VoteMode.Submit, $"テレボートで投票します: {summary}",
                        If(currentMode = VoteMode.DryRun,
                            $"テレボートに入れます（動作確認。投票はしません）: {summary}",
                            $"テレボートに入力します: {summary}")),
                            False)

                ' === アシストで入力し、結果を受け取る ===
                Dim prepared As BetPrepareResult
                Try
                    prepared = Await _assistant.PrepareAsync(orders, currentMode, ct).ConfigureAwait(False)
                Catch ex As Exception
                    ' In Submit mode a failure may come after the bet was placed, so the status is
                    ' Unknown; in other modes nothing was submitted, so it is Failed. Either way
                    ' the batch still goes on to be recorded.
                    prepared = New BetPrepareResult With {
                        .Status = If(currentMode = VoteMode.Submit, LedgerStatus.Unknown, LedgerStatus.Failed),
                        .Message = ex.Message & If(currentMode = VoteMode.Submit, "（買えたかどうかを、テレボートの照会で確かめてください）", "")
                    }
                End Try

                ' === 台帳への記録 ===
                Dim recorded As New List(Of LedgerEntry)
                For Each order In orders
                    ' Every entry carries the same status, message and receipt number from the
                    ' single batch result; IsDryRun is taken from the returned status, not from
                    ' the requested mode.
                    Dim entry = PurchaseLedger.FromOrder(
                            order,
                            prepared.Status = LedgerStatus.DryRun,
                            prepared.Status,
                            _clock.Now())
                    entry.Message = prepared.Message
                    entry.ReceiptNo = prepared.ReceiptNo
                    ' Entries are written one at a time; if Append throws, the entries already
                    ' written stay in the ledger, and the exception propagates after the semaphore
                    ' is released.
                    _ledger.Append(entry)
                    recorded.Add(entry)
                Next

                ' Any status not listed here, including Failed, falls through to the error log.
                Select Case prepared.Status
                    Case LedgerStatus.Confirmed
                        Log(
                            $"投票しました（成立。合計 {prepared.TotalYen:#,0}円{If(prepared.ReceiptNo <> "", "・契約番号 " & prepared.ReceiptNo, "")}）。{prepared.Message}",
                            False)
                    Case LedgerStatus.Unknown
                        Log(
                            $"[要確認] 投票の成立を確かめられませんでした。テレボートの照会で確かめてください: {prepared.Message}",
                            True)
                    Case LedgerStatus.DryRun
                        Log(
                            $"[動作確認] 投票用パスワードまで入れて止めました（合計 {prepared.TotalYen:#,0}円。投票はしていません）。",
                            False)
                    Case LedgerStatus.Prepared
                        Log(
                            $"投票内容確認の画面まで入力しました（合計 {prepared.TotalYen:#,0}円）。{prepared.Message}",
                            False)
                    Case Else
                        Log(
                            $"テレボートで買えませんでした: {prepared.Message}",
                            True)
                End Select

                ' Recorded entries are returned even when the assistant failed, so the caller sees
                ' exactly what the ledger now holds.
                Return recorded
            Finally
                _single.Release()
            End Try
        End Function

    End Class

End Namespace
