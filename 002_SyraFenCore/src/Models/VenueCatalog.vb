Imports System.Collections.Generic
Imports System.Linq

Namespace Models

    ''' <summary>競艇場の静的データ（場名）</summary>
    Public Module VenueCatalog

        ''' <summary>
        ''' Maps venue codes 1–24 to names and back through one array indexed directly by code, with
        ''' slot 0 left blank. VenueCount bounds both lookups and the codes AllJcds yields.
        ''' </summary>
        Public Const VenueCount As Integer = 24

        ' 場ｺｰﾄﾞ (1-24) → 場名
        Private ReadOnly Names() As String = {
            "", "桐生", "戸田", "江戸川", "平和島", "多摩川", "浜名湖", "蒲郡", "常滑", "津", "三国",
                "びわこ", "住之江", "尼崎", "鳴門", "丸亀", "児島", "宮島", "徳山", "下関", "若松",
                "芦屋", "福岡", "唐津", "大村"
        }

        Public Function VenueName(jcd As Integer) As String
            ' No exception for bad codes: 25 gives 場25.
            If jcd < 1 OrElse jcd > VenueCount Then Return $"場{jcd}"
            ' The guard keeps jcd within 1 to 24, so Names must hold VenueCount + 1 entries.
            Return Names(jcd)
        End Function

        Public Function JcdFromName(name As String) As Integer
            ' Returns 0 when not found; matching is exact, so added spaces fail.
            If String.IsNullOrEmpty(name) Then Return 0
            ' Starting at 1 skips blank slot 0; for example, 津 returns 9.
            For jcd = 1 To VenueCount
                If Names(jcd) = name Then Return jcd
            Next
            Return 0
        End Function

        Public Function AllJcds() As IEnumerable(Of Integer)
            ' Yields 1 through 24 in order, exactly the codes VenueName resolves to real names.
            Return Enumerable.Range(1, VenueCount)
        End Function

    End Module

End Namespace
