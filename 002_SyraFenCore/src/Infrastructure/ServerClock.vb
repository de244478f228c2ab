' Estimates the site's clock from HTTP Date headers and exposes it as JST through Now. Each
' Observe call adds a sample of round-trip time and offset, keeps the latest twenty, and adopts
' the offset of the fastest sample. Now then adds that offset and nine hours to the local UTC
' time. Until the first valid sample arrives, Offset is zero and IsSynced is false.
Imports System.Linq

Namespace Infrastructure
    ''' <summary>
    ''' boatrace.jp の HTTP Date ヘッダーから JST の現在時刻を逆算する。
    ''' 複数サンプルの min(RTT) を採用して不正確な測定によるドリフトを避ける。
    ''' </summary>
    Public NotInheritable Class ServerClock
        Implements IClock

        Private Const MaxSamples As Integer = 20
        Private Shared ReadOnly Jst As TimeSpan = TimeSpan.FromHours(9)

        Private ReadOnly _lock As New Object()
        Private ReadOnly _samples As New Queue(Of (Rtt As TimeSpan, Offset As TimeSpan))()
        Private _offset As TimeSpan = TimeSpan.Zero
        Private _synced As Boolean

        ''' <summary>校正結果を反映した JST 現在時刻。</summary>
        Public ReadOnly Property Now As DateTime Implements IClock.Now
            Get
                ' Kind is Unspecified because the value is JST wall time, which is neither the
                ' machine's local time nor UTC.
                Return DateTime.SpecifyKind(
                    DateTime.UtcNow + Offset + Jst, DateTimeKind.Unspecified)
            End Get
        End Property

        ''' <summary>UTC 基準の補正項。</summary>
        Public ReadOnly Property Offset As TimeSpan
            Get
                SyncLock _lock
                    Return _offset
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsSynced As Boolean
            Get
                SyncLock _lock
                    Return _synced
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' サーバーの Date ヘッダーと送受信時刻からオフセットを算出し、
        ''' 直近サンプルのうち RTT 最小のものを採用する。不正なレスポンスは無視。
        ''' </summary>
        Public Sub Observe(
                serverDate As DateTimeOffset?,
                sentUtc As DateTime,
                headersReceivedUtc As DateTime)
            If Not serverDate.HasValue Then Return
            Dim rtt = headersReceivedUtc - sentUtc
            If rtt < TimeSpan.Zero OrElse rtt > TimeSpan.FromSeconds(30) Then Return
            ' サーバーの Date は秒精度なので、秒の中央 (0.5 秒) を仮定して補正する。
            Dim serverUtc = serverDate.Value.UtcDateTime.AddMilliseconds(500)
            SyncLock _lock
                ' The offset is server time minus the time the headers arrived; a Date at second 0
                ' received at local second 1.2 gives 0.5 − 1.2 = −0.7 seconds.
                _samples.Enqueue((rtt, serverUtc - headersReceivedUtc))
                While _samples.Count > MaxSamples
                    _samples.Dequeue()
                End While
                ' The lowest RTT wins because its timing is the least blurred; OrderBy is stable,
                ' so on equal RTTs the oldest kept sample wins.
                _offset = _samples.OrderBy(Function(s) s.Rtt).First().Offset
                _synced = True
            End SyncLock
        End Sub
    End Class
End Namespace
