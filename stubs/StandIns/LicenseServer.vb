Imports System.Text
Imports System.Text.Json

''' <summary>
''' Stand-in for the licence server (LicenseClient.DefaultUrl). It reads the POST the program
''' sends and always refuses, with a status and a message that say why. It never answers ok.
''' </summary>
Public NotInheritable Class LicenseServer

    Public Const Path As String = "/license"

    Public Function Handle(req As Server.Request) As Server.Reply
        If req.Method <> "POST" Then Return Server.Reply.Html("<html><body>POST only</body></html>", 405)
        Dim sent = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(req.Body)
        Dim key As String = Nothing
        sent.TryGetValue("licenseKey", key)
        Dim answer = If(String.IsNullOrEmpty(key),
            New With {.status = "unregistered", .kind = "license", .message = "このPCにはライセンスが登録されていません。お申込みのうえ、届いたライセンスキーを入れてください。"},
            New With {.status = "invalid", .kind = "license", .message = $"ライセンスキー「{key}」は登録されていません。キーを確かめてください。"})
        Return New Server.Reply With {.ContentType = "application/json; charset=utf-8", .Body = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(answer))}
    End Function

End Class
