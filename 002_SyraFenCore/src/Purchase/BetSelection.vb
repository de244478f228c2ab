Imports System.Text.RegularExpressions
Imports SyraFen.Core.Models

Namespace Purchase

    ''' <summary>
    ''' Which lines the operator has filled in for one ticket. This is the single
    ''' record of the selection: <see cref="Expand"/> turns it into concrete
    ''' combinations, <see cref="Validate"/> reports why it cannot be bought, and
    ''' <see cref="Notation"/> re-draws the entry the way the purchase page reads.
    ''' </summary>
    Public NotInheritable Class BetSelection


#Region "Input list"

        Public Property BetType As BetType

        Public Property Method As BetMethod = BetMethod.Normal

        ''' <summary>Combinations exactly as entered (Normal).</summary>
        Public Property Combinations As New List(Of String)

        ''' <summary>Per-combination unit amounts in yen (Normal).</summary>
        Public Property Amounts As New Dictionary(Of String, Integer)

        ''' <summary>Boats boxed (Box).</summary>
        Public Property BoxBoats As New List(Of Integer)

        ''' <summary>Boats chosen for 1st / 2nd / 3rd (Formation).</summary>
        Public Property First As New List(Of Integer)
        Public Property Second As New List(Of Integer)
        Public Property Third As New List(Of Integer)

        ''' <summary>Axis boats, frame positions and opponents (Wheel).</summary>
        Public Property AxisBoats As New List(Of Integer)
        Public Property AxisPositions As New List(Of Integer)
        Public Property Opponents As New List(Of Integer)

        ''' <summary>
        ''' Ordered wheel only: multi (any order) vs single with the axis fixed
        ''' to AxisPositions.
        ''' </summary>
        Public Property Multi As Boolean

#End Region


#Region "Expansion"

        ''' <summary>Maximum unit amount per combination (yen).</summary>
        Public Const MaxUnitYen As Integer = 1000000

        ''' <summary>Thousands separators inside an amount (@1,000 or 1,000円).</summary>
        Private Shared ReadOnly ThousandsInYen As New Regex("(?<![0-9,])(?:(?<=@)[0-9]{1,3}(?:,[0-9]{3})+|[0-9]{1,3}(?:,[0-9]{3})+(?=円))", RegexOptions.Compiled)

        ''' <summary>A token made of digits only.</summary>
        Private Shared ReadOnly DigitsOnly As New Regex("^[0-9]+$", RegexOptions.Compiled)

        ''' <summary>Cached page-order index per bet type.</summary>
        Private Shared ReadOnly _pageOrder As New Dictionary(Of BetType, Dictionary(Of String, Integer))()

        ''' <summary>
        ''' The full list of combinations these lines describe, one per distinct
        ''' combination, in the purchase page's order. Impossible combinations
        ''' (repeated boats) are omitted, whatever the method.
        ''' </summary>
        Public Function Expand() As IReadOnlyList(Of String)
            Dim expanded As IEnumerable(Of Integer())
            Select Case Method
                Case BetMethod.Normal
                    ' TryBoats takes either separator and does not check range or length. Entries
                    ' of the wrong length, or with out-of-range boats, are dropped by Normalize
                    ' and IsValidCombination below rather than here.
                    expanded = From c In Combinations Select b = TryBoats(c) Where b IsNot Nothing
                Case BetMethod.Box
                    expanded = ExpandBox()
                Case BetMethod.Formation
                    expanded = ExpandFormation()
                Case BetMethod.Wheel
                    expanded = ExpandWheel()
                Case Else
                    expanded = {}
            End Select

            Dim seen As New HashSet(Of String)()
            Dim result As New List(Of String)()
            For Each boats In expanded
                Dim key = Normalize(BetType, boats)
                ' Deduplicates after normalizing, so two picks that name the same unordered set
                ' count once. For example, an unordered formation with First {1,2} and Second
                ' {1,2} yields 1,2 and 2,1, and only one is kept.
                If key IsNot Nothing AndAlso PurchaseGuard.IsValidCombination(BetType, key) AndAlso seen.Add(key) Then
                    result.Add(key)
                End If
            Next

            ' combinations in the page's own order; a combination the page never shows comes last
            Dim pageOrder = PageOrderIndex(BetType)
            ' LINQ OrderBy is stable, so combinations missing from the page index keep their
            ' expansion order among themselves after all indexed ones.
            Return result.OrderBy(Function(c) If(pageOrder.ContainsKey(c), pageOrder(c), Integer.MaxValue)).ToList()
        End Function

        ''' <summary>
        ''' The orders the operator would place, by ascending unit amount: one order
        ''' per distinct unit amount, holding the combinations of that amount.
        ''' </summary>
        Public Function ToOrders(race As RaceKey, unitYen As Integer, source As String) As IReadOnlyList(Of BetOrder)
            ' Amounts only differ between combinations for Normal entries. For example, Amounts
            ' {1-2-3: 500} with unitYen 100 gives two orders: 100 holding the rest, then 500
            ' holding 1-2-3.
            Dim groups = From c In Expand() Group By Key = AmountOf(c, unitYen) Into Items = Group
                         Order By Key

            Dim result As New List(Of BetOrder)()
            For Each g In groups
                Dim order As New BetOrder() With {.Race = race, .BetType = BetType, .UnitYen = g.Key, .Source = source}
                order.Combinations.AddRange(g.Items)
                result.Add(order)
            Next
            Return result
        End Function

        ''' <summary>Unit amount for one combination of this selection.</summary>
        Public Function AmountOf(combination As String, unitYen As Integer) As Integer
            Dim perCombination As Integer
            ' The lookup key is the normalized expanded combination, so an Amounts key written in
            ' any other form is never matched and falls back to unitYen.
            If Method = BetMethod.Normal AndAlso Amounts.TryGetValue(combination, perCombination) Then
                Return perCombination
            End If
            Return unitYen
        End Function

        Private Function ExpandBox() As IEnumerable(Of Integer())
            Dim n = BetTypeInfo.BoatCount(BetType)
            Dim boats = Valid(BoxBoats)
            If boats.Length < n Then Return {}
            ' A box of 4 boats for a 3-boat type gives 4×3×2 = 24 ordered combinations, or 4
            ' unordered ones.
            Return If(BetTypeInfo.IsOrdered(BetType), Permutations(boats, n), Choose(boats, n))
        End Function

        Private Function ExpandFormation() As IEnumerable(Of Integer())
            Dim groups = FormationGroups()
            ' A formation with any empty position yields no combinations.
            If groups Is Nothing OrElse groups.Any(Function(g) g.Length = 0) Then Return {}
            Dim result As New List(Of Integer())()
            Product(groups, 0, New List(Of Integer)(), result)
            Return result
        End Function

        Private Function FormationGroups() As Integer()()
            Select Case BetTypeInfo.BoatCount(BetType)
                Case 2
                    Return {Valid(First), Valid(Second)}
                Case 3
                    Return {Valid(First), Valid(Second), Valid(Third)}
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>All ordered picks of one boat from each group; a pick that repeats a boat is skipped.</summary>
        Private Shared Sub Product(groups As Integer()(), depth As Integer, chosen As List(Of Integer), result As List(Of Integer()))
            If depth = groups.Length Then
                result.Add(chosen.ToArray())
                Return
            End If
            For Each boat In groups(depth)
                ' With First {1,2} and Second {1,3} this yields 1-3, 2-1 and 2-3; the pick 1-1 is
                ' skipped.
                If chosen.Contains(boat) Then Continue For
                chosen.Add(boat)
                Product(groups, depth + 1, chosen, result)
                ' chosen is shared across the recursion, so each added boat must be removed before
                ' the next sibling is tried.
                chosen.RemoveAt(chosen.Count - 1)
            Next
        End Sub

        ''' <summary>
        ''' Every boat in the axis is in every combination. A boat that is entered
        ''' both in the axis and in the opponents is kept only in the axis. In an
        ''' ordered single wheel each axis boat keeps its own frame, as given by
        ''' <see cref="EffectiveAxisPositions"/>.
        ''' </summary>
        Private Function ExpandWheel() As IEnumerable(Of Integer())
            Dim n = BetTypeInfo.BoatCount(BetType)
            Dim axis = Valid(AxisBoats)
            Dim ops = Valid(Opponents).Where(Function(b) Not axis.Contains(b)).ToArray()

            Dim axisCount = axis.Length
            ' The axis must leave at least one position open. The length comparison turns any
            ' repeated or out-of-range axis entry into no combinations at all.
            If n < 2 OrElse axisCount < 1 OrElse axisCount >= n OrElse
                    axis.Length <> AxisBoats.Count Then Return {}

            Dim others = n - axisCount
            If ops.Length < others Then Return {}

            Dim result As New List(Of Integer())()
            If Not BetTypeInfo.IsOrdered(BetType) Then
                For Each rest In Choose(ops, others)
                    result.Add(axis.Concat(rest).ToArray())
                Next
                Return result
            End If

            If Multi Then
                For Each rest In Choose(ops, others)
                    ' Each opponent set is permuted over every position together with the axis.
                    ' For example, a 3-boat type with axis {1} and opponents {2,3,4} gives 3 sets
                    ' × 6 orders = 18.
                    result.AddRange(Permutations(axis.Concat(rest).ToArray(), n))
                Next
                Return result
            End If

            ' frame(i) is the position of axis(i). This pairing relies on axis having the same
            ' length as AxisBoats, which was checked above.
            Dim frame = EffectiveAxisPositions()
            If frame Is Nothing Then Return {}
            ' the non-axis boats go into the remaining frame positions
            Dim remaining = Enumerable.Range(1, n).Where(Function(p) Not frame.Contains(p)).ToArray()
            ' Example: 3 boats, axis {3} at frame 2, opponents {1,5}. Remaining positions are
            ' {1,3}, giving 1-3-5 and 5-3-1.
            For Each rest In Permutations(ops, others)
                Dim boats(n - 1) As Integer
                For i = 0 To axisCount - 1
                    boats(frame(i) - 1) = axis(i)
                Next
                For i = 0 To others - 1
                    boats(remaining(i) - 1) = rest(i)
                Next
                result.Add(boats)
            Next
            Return result
        End Function

        ''' <summary>Frame positions the axis boats take here, or Nothing when they are not valid.</summary>
        Private Function EffectiveAxisPositions() As Integer()
            Dim n = BetTypeInfo.BoatCount(BetType)
            Dim count = AxisBoats.Count
            ' With no positions given, the axis boats take positions 1, 2, … in the order they
            ' were entered.
            Dim frame = If(AxisPositions.Count = 0, Enumerable.Range(1, count).ToArray(), AxisPositions.ToArray())
            ' Positions must match the axis one-to-one, lie within 1..n and not repeat.
            If frame.Length <> count OrElse frame.Any(Function(p) p < 1 OrElse p > n) OrElse
                    frame.Distinct().Count() <> frame.Length Then Return Nothing
            Return frame
        End Function

#End Region


#Region "Notation (the purchase-page text)"

        ''' <summary>
        ''' The entry written the way the purchase page reads: positions joined by
        ''' "-" (ordered) or "=" (unordered), 全 for all boats, " BOX" for a box and
        ''' " マルチ" for a multi wheel. Empty for a normal entry or one that yields
        ''' no combination.
        ''' </summary>
        Public Function Notation() As String
            ' Notation calls Expand, so an entry that expands to no combination is written as
            ' empty. Because of this guard, the ordered single wheel below always finds a valid
            ' frame.
            If Method = BetMethod.Normal OrElse Expand().Count = 0 Then Return ""
            Dim size = BetTypeInfo.BoatCount(BetType)
            Dim joint = If(BetTypeInfo.IsOrdered(BetType), "-", "=")
            Select Case Method
                Case BetMethod.Formation
                    Return String.Join(joint, FormationGroups().Select(Function(g) GroupText(g)))

                Case BetMethod.Box
                    Dim boats = Valid(BoxBoats)
                    ' A one-boat type has no BOX suffix; its boats are written joined by ・.
                    If size = 1 Then Return String.Join("・", boats.OrderBy(Function(b) b))
                    Return String.Concat(boats.OrderBy(Function(b) b)) & " BOX"

                Case BetMethod.Wheel
                    Dim axis = Valid(AxisBoats)
                    Dim ops = Valid(Opponents).Where(Function(b) Not axis.Contains(b)).ToArray()
                    ' 全 is shown when the axis and the opponents together cover all six boats,
                    ' even if the opponents repeat axis boats.
                    Dim rest As String = If(OpponentsAreAll(axis), "全",
                                            String.Concat(ops.OrderBy(Function(b) b)))
                    Dim cells(size - 1) As String
                    If BetTypeInfo.IsOrdered(BetType) AndAlso Not Multi Then
                        Dim frame = EffectiveAxisPositions()
                        For i = 0 To axis.Length - 1
                            cells(frame(i) - 1) = axis(i).ToString()
                        Next
                    Else
                        For Each bno In axis.OrderBy(Function(b) b)
                            ' Without fixed frames, axis boats fill the leftmost empty cells in
                            ' numeric order. For example, an unordered 3-boat type with axis {4,2}
                            ' and 全 opponents reads 2=4=全.
                            cells(Array.IndexOf(cells, Nothing)) = bno.ToString()
                        Next
                    End If
                    For i = 0 To size - 1
                        If cells(i) Is Nothing Then cells(i) = rest
                    Next
                    Dim res As String = String.Join(joint, cells)
                    If BetTypeInfo.IsOrdered(BetType) AndAlso Multi Then res &= " マルチ"
                    Return res
            End Select
            Return ""
        End Function

        ''' <summary>A formation position as the page reads it: all six boats are 全, others in numeric order.</summary>
        Private Shared Function GroupText(boats As Integer()) As String
            ' Valid has already removed duplicates and out-of-range boats, so a length of 6 means
            ' all boats 1 to 6.
            If boats.Length = 6 Then Return "全"
            Return String.Concat(boats.OrderBy(Function(b) b))
        End Function

#End Region


#Region "Validation and text input"

        ''' <summary>
        ''' Why these lines cannot be bought yet; empty when they are all bettable.
        ''' Every position is required for formation and wheel, and in an ordered
        ''' wheel with no マルチ the axis frame positions must be valid.
        ''' </summary>
        Public Function Validate() As IReadOnlyList(Of String)
            Dim problems As New List(Of String)()
            Dim size = BetTypeInfo.BoatCount(BetType)
            Dim label = BetTypeInfo.DisplayName(BetType)
            Select Case Method
                Case BetMethod.Normal
                    If Combinations.Count = 0 Then problems.Add("買い目を入力してください")
                    ' Checks the strings as entered, not their normalized form.
                    Dim bad = Combinations.Where(Function(c) Not PurchaseGuard.IsValidCombination(BetType, c)).ToList()
                    If bad.Count > 0 Then problems.Add($"{label}の組番として正しくありません: {String.Join(" ", bad)}")
                    For Each amount In Amounts
                        ' Every key in Amounts is checked, including keys that are not in
                        ' Combinations.
                        If Not IsValidUnit(amount.Value) Then problems.Add($"{amount.Key} の金額が100円単位ではありません（{amount.Value}円）")
                    Next
                Case BetMethod.Box
                    CheckBoats(BoxBoats, "選んだ艇", problems)
                    If Valid(BoxBoats).Length < size Then problems.Add(If(size = 1, "買う艇を選んでください", $"ボックスは{size}艇以上選んでください"))
                Case BetMethod.Formation
                    If size < 2 Then
                        problems.Add($"{label}にフォーメーションはありません")
                        Return problems
                    End If
                    Dim labels = FormationLabels(BetType)
                    ' A 2-boat type uses only First and Second.
                    Dim picks = {First, Second, Third}.Take(size).ToArray()
                    For i = 0 To size - 1
                        CheckBoats(picks(i), labels(i), problems)
                        If Valid(picks(i)).Length = 0 Then problems.Add($"{labels(i)}の艇を選んでください")
                    Next
                    ' Runs only when every position is filled with in-range boats but every pick
                    ' repeats a boat, for example First {1} and Second {1}.
                    If problems.Count = 0 AndAlso Expand().Count = 0 Then problems.Add("組み合わせができません（どの組み合わせも同じ艇が重なります）")
                Case BetMethod.Wheel
                    If size < 2 Then
                        problems.Add($"{label}にながしはありません")
                        Return problems
                    End If
                    CheckBoats(AxisBoats, "軸", problems)
                    CheckBoats(Opponents, "相手", problems)
                    Dim axis = Valid(AxisBoats)
                    ' Out-of-range boats are reported by CheckBoats, so only in-range repeats count here.
                    If axis.Length <> AxisBoats.Where(Function(b) axis.Contains(b)).Count() Then problems.Add("軸に同じ艇が2回あります")
                    If axis.Length = 0 Then
                        problems.Add("軸の艇を選んでください")
                    ElseIf axis.Length >= size Then
                        problems.Add($"軸は{size - 1}艇までです")
                    Else
                        If BetTypeInfo.IsOrdered(BetType) AndAlso Multi = False AndAlso EffectiveAxisPositions() Is Nothing Then
                            problems.Add("軸の着の指定が正しくありません")
                        End If
                        Dim opsLeft = Valid(Opponents).Where(Function(b) Not axis.Contains(b)).Count()
                        Dim needOps = size - axis.Length
                        If opsLeft < needOps Then problems.Add($"相手を軸以外から{needOps}艇以上選んでください")
                    End If
            End Select
            Return problems
        End Function

        ''' <summary>Notes on the entry that do not stand in the way of buying.</summary>
        Public Function Notes() As IReadOnlyList(Of String)
            Dim result As New List(Of String)()
            If Method = BetMethod.Wheel Then
                Dim axis = Valid(AxisBoats)
                ' When the opponents are 全, they are bound to overlap the axis, so no note is
                ' added.
                If axis.Length > 0 AndAlso Valid(Opponents).Any(Function(b) axis.Contains(b)) AndAlso Not OpponentsAreAll(axis) Then result.Add("軸と同じ艇が相手にも選ばれています（その艇は自動で相手から外して買い目を決めます）")
            End If
            Return result
        End Function

        ''' <summary>A 全 opponent takes every boat that is not in the axis.</summary>
        Private Function OpponentsAreAll(axis As Integer()) As Boolean
            Dim ops = Valid(Opponents)
            Return Enumerable.Range(1, 6).All(Function(b) axis.Contains(b) OrElse ops.Contains(b))
        End Function

        ''' <summary>The purchase page's position labels for this type.</summary>
        Public Shared Function FormationLabels(bt As BetType) As String()
            Return If(BetTypeInfo.IsOrdered(bt), {"1着", "2着", "3着"}, {"1組目", "2組目", "3組目"})
        End Function

        Private Shared Sub CheckBoats(boats As IEnumerable(Of Integer), label As String, problems As List(Of String))
            Dim bad = boats.Where(Function(b) b < 1 OrElse b > 6).ToList()
            If bad.Count > 0 Then problems.Add($"{label}に1〜6以外の艇番があります: {String.Join(",", bad)}")
        End Sub

        Public Shared Function IsValidUnit(yen As Integer) As Boolean
            ' Allowed amounts run from 100 to 1,000,000 yen in steps of 100.
            Return yen >= 100 AndAlso yen <= MaxUnitYen AndAlso yen Mod 100 = 0
        End Function

        ''' <summary>
        ''' Reads operator-friendly text: 1-点 combinations separated by spaces or
        ''' commas, an optional unit amount per line: "2-5-8 @1000",
        ''' "2-5-8 1,000円". A number with no unit suffix is a combination; a number
        ''' with a unit suffix is an amount. Whatever else cannot be understood is
        ''' reported, never guessed.
        ''' </summary>
        Public Shared Function ParseText(bt As BetType, text As String) As BetTextParseResult
            Dim result As New BetTextParseResult()
            If String.IsNullOrWhiteSpace(text) Then Return result
            ' Splits on all three line-ending forms, so pasted text from any source gives one
            ' entry per line.
            Dim lines = NormalizeInput(text).Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            For lineNo = 1 To lines.Length
                ' Thousands separators are removed only inside amounts before splitting, because a
                ' comma also separates tokens. "2-5-8 @1,000" becomes "@1000", while "1,2" stays
                ' as two tokens.
                Dim tokens = ThousandsInYen.Replace(lines(lineNo - 1), Function(m) m.Value.Replace(",", "")).Split(New Char() {" "c, ControlChars.Tab, ","c, "、"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim amount As Integer? = Nothing
                Dim combos As New List(Of String)()
                Dim conflicting = False
                Dim place = If(lines.Length > 1, $"{lineNo}行目: ", "")
                For Each token In tokens
                    If token.EndsWith("円") OrElse token.StartsWith("@") Then
                        Dim value As Integer
                        Dim number = token.Replace("円", "").Replace("@", "")
                        ' A value outside Integer's range fails to parse here and is reported
                        ' against the upper limit; anything else that is not a number is unreadable.
                        If Not Integer.TryParse(number, value) Then
                            result.Errors.Add(If(DigitsOnly.IsMatch(number), $"{place}金額「{token}」が大きすぎます（上限 {MaxUnitYen:#,0}円）", $"{place}金額「{token}」は読めません"))
                        ElseIf Not IsValidUnit(value) Then
                            result.Errors.Add(If(value > MaxUnitYen, $"{place}金額「{token}」が大きすぎます（上限 {MaxUnitYen:#,0}円）", $"{place}金額「{token}」は100円単位で書いてください"))
                        ElseIf amount.HasValue Then
                            ' The first amount on the line is kept; any later one is only
                            ' reported.
                            result.Errors.Add($"{place}金額が2つあります（{amount.Value}円と{value}円）")
                        Else
                            amount = value
                        End If
                        Continue For
                    End If
                    Dim combo As String = Nothing
                    Dim fault = ParseCombinationToken(bt, token, combo)
                    If fault IsNot Nothing Then
                        ' a bare number that would be a valid amount gets a hint to add the unit suffix
                        Dim bareAmount As Integer
                        ' For example, "1000" for a 3-boat type is rejected for its length, but
                        ' because it is a valid amount it gets the hint "1000円".
                        If DigitsOnly.IsMatch(token) AndAlso Integer.TryParse(token, bareAmount) AndAlso IsValidUnit(bareAmount) Then
                            fault &= $"（金額なら「{token}円」と書きます）"
                        End If
                        result.Errors.Add($"{place}「{token}」{fault}")
                        ' Marks the line so that a failed token does not also raise the "amount
                        ' only" message.
                        conflicting = True
                    Else
                        combos.Add(combo)
                    End If
                Next
                If amount.HasValue AndAlso combos.Count = 0 AndAlso Not conflicting Then result.Errors.Add($"{place}金額だけで買い目がありません")
                For Each combo In combos
                    ' Duplicates are detected across the whole text; the first occurrence and its
                    ' amount are kept.
                    If result.Combinations.Contains(combo) Then
                        result.Errors.Add($"{place}{combo} が重複しています")
                    Else
                        result.Combinations.Add(combo)
                        ' The line's amount applies to every combination on that line.
                        If amount.HasValue Then result.Amounts(combo) = amount.Value
                    End If
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reads one 1-点 combination token into its canonical form. The boats of
        ''' an unordered type are read as a set (3-5-8 and 8-5-3 are the same
        ''' combination); Nothing comes back on success, otherwise the reason.
        ''' </summary>
        Private Shared Function ParseCombinationToken(bt As BetType, token As String, ByRef combo As String) As String
            Dim n = BetTypeInfo.BoatCount(bt)
            Dim boats As List(Of Integer)
            If DigitsOnly.IsMatch(token) Then
                If token.Length <> n Then
                    Return If(n = 1, "は艇番を1つずつ書いてください（例：1 3）", $"は{n}艇の組番ではありません")
                End If
                ' A digits-only token is read one boat per character, so "258" means boats 2, 5
                ' and 8.
                boats = token.Select(Function(ch) AscW(ch) - 48).ToList()
            ElseIf Regex.IsMatch(token, "^[0-9]+([-=][0-9]+)+$") Then
                ' "=" is refused for ordered types, but "-" is accepted for unordered ones.
                If token.Contains("="c) AndAlso BetTypeInfo.IsOrdered(bt) Then
                    Return $"：{BetTypeInfo.DisplayName(bt)}は着順どおりなので「-」で区切ります（「=」は着順なしの書き方）"
                End If
                Dim parts = token.Split("-"c, "="c)
                ' Each part must be a single digit, so "12-3" is refused instead of being read as
                ' boats 1, 2 and 3.
                If parts.Any(Function(p) p.Length <> 1) Then
                    Return "：通常は1点ずつ書きます（まとめて買うときはボックス・フォーメーション・ながしを使ってください）"
                ElseIf parts.Length <> n Then
                    Return $"は{n}艇の組番ではありません"
                End If
                boats = parts.Select(Function(p) Integer.Parse(p)).ToList()
            Else
                Return "は組番として読めません"
            End If
            If boats.Any(Function(b) b < 1 OrElse b > 6) Then
                Return "：艇番は1〜6です"
            ElseIf boats.Distinct().Count() <> boats.Count Then
                Return "：同じ艇が2回入っています"
            End If
            combo = Normalize(bt, boats.ToArray())
            Return Nothing
        End Function

        ''' <summary>
        ''' Folds full-width forms (NFKC) and the dash variants Japanese input
        ''' produces into plain "-". Anything else is reported by the parser.
        ''' </summary>
        Private Shared Function NormalizeInput(text As String) As String
            Dim s As String
            Try
                ' NFKC turns full-width digits and ＠ into ASCII. Text that cannot be normalized
                ' raises ArgumentException and is kept as typed.
                s = text.Normalize(System.Text.NormalizationForm.FormKC)
            Catch ex As ArgumentException
                s = text
            End Try
            ' The prolonged-sound mark and the other dash variants are not changed by NFKC, so
            ' they are mapped here.
            For Each dash In {"ー"c, "‐"c, "‑"c, "‒"c, "–"c, "—"c, "―"c, "−"c, "ｰ"c}
                s = s.Replace(dash, "-"c)
            Next
            Return s
        End Function

#End Region


#Region "Helpers"

        ''' <summary>
        ''' The canonical text of one 1-点 combination: the boats of an ordered type
        ''' in the order run, those of an unordered type as a set.
        ''' </summary>
        Public Shared Function Normalize(bt As BetType, ByVal boats As Integer()) As String
            If boats Is Nothing OrElse boats.Length <> BetTypeInfo.BoatCount(bt) Then Return Nothing
            Dim ordered As IEnumerable(Of Integer) = boats
            ' Unordered boats are sorted, so 5,2,8 becomes 2,5,8.
            If Not BetTypeInfo.IsOrdered(bt) Then ordered = ordered.OrderBy(Function(b) b)
            Return BetTypeInfo.FormatCombination(bt, ordered)
        End Function

        ''' <summary>The boats of a combination written with either separator, or Nothing.</summary>
        Private Shared Function TryBoats(combination As String) As Integer()
            If String.IsNullOrWhiteSpace(combination) Then Return Nothing
            Dim parts = combination.Split("-"c, "="c)
            Dim boats(parts.Length - 1) As Integer
            For i = 0 To parts.Length - 1
                If Not Integer.TryParse(parts(i), boats(i)) Then Return Nothing
            Next
            Return boats
        End Function

        Private Shared Function Valid(boats As IEnumerable(Of Integer)) As Integer()
            ' Drops out-of-range boats and repeats, so a shorter result than the input means the
            ' input had one of these.
            Return boats.Where(Function(b) b >= 1 AndAlso b <= 6).Distinct().ToArray()
        End Function

        ''' <summary>The page's combinations of a type, each mapped to its position — the page's own order.</summary>
        Private Shared Function PageOrderIndex(bt As BetType) As Dictionary(Of String, Integer)
            ' The cache is shared by every instance, so the lock keeps the dictionary consistent
            ' when several threads build it. Each type's index is built once.
            SyncLock _pageOrder
                Dim index As Dictionary(Of String, Integer) = Nothing
                If Not _pageOrder.TryGetValue(bt, index) Then
                    index = New Dictionary(Of String, Integer)()
                    Dim all = BetTypeInfo.PageOrderCombinations(bt)
                    For i = 0 To all.Count - 1
                        index(all(i)) = i
                    Next
                    _pageOrder(bt) = index
                End If
                Return index
            End SyncLock
        End Function

        Private Shared Iterator Function Permutations(items As Integer(), k As Integer) As IEnumerable(Of Integer())
            If k = 0 Then
                Yield {}
                Return
            End If
            For i = 0 To items.Length - 1
                Dim skip = i
                ' Skips by index, giving n!/(n−k)! results.
                Dim rest = items.Where(Function(x, idx) idx <> skip).ToArray()
                For Each p In Permutations(rest, k - 1)
                    Yield {items(i)}.Concat(p).ToArray()
                Next
            Next
        End Function

        Private Shared Iterator Function Choose(items As Integer(), k As Integer) As IEnumerable(Of Integer())
            If k = 0 Then
                Yield {}
                Return
            End If
            ' The bound leaves k−1 items after i; results keep the input order.
            For i = 0 To items.Length - k
                For Each c In Choose(items.Skip(i + 1).ToArray(), k - 1)
                    Yield {items(i)}.Concat(c).ToArray()
                Next
            Next
        End Function

#End Region

    End Class

End Namespace
