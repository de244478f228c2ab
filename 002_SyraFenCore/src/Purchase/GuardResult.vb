' Collects rejection reasons from a guard check, and the check counts as allowed exactly when no
' reason was added.
Namespace Purchase
Public NotInheritable Class GuardResult
    Public Property Reasons As New List(Of String)

    Public ReadOnly Property Allowed As Boolean
        Get
            Return Reasons.Count = 0
        End Get
    End Property
End Class
End Namespace
