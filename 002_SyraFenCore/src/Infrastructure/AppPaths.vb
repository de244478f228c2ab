' Resolves the per-user application folder under the local application data directory. The folder
' is created on every read so callers can write into it immediately, and the data directory is the
' same folder.
Namespace Infrastructure
    ''' <summary>
    ''' 共通の設定/データディレクトリ (%LOCALAPPDATA%\SyraFen)。
    ''' </summary>
    Public Module AppPaths
        Public Const AppFolderName As String = "SyraFen"

        Public ReadOnly Property SettingsDirectory As String
            Get
                Return EnsureDir(IO.Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    AppFolderName))
            End Get
        End Property

        Public ReadOnly Property DefaultDataDirectory As String
            Get
                Return SettingsDirectory
            End Get
        End Property

        Public Function EnsureDir(dir As String) As String
            ' Does nothing if the folder already exists; the path is returned unchanged so calls
            ' can be chained.
            IO.Directory.CreateDirectory(dir)
            Return dir
        End Function
    End Module
End Namespace
