' Static helpers that treat an unset Build and Revision (-1) as 0, so parsed, compared and
' displayed versions all share one form.
Namespace Updates

    ''' <summary>クライアントの表示/比較用バージョン正規化</summary>
    Public NotInheritable Class AppVersion
        Private Sub New()
        End Sub

        ''' <summary>
        ''' 未指定 (-1) の Build/Revision を 0 にそろえた Version。
        ''' 例: 1.2 → 1.2.0.0
        ''' </summary>
        Public Shared Function Normalize(v As Version) As Version
            If v Is Nothing Then Return Nothing
            ' Without this step, Version compares 1.2 as less than 1.2.0, because the unset Build
            ' is -1.
            Return New Version(v.Major, v.Minor, Math.Max(0, v.Build), Math.Max(0, v.Revision))
        End Function

        ''' <summary>文字列を Version に。Normalize も適用</summary>
        Public Shared Function Parse(text As String) As Version
            Dim out As Version = Nothing
            ' Blank or unparseable text such as "abc" yields Nothing instead of throwing, and "
            ' 1.2 " becomes 1.2.0.0.
            If String.IsNullOrWhiteSpace(text) OrElse Not Version.TryParse(text.Trim(), out) Then Return Nothing
            Return Normalize(out)
        End Function

        ''' <summary>SemVer っぽく表示する文字列。Revision=0なら "1.2.3"</summary>
        Public Shared Function ToDisplay(v As Version) As String
            Dim n = Normalize(v)
            If n Is Nothing Then Return ""
            If n.Revision = 0 Then Return $"{n.Major}.{n.Minor}.{n.Build}"
            Return n.ToString()
        End Function
    End Class

End Namespace
