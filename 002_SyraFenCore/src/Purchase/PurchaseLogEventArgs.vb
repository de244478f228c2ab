' Carries one timestamped purchase log message and whether it reports an error.
Namespace Purchase
Public NotInheritable Class PurchaseLogEventArgs
    Inherits EventArgs

    Public Property Time As DateTime
    Public Property Message As String = ""
    Public Property IsError As Boolean
End Class
End Namespace
