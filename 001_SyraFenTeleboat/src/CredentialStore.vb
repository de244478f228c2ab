' Keeps the Teleboat login values as JSON encrypted with DPAPI for the current Windows user, in
' one fixed file under the settings directory. Save turns the credentials into JSON bytes,
' encrypts them, writes them to a temp file and then copies that over the target. Load decrypts
' and deserializes in the reverse order. Save and Load both zero their plaintext buffer when they
' finish.
Imports System.IO
Imports System.Text.Json
Imports System.Security.Cryptography
Imports SyraFen.Core.Infrastructure

''' <summary>
''' テレボートのログイン情報 4 種（加入者番号 / 暗証番号 / 認証用パスワード / 投票用パスワード）。
''' 加入者番号・暗証番号・認証用パスワードは必須、投票用パスワードは最後の「投票する」まで
''' 自動で進めるときに使う。
''' </summary>
Public NotInheritable Class TeleboatCredentials

    Public Property MemberNo As String = ""
    Public Property Pin As String = ""
    Public Property AuthPassword As String = ""
    Public Property VotePassword As String = ""

    ''' <summary>必須項目（加入者番号・暗証番号・認証用パスワード）が揃っているか。</summary>
    Public ReadOnly Property IsComplete As Boolean
        Get
            ' The vote password is not required here. HasVotePassword checks it separately, so
            ' login can work without it.
            Return MemberNo.Length > 0 AndAlso Pin.Length > 0 AndAlso AuthPassword.Length > 0
        End Get
    End Property

    ''' <summary>投票用パスワードが保存されているか（これがあると最後の「投票する」まで自動化できる）。</summary>
    Public ReadOnly Property HasVotePassword As Boolean
        Get
            Return Not String.IsNullOrEmpty(VotePassword)
        End Get
    End Property

End Class

''' <summary>
''' テレボートの 4 情報を <c>{SettingsDirectory}/teleboat.cred</c> に JSON で保存。
''' Windows の CryptProtectData（DPAPI）で暗号化する。
''' 復号に必要な鍵素材はユーザーのログオン資格情報に紐づく（他ユーザー・他マシンでは読めない）。
''' </summary>
Public Module CredentialStore

    ' 同一マシン・同一ログオンユーザーのプロセスはこれで復号できる。entropy はアプリ内固有値で、
    ' ユーザーに見せる秘密の鍵ではない（本アプリのデータを他と区別する程度）。
    Private ReadOnly Entropy As Byte() =
        System.Text.Encoding.UTF8.GetBytes("SyraFen.Teleboat.v1")

    Public ReadOnly Property FilePath As String
        Get
            Return Path.Combine(AppPaths.SettingsDirectory, "teleboat.cred")
        End Get
    End Property

    Public Function Exists() As Boolean
        Return File.Exists(FilePath)
    End Function

    Public Sub Save(cred As TeleboatCredentials)
        Dim plain As Byte() = JsonSerializer.SerializeToUtf8Bytes(cred)
        Try
            Dim protectedBytes As Byte() =
                ProtectedData.Protect(plain, Entropy,
                                      DataProtectionScope.CurrentUser)
            ' 一時ファイルに書いてから差し替え（書きかけの破損を避ける）。
            Dim tmp As String = FilePath & ".tmp"
            File.WriteAllBytes(tmp, protectedBytes)
            ' Overwrite True replaces any existing credential file. The temp file is deleted only
            ' after the copy returns.
            File.Copy(tmp, FilePath, True)
            File.Delete(tmp)
        Finally
            ' 平文 JSON は処理後ただちに破棄する（暗証番号・パスワードを常駐させない）。
            Array.Clear(plain, 0, plain.Length)
        End Try
    End Sub

    Public Function Load() As TeleboatCredentials
        ' When no file exists, Load returns Nothing rather than an empty credentials object.
        If Not Exists() Then Return Nothing
        Dim protectedBytes As Byte() = File.ReadAllBytes(FilePath)
        ' DPAPI throws CryptographicException when the bytes can't be decrypted for this user.
        ' Load does not catch it, so callers get the exception.
        Dim plain As Byte() =
            ProtectedData.Unprotect(protectedBytes, Entropy,
                                    DataProtectionScope.CurrentUser)
        Try
            Return JsonSerializer.Deserialize(Of TeleboatCredentials)(plain)
        Finally
            Array.Clear(plain, 0, plain.Length)
        End Try
    End Function

    Public Sub Delete()
        ' Deleting when there is no file does nothing.
        If Exists() Then File.Delete(FilePath)
    End Sub

End Module
