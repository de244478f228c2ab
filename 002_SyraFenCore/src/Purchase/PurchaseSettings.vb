' Holds the purchase limits and the switches that decide how far a batch goes, and reduces those
' switches to one mode in CurrentMode. SubmitLocked is excluded from JSON, so it returns to false
' whenever settings are deserialized.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Text.Json.Serialization

Namespace Purchase

    ''' <summary>オーダーメイド投票の実行モード</summary>
    Public Enum VoteMode
        ''' <summary>テレボートまで入力し、ユーザーの操作を待つ (既定)</summary>
        PrepareOnly = 0

        ''' <summary>投票用パスワードまで入力して止める (投票はしない)</summary>
        DryRun = 2

        ''' <summary>実際に投票する</summary>
        Submit = 1
    End Enum

    ''' <summary>投票の既定設定</summary>
    Public NotInheritable Class PurchaseSettings

        ''' <summary>レースごと最大投票額(円)</summary>
        Public Property MaxPerRaceYen As Integer = 10000

        ''' <summary>1 注文あたりの最大点数</summary>
        Public Property MaxPointsPerOrder As Integer = 120

        ''' <summary>締切までに必要な最低秒数</summary>
        Public Property DeadlineMarginSeconds As Integer = 30

        ''' <summary>ユーザーが自動投票を許可しているか</summary>
        Public Property AutoSubmit As Boolean = True

        ''' <summary>ユーザーが動作確認モードを選んでいるか</summary>
        Public Property DryRun As Boolean = False

        ''' <summary>呼び出し元が投票を許可していない時に指定する</summary>
        <JsonIgnore>
        Public Property SubmitLocked As Boolean = False

        ''' <summary>許可されている最上位の実行モードを返す</summary>
        Public Function CurrentMode() As VoteMode
            ' SubmitLocked, or AutoSubmit turned off, forces PrepareOnly whatever DryRun says;
            ' otherwise DryRun chooses DryRun over Submit. With the defaults (AutoSubmit on,
            ' DryRun off, not locked) the result is Submit.
            If SubmitLocked OrElse Not AutoSubmit Then Return VoteMode.PrepareOnly
            Return If(DryRun, VoteMode.DryRun, VoteMode.Submit)
        End Function

    End Class

End Namespace
