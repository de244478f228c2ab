Imports System.Text.Json

Namespace Updates

    ''' <summary>更新サーバの config.json の中身</summary>
    Public NotInheritable Class UpdateManifest
        Public Property Version As String = ""
        Public Property UpdateZipUrl As String = ""
        Public Property UpdateZipSha256 As String = ""
        Public Property MinVersion As String = ""

        ''' <summary>
        ''' Case-insensitive matching lets "updateZipUrl" or "UPDATEZIPURL" in the JSON fill
        ''' UpdateZipUrl.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

        ''' <summary>JSON を読む。JSON の null は空のマニフェストになる（Nothing は返さない）。</summary>
        Public Shared Function Parse(json As String) As UpdateManifest
            ' A leading U+FEFF byte-order mark is removed before parsing; the literal JSON null
            ' deserializes to Nothing and is replaced by a fresh manifest. Malformed JSON throws
            ' JsonException, which AppUpdate.IsCheckFailure counts as a failed check.
            Dim m = If(JsonSerializer.Deserialize(Of UpdateManifest)(json.TrimStart(ChrW(&HFEFF)), JsonOptions), New UpdateManifest())
            ' Properties given as null in the JSON are reset to "", so callers never see Nothing
            ' in any of the four.
            m.Version = If(m.Version, "")
            m.UpdateZipUrl = If(m.UpdateZipUrl, "")
            m.UpdateZipSha256 = If(m.UpdateZipSha256, "")
            m.MinVersion = If(m.MinVersion, "")
            Return m
        End Function
    End Class

End Namespace
