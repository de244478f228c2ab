Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.Encodings.Web
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models
Imports SyraFen.Core.Licensing
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Purchase

Namespace Settings

    ''' <summary>
    ''' Window and live-view state; the initial values are the defaults used when a key is absent
    ''' from the file.
    ''' </summary>
    Public NotInheritable Class UiSettings
        Public Property WindowBounds As String = ""
        Public Property Maximized As Boolean
        Public Property HideFinishedRaces As Boolean = True
        Public Property SelectedBetType As BetType = BetType.Trifecta
        ' Next-race auto-follow. Defaults on.
        Public Property AutoFollowNextRace As Boolean = True

        ' Auto-live mode. Defaults on.
        Public Property AutoLive As Boolean = True

        ' Last venue chosen for the TOP slot in live mode (0 = none).
        Public Property LiveTopVenue As Integer

        ' Last venue chosen for the BOTTOM slot in live mode (0 = none).
        Public Property LiveBottomVenue As Integer

        ' Wide split mode. Persisted across sessions.
        Public Property LiveWide As Boolean

        ' Venue ids whose result tiles are collapsed (not shown).
        Public Property ResultHiddenVenues As New HashSet(Of Integer)
    End Class

    ''' <summary>
    ''' Root of settings.json; each section starts as a fresh instance, so a section missing from
    ''' the file loads with its defaults.
    ''' </summary>
    Public NotInheritable Class AppSettings
        Public Property Monitor As MonitorSettings = New MonitorSettings
        Public Property Movers As MoverThresholds = New MoverThresholds
        Public Property Purchase As PurchaseSettings = New PurchaseSettings
        Public Property Ui As UiSettings = New UiSettings
        Public Property License As LicenseSettings = New LicenseSettings

        ' Root directory under which the app keeps its data; the log output
        ' goes under Log. Empty string means "use the default path".
        Public Property DataDirectory As String = ""

        ' Resolved data directory (falls back to AppPaths.DefaultDataDirectory
        ' when DataDirectory is blank). Never persisted.
        <JsonIgnore>
        Public ReadOnly Property EffectiveDataDirectory As String
            Get
                ' Whitespace-only counts as blank and falls back to the default path.
                If Not String.IsNullOrWhiteSpace(DataDirectory) Then
                    Return DataDirectory
                End If
                Return AppPaths.DefaultDataDirectory
            End Get
        End Property

        ' Log directory derived from EffectiveDataDirectory.
        <JsonIgnore>
        Public ReadOnly Property LogDirectory As String
            Get
                ' For example, a DataDirectory of "D:\Boat" gives "D:\Boat\Log".
                Return Path.Combine(EffectiveDataDirectory, "Log")
            End Get
        End Property
    End Class

    Public Module SettingsStore

        Private ReadOnly JsonOptions As JsonSerializerOptions = CreateJsonOptions()

        Private Function CreateJsonOptions() As JsonSerializerOptions
            Dim o As New JsonSerializerOptions With {
                .WriteIndented = True,
                .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
            }
            ' Enums are stored by name, e.g. "Trifecta"; renaming a member makes older files fall
            ' back to defaults.
            o.Converters.Add(New JsonStringEnumConverter())
            Return o
        End Function

        Public ReadOnly Property SettingsPath As String
            Get
                Return Path.Combine(AppPaths.SettingsDirectory, "settings.json")
            End Get
        End Property

        Public Function Load(Optional path As String = Nothing) As AppSettings
            path = If(path, SettingsPath)
            If Not File.Exists(path) Then Return New AppSettings
            Try
                ' A file containing only null also yields defaults.
                Return If(JsonSerializer.Deserialize(Of AppSettings)(
                    File.ReadAllText(path), JsonOptions), New AppSettings)
            Catch e As JsonException
                ' Keeps the unreadable file and replaces any earlier .bad copy; only JSON errors
                ' are caught, so I/O failures still throw.
                File.Copy(path, path & ".bad", True)
                Return New AppSettings
            End Try
        End Function

        Public Sub Save(settings As AppSettings, Optional path As String = Nothing)
            path = If(path, SettingsPath)
            Dim tmp = path & ".tmp"
            ' Writing to a temp file first means a failed write leaves the existing settings file
            ' untouched.
            File.WriteAllText(tmp, JsonSerializer.Serialize(settings, JsonOptions))
            File.Copy(tmp, path, True)
            File.Delete(tmp)
        End Sub

    End Module

End Namespace
