' Holds one order, made of a race, a bet type, a list of combinations and a stake per combination.
' It derives the total, a key for spotting duplicate orders and a one-line summary from those
' fields. Every derived property is recomputed on each read, so it reflects any later change to
' Combinations or UnitYen.
Option Strict On
Option Explicit On
Option Infer On


Imports SyraFen.Core.Models

Namespace Purchase

    ''' <summary>
    ''' オーダーメイド投票の 1 注文 (1 レースの 1 券種。複数の組み合わせをまとめて買う)。
    ''' 人が判断して発注する製品のため、判断根拠となる数値 (推奨票など) を将来保持できるよう、
    ''' 最初から <see cref="Source"/> を持つ。
    ''' </summary>
    Public NotInheritable Class BetOrder
        ''' <summary>購入記録を突き合わせるためのID</summary>
        Public Property OrderId As String = Guid.NewGuid().ToString("N")
        ''' <summary>レース</summary>
        Public Property Race As RaceKey
        ''' <summary>券種</summary>
        Public Property BetType As BetType
        ''' <summary>券種に設定する組み合わせ</summary>
        Public Property Combinations As New List(Of String)
        ''' <summary>1点あたりの金額</summary>
        Public Property UnitYen As Integer
        ''' <summary>投票元</summary>
        Public Property Source As String = ""
        ''' <summary>注文生成時刻</summary>
        Public Property CreatedAt As Date

        ''' <summary>合計金額</summary>
        Public ReadOnly Property TotalYenLong As Long
            Get
                ' UnitYen is widened to Long before multiplying so the product cannot overflow
                ' Integer; for example 100 yen × 120 combinations gives 12000.
                Return CLng(UnitYen) * Combinations.Count
            End Get
        End Property

        ''' <summary>合計金額 (int 丸め)</summary>
        Public ReadOnly Property TotalYen As Integer
            Get
                ' A total above Integer.MaxValue is clamped instead of throwing; Describe and
                ' ledger entries both use this clamped value.
                Return CInt(Math.Min(TotalYenLong, Integer.MaxValue))
            End Get
        End Property

        ''' <summary>
        ''' 同一注文の判定キー (レース、券種、組み合わせ、金額、投票元)。
        ''' </summary>
        Public ReadOnly Property Fingerprint As String
            Get
                ' Ordinal sorting makes the key independent of entry order, so {"3-4","1-2"} and
                ' {"1-2","3-4"} give the same fingerprint; repeated combinations are kept and do
                ' change the key, while OrderId and CreatedAt are left out.
                Dim combos = String.Join(",", Combinations.OrderBy(Function(c) c, StringComparer.Ordinal))
                Return $"{Race}|{BetType}|{combos}|{UnitYen}|{Source}"
            End Get
        End Property

        ''' <summary>要点の説明</summary>
        Public Function Describe() As String
            Return $"{Race.DisplayName} {BetTypeInfo.DisplayName(BetType)} {Combinations.Count}点 × {UnitYen:#,0}円 = {TotalYen:#,0}円"
        End Function

    End Class

End Namespace
