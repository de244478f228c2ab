' Plain data holders for the purchase ledger and for the outcome of preparing a bet. Each
' LedgerEntry records one purchase with its status, and two read-only flags classify that status:
' CountsAsSpent excludes Failed and DryRun rows, while MayBeVoted admits only Confirmed and
' Unknown rows. BetPrepareResult starts out as Failed and reports Success once its status is set
' to anything else.
Option Strict On
Option Explicit On
Imports SyraFen.Core.Models

Namespace Purchase

    ''' <summary>購入台帳の1行。手動オートを含む全購入が記録され、
    ''' 面ごと合計予算・モーダルの「同じ面にすでに投票した買い目」の根拠になる。</summary>
    Public NotInheritable Class LedgerEntry

        Public Property OrderId As String = ""    ' 冪等キー（再送で同一値）
        Public Property Fingerprint As String = "" ' 同一面・同一買い目の内容指紋
        Public Property Race As String = ""        ' レースキー文字列
        Public Property RaceName As String = ""    ' 表示用（"津3R" など）
        Public Property BetType As BetType
        Public Property Combinations As New List(Of String)
        Public Property UnitYen As Integer          ' 1点あたり金額
        Public Property TotalYen As Integer          ' 全体金額
        Public Property IsDryRun As Boolean          ' ドライラン試走か
        Public Property Status As LedgerStatus       ' 確定／未確認／試走／失敗
        Public Property Time As Date
        Public Property ReceiptNo As String = ""
        Public Property Message As String = ""

        ''' <summary>消化済み予算に算入する行か（失敗とドライランは除外）。</summary>
        Public ReadOnly Property CountsAsSpent As Boolean
            Get
                ' This test works by exclusion, so any status other than Failed or DryRun adds to
                ' the spent budget, unlike MayBeVoted below, which names the statuses it accepts.
                Return Status <> LedgerStatus.Failed AndAlso Status <> LedgerStatus.DryRun
            End Get
        End Property

        ''' <summary>「同じ面にすでに投票した買い目」に該当しうるか。
        ''' 確定済み・買い目未確定（サイト判定中）が対象。失敗とドライランは対象外。</summary>
        Public ReadOnly Property MayBeVoted As Boolean
            Get
                ' This test works by inclusion, so a status value not named here never counts as
                ' already voted, even if it counts as spent.
                Return Status = LedgerStatus.Confirmed OrElse Status = LedgerStatus.Unknown
            End Get
        End Property
    End Class

    ''' <summary>投票準備（買い目を残して停止）の結果。</summary>
    Public NotInheritable Class BetPrepareResult
        ''' <summary>
        ''' Defaulting to Failed means a result whose status is never assigned reads as Success =
        ''' False.
        ''' </summary>
        Public Property Status As LedgerStatus = LedgerStatus.Failed
        Public Property TotalYen As Integer
        Public Property ReceiptNo As String = ""
        Public Property Message As String = ""
        Public ReadOnly Property Success As Boolean
            Get
                Return Status <> LedgerStatus.Failed
            End Get
        End Property
    End Class

End Namespace
