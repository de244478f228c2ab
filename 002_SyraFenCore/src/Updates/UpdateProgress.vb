' Immutable snapshot of an update's stage with bytes done and total, fixed at construction.
Namespace Updates

    Public Structure UpdateProgress
        Public ReadOnly Property Stage As UpdateStage
        Public ReadOnly Property DoneBytes As Long
        Public ReadOnly Property TotalBytes As Long
        Public Sub New(s As UpdateStage, done As Long, total As Long)
            ' Read-only properties are assignable only here, so a snapshot never changes
            ' afterwards.
            Stage = s : DoneBytes = done : TotalBytes = total
        End Sub
    End Structure

End Namespace
