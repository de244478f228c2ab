' Names the stages that an update reports while it progresses.
Namespace Updates

    ''' <summary>アップデート進行ステージ</summary>
    Public Enum UpdateStage
        Downloading
        Verifying
        Applying
    End Enum

End Namespace
