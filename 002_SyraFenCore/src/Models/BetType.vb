' Lists the bet types and gives each one a display name, an order rule and a boat count. It also
' formats combinations, joined by "-" for ordered types and by "=" for others, and parses them
' back. PageOrderCombinations builds each type's full combination list once, in odds-table layout,
' and caches it under a lock.
Namespace Models
    Public Module BetTypeInfo
        Public ReadOnly AllBetTypes As IReadOnlyList(Of BetType) = {
            BetType.Trifecta, BetType.Trio, BetType.Exacta, BetType.Quinella, BetType.QuinellaPlace,
            BetType.Win, BetType.Place}

        Public Function DisplayName(bt As BetType) As String
            Select Case bt
                Case BetType.Trifecta : Return "3連単"
                Case BetType.Trio : Return "3連複"
                Case BetType.Exacta : Return "2連単"
                Case BetType.Quinella : Return "2連複"
                Case BetType.QuinellaPlace : Return "拡連複"
                Case BetType.Win : Return "単勝"
                Case BetType.Place : Return "複勝"
                Case Else : Throw New ArgumentOutOfRangeException("bt")
            End Select
        End Function

        Public Function IsOrdered(bt As BetType) As Boolean
            Return bt = BetType.Trifecta OrElse bt = BetType.Exacta
        End Function

        Public Function BoatCount(bt As BetType) As Integer
            Select Case bt
                Case BetType.Trifecta, BetType.Trio : Return 3
                Case BetType.Exacta, BetType.Quinella, BetType.QuinellaPlace : Return 2
                Case Else : Return 1
            End Select
        End Function

        ' 着順を意味する券種はハイフン、それ以外は「=」で組番を区切る。
        Public Function FormatCombination(bt As BetType, boats As IEnumerable(Of Integer)) As String
            Return String.Join(If(IsOrdered(bt), "-", "="), boats)
        End Function

        ' 組番表記を艇番の列に戻す。
        Public Function ParseCombination(combination As String) As Integer()
            ' Splits on either separator, so "1-2-3" and "1=2=3" both give {1,2,3}; a non-numeric
            ' part makes Integer.Parse throw.
            Return combination.Split(New Char() {"-"c, "="c}).Select(Function(s) Integer.Parse(s)).ToArray()
        End Function

        Private ReadOnly _combinations As New Dictionary(Of BetType, IReadOnlyList(Of String))

        Public Function PageOrderCombinations(bt As BetType) As IReadOnlyList(Of String)
            ' The lock covers both the lookup and the store, so concurrent callers build each list
            ' at most once and all receive the same read-only instance.
            SyncLock _combinations
                Dim v As IReadOnlyList(Of String) = Nothing
                If Not _combinations.TryGetValue(bt, v) Then

                    v = BuildPageOrder(bt) : _combinations(bt) = v
                End If
                Return v
            End SyncLock
        End Function

        ' オッズ表の掲載順に組番を並べる。
        Private Function BuildPageOrder(bt As BetType) As IReadOnlyList(Of String)
            Dim r As New List(Of String)

            Select Case bt
                Case BetType.Trifecta
                    ' Twenty rows of six columns give 120 entries, column p being first boat p+1;
                    ' row\4 picks the second boat from the other five and row Mod 4 the third. Row
                    ' 0 yields 1-2-3, 2-1-3, 3-1-2, and so on.
                    For row = 0 To 19

                        For p = 0 To 5
                            Dim second = (From n In Enumerable.Range(1, 6)
                                          Where n <> p + 1
                                          Select n).ToArray()
                            Dim third = (From n In second
                                         Where n <> second(row \ 4)
                                         Select n).ToArray()

                            Dim firstBoat = p + 1
                            Dim secondBoat = second(row \ 4)
                            Dim thirdBoat = third(row Mod 4)
                            r.Add(FormatCombination(bt, {firstBoat, secondBoat, thirdBoat}))
                        Next
                    Next
                Case BetType.Trio
                    ' Middle boat m and high boat h fix a block, and every lower l is listed
                    ' before h moves on, giving 1=2=3 … 1=2=6, 1=3=4, 2=3=4 and 20 entries in all.
                    For m = 2 To 5

                        For h = m + 1 To 6

                            For l = 1 To m - 1
                                r.Add(FormatCombination(bt, {l, m, h}))
                            Next
                        Next

                    Next

                Case BetType.Exacta

                    ' Five rows of six columns give 30 entries; row 0 is 1-2, 2-1, 3-1, 4-1, 5-1,
                    ' 6-1.
                    For row = 0 To 4

                        For p = 0 To 5
                            Dim second = (From n In Enumerable.Range(1, 6)
                                          Where n <> p + 1
                                          Select n).ToArray()
                            r.Add(FormatCombination(bt, {p + 1, second(row)}))
                        Next
                    Next
                Case BetType.Quinella, BetType.QuinellaPlace

                    ' Ordered by the higher boat, then the lower: 1=2, 1=3, 2=3, 1=4 and so on, 15
                    ' entries.
                    For h = 2 To 6

                        For m = 1 To h - 1

                            r.Add(FormatCombination(bt, {m, h}))
                        Next

                    Next
                Case BetType.Win, BetType.Place
                    For i = 1 To 6


                        r.Add(i.ToString)
                    Next
            End Select
            Return r.AsReadOnly

        End Function

    End Module

End Namespace
