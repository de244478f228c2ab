Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography

Namespace Updates

    ''' <summary>更新 zip のダウンロード、SHA-256 の確認、展開</summary>
    Public NotInheritable Class UpdateInstaller

        ''' <summary>
        ''' Only shared members are used, so the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>64 桁の16進数か</summary>
        Public Shared Function IsSha256Hex(s As String) As Boolean
            ' Uri.IsHexDigit accepts both upper and lower case, so either spelling of a digest
            ' passes; Nothing or any length other than 64 returns False before any character is
            ' checked.
            Return s IsNot Nothing AndAlso s.Length = 64 AndAlso s.All(AddressOf Uri.IsHexDigit)
        End Function

        ''' <summary>
        ''' ダウンロードし、ハッシュを確かめてから installDir に展開する。
        ''' ハッシュが合わなければ InvalidDataException で、何も書き換えない。
        ''' </summary>
        Public Shared Async Function DownloadVerifyApplyAsync(http As HttpClient, result As UpdateCheckResult, installDir As String,
                                                              progress As IProgress(Of UpdateProgress),
                                                              ct As Threading.CancellationToken) As Task
            ' Checked before anything is downloaded, so a refused update creates no temporary
            ' file.
            If Not result.CanAutoUpdate Then Throw New InvalidOperationException("この更新は自動では適用できません。")
            ' The GUID in "N" form (32 hex digits, no dashes) gives each call its own temporary
            ' zip, so two installs never share a file.
            Dim zipPath = Path.Combine(Path.GetTempPath(), $"update-{Guid.NewGuid():N}.zip")
            Try
                ' ResponseHeadersRead returns as soon as the headers arrive, so the body is
                ' streamed to disk in chunks instead of being buffered whole in memory.
                Using resp = Await http.GetAsync(result.Manifest.UpdateZipUrl, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                    resp.EnsureSuccessStatusCode()
                    ' A missing Content-Length becomes 0, which progress receivers read as "total
                    ' unknown".
                    Dim total = If(resp.Content.Headers.ContentLength, 0L)
                    Using src = Await resp.Content.ReadAsStreamAsync().ConfigureAwait(False),
                          dst = File.Create(zipPath)
                        ' 81919 is the upper bound, so the buffer holds 81920 bytes.
                        Dim buf(81919) As Byte
                        Dim done = 0L
                        Do
                            ' Zero bytes read marks the end of the stream; progress is reported
                            ' after every chunk with the running byte count.
                            Dim n = Await src.ReadAsync(buf, 0, buf.Length, ct).ConfigureAwait(False)
                            If n = 0 Then Exit Do
                            Await dst.WriteAsync(buf, 0, n, ct).ConfigureAwait(False)
                            done += n
                            progress?.Report(New UpdateProgress(UpdateStage.Downloading, done, total))
                        Loop
                    End Using
                End Using

                progress?.Report(New UpdateProgress(UpdateStage.Verifying, 0, 0))
                Dim actual As String
                Using sha = SHA256.Create(), fs = File.OpenRead(zipPath)
                    ' The digest is written as two lowercase hex digits per byte, 64 characters in
                    ' all, and is compared below ignoring case and any blanks around the manifest
                    ' value.
                    actual = String.Concat(sha.ComputeHash(fs).Select(Function(b) b.ToString("x2")))
                End Using
                If Not String.Equals(actual, result.Manifest.UpdateZipSha256.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("ダウンロードしたファイルのハッシュが一致しません。")
                End If

                ' Apply runs only after the hash matched, so a mismatch never reaches the install
                ' directory.
                progress?.Report(New UpdateProgress(UpdateStage.Applying, 0, 0))
                Apply(zipPath, installDir)
            Finally
                Try
                    ' Runs on success and failure alike; only an IOException from the delete is
                    ' swallowed.
                    File.Delete(zipPath)
                Catch ex As IOException
                End Try
            End Try
        End Function

        ' 動いているファイルは上書きできないことがあるので、古いファイルは .old に退けてから展開する。
        Private Shared Sub Apply(zipPath As String, installDir As String)
            ' Entries with an empty Name are directory entries and are skipped; their folders are
            ' created from the file paths instead.
            Using zip = ZipFile.OpenRead(zipPath)
                For Each entry In zip.Entries
                    If String.IsNullOrEmpty(entry.Name) Then Continue For
                    Dim target = Path.GetFullPath(Path.Combine(installDir, entry.FullName))
                    ' Entries whose resolved path does not begin with the full install directory
                    ' path (compared ignoring case) are skipped, so names such as "../x" are not
                    ' written outside it.
                    If Not target.StartsWith(Path.GetFullPath(installDir), StringComparison.OrdinalIgnoreCase) Then Continue For
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If File.Exists(target) Then
                        ' File.Move fails when the destination exists, so an earlier ".old" is
                        ' removed first; ExtractToFile without overwrite also needs the target
                        ' gone, which the move ensures.
                        File.Delete(target & ".old")
                        File.Move(target, target & ".old")
                    End If
                    entry.ExtractToFile(target)
                Next
            End Using
        End Sub

    End Class

End Namespace
