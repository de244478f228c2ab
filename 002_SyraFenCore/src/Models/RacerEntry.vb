' Carries one racer's entry for a race: boat slot, identity and class, branch and origin, flying
' and late counts, win and top-two rates, and motor and boat numbers with their rates. The weight
' and every rate default to NaN, so a value that was never supplied stays distinct from a real
' zero.
Namespace Models

    ''' <summary>選手1人ぶんの出走情報（レース開始前提供分＋直前提供時展示の一部）</summary>
    Public NotInheritable Class RacerEntry
        Public Property Boat As Integer                       ' 枠番 1-6
        Public Property Name As String = ""
        Public Property RacerClass As String = ""             ' A1/A2/B1/B2
        Public Property Toban As String = ""                  ' 登録番号
        Public Property HasDetails As Boolean                 ' 直前詳細（展示タイム等）の取得可否

        ' 選手データ
        Public Property Branch As String = ""                 ' 支部
        Public Property Origin As String = ""                 ' 出身地名
        ''' <summary>
        ''' Integer fields such as age, the counts and the motor or boat numbers default to 0, which
        ''' cannot be told apart from a supplied zero.
        ''' </summary>
        Public Property Age As Integer                        ' 年齢
        Public Property WeightKg As Double = Double.NaN       ' 体重（kg。未提供＝NaN）
        Public Property FCount As Integer                     ' Ｆ数
        Public Property LCount As Integer                     ' Ｌ数
        Public Property AvgSt As Double = Double.NaN         ' 平均ST
        Public Property NationalWinRate As Double = Double.NaN  ' 全国勝率
        Public Property National2Rate As Double = Double.NaN   ' 全国 2連対率 (%)
        Public Property LocalWinRate As Double = Double.NaN     ' 当地勝率
        Public Property Local2Rate As Double = Double.NaN       ' 当地 2連対率 (%)
        Public Property MotorNo As Integer                    ' モーター号数
        Public Property Motor2Rate As Double = Double.NaN       ' モーター2連対率(%)
        Public Property BoatNo As Integer                     ' ボート号数
        Public Property Boat2Rate As Double = Double.NaN        ' ボート2連対率(%)
    End Class

End Namespace
