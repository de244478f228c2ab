Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Stand-in for the update server (UpdateChecker.ManifestUrl): a manifest (config.json) naming
''' a newer version, and the zip it names, built here, with that zip's real SHA-256.
''' </summary>
Public NotInheritable Class UpdateServer

    Public Const Prefix As String = "/update"

    Public Property Version As String = "1.1.0"
    Public Property MinVersion As String = "1.0.0"
    ''' <summary>When set, the manifest names this hash instead of the zip's own.</summary>
    Public Property HashOverride As String

    ''' <summary>The update: a note of the version it brings; the same bytes for the same version.</summary>
    Public Function BuildZip() As Byte()
        Using ms As New MemoryStream()
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Dim entry = zip.CreateEntry("update-version.txt")
                ' A fixed time, so the zip of a version has the same bytes (and hash) whenever it is asked for.
                entry.LastWriteTime = New DateTimeOffset(2026, 1, 1, 0, 0, 0, TimeSpan.Zero)
                Using w As New StreamWriter(entry.Open(), Encoding.UTF8)
                    w.Write(Version)
                End Using
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Public Function Handle(req As Server.Request, baseUrl As String) As Server.Reply
        Select Case req.Path
            Case Prefix & "/config.json"
                Dim zip = BuildZip()
                Dim hash As String
                Using sha = SHA256.Create()
                    hash = String.Concat(sha.ComputeHash(zip).Select(Function(b) b.ToString("x2")))
                End Using
                Dim manifest = New With {.version = Version, .updateZipUrl = $"{baseUrl}{Prefix}/update.zip", .updateZipSha256 = If(HashOverride, hash), .minVersion = MinVersion}
                Return New Server.Reply With {.ContentType = "application/json; charset=utf-8", .Body = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(manifest))}
            Case Prefix & "/update.zip"
                Return New Server.Reply With {.ContentType = "application/zip", .Body = BuildZip()}
        End Select
        Return Server.Reply.Html("<html><body>not found</body></html>", 404)
    End Function

End Class
