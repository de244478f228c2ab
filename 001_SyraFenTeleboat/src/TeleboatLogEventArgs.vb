''' <summary>
''' Event data for one log line from the Teleboat browser automation.
''' </summary>
Public NotInheritable Class TeleboatLogEventArgs
    Inherits EventArgs

    Public Property Message As String = ""
    ''' <summary>
    ''' True when the line reports a failure rather than progress.
    ''' </summary>
    Public Property IsError As Boolean

End Class
