' Plain data holders for licensing: the stored key with the last check's result as strings, a
' check response, and the decision made from it. The decision's RemainingDays counts whole days to
' expiry. String properties start as empty strings rather than Nothing.
Namespace Licensing
    ''' <summary>
    ''' ライセンス設定 (キーと前回の判定結果)。
    ''' </summary>
    Public NotInheritable Class LicenseSettings
        Public Property Key As String = ""
        Public Property LastStatus As String = ""
        Public Property LastKind As String = ""
        Public Property LastExpires As String = ""
        Public Property LastCheckedAt As Date
    End Class

    ''' <summary>ライセンス確認の応答モデル。</summary>
    Public NotInheritable Class LicenseResponse
        Public Property Status As String = ""
        Public Property Kind As String = ""
        Public Property ExpiresUntil As String = ""
        Public Property RemainingDays As Integer?
        Public Property Today As String = ""
        Public Property Message As String = ""
    End Class

    ''' <summary>
    ''' ライセンス判定の結果。
    ''' </summary>
    Public NotInheritable Class LicenseDecision
        Public Property Allowed As Boolean
        Public Property IsTrial As Boolean
        Public Property Expires As Date?
        Public Property FromCache As Boolean
        Public Property Status As String = ""
        Public Property Message As String = ""

        ''' <summary>JST の今日から Expires までの日数。期限が無ければ Nothing。</summary>
        Public Function RemainingDays(nowJst As Date) As Integer?
            If Not Expires.HasValue Then Return Nothing
            ' Counts from midnight of nowJst and truncates toward zero. An expiry 36 hours after
            ' that midnight gives 1, and an expiry that has already passed gives zero or a
            ' negative number.
            Return CInt((Expires.Value - nowJst.Date).Days)
        End Function
    End Class
End Namespace
