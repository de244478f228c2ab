' Carries the result of parsing bet-and-amount text; each collection is created once and filled in
' place, because none of the properties can be reassigned.
Namespace Purchase
''' <summary>「買い目＝金額」入力テキストの解析結果。
''' 解析器（BetSelection.ParseText）はコア DLL 所属のため、結果クラスも同じコア DLL に置き、
''' 呼び出し側（インターフェース層・テスト）が参照できるようにします。</summary>
Public NotInheritable Class BetTextParseResult
    Public ReadOnly Property Combinations As New List(Of String)()
    Public ReadOnly Property Amounts As New Dictionary(Of String, Integer)()
    Public ReadOnly Property Errors As New List(Of String)()
End Class
End Namespace
