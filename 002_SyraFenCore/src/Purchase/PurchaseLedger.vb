' Keeps a purchase ledger as one JSON object per line, in one file per race date, and caches each
' day's entries in memory keyed by OrderId. Append derives the day from the entry's race string,
' makes sure that day is loaded, writes the line and updates the cache; Entries returns the cached
' day sorted by time. A day's cache is rebuilt whenever the file's size or UTC write time differs
' from the stamp recorded at load or append, so changes made outside this class are picked up. All
' cache and stamp access happens under one lock.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports SyraFen.Core.Infrastructure

Namespace Purchase

    ''' <summary>
    ''' 投票台帳を日付ごとの JSONL で保存する
    ''' </summary>
    Public NotInheritable Class PurchaseLedger

        Private Shared ReadOnly JsonOptions As JsonSerializerOptions = CreateJsonOptions()
        Private ReadOnly _directory As String
        Private ReadOnly _lock As New Object
        ''' <summary>
        ''' Per-day cache from OrderId to entry; a later line with the same OrderId replaces an
        ''' earlier one, so the last record for an order wins.
        ''' </summary>
        Private ReadOnly _byDay As New Dictionary(Of Date, Dictionary(Of String, LedgerEntry))
        ''' <summary>
        ''' Size and UTC last-write time of each day's file as last seen, compared by LoadDay to
        ''' decide whether the cached bucket is stale.
        ''' </summary>
        Private ReadOnly _stamps As New Dictionary(Of Date, (Length As Long, Modified As Date))


        Private Shared Function CreateJsonOptions() As JsonSerializerOptions
            Dim options = New JsonSerializerOptions With {
                .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
            }
            ' Enums such as BetType and Status are written as names, and the same options are used
            ' for reading, so stored lines stay readable if enum numbers change.
            options.Converters.Add(New JsonStringEnumConverter())
            Return options
        End Function


        ''' <summary>台帳を保存するフォルダを指定して生成する</summary>
        Public Sub New(directory As String)
            _directory = directory
        End Sub


        ''' <summary>JSON台帳のパス</summary>
        Public Function FilePath(day As Date) As String
            Return IO.Path.Combine(_directory, $"Ledger_{day:yyyyMMdd}.jsonl")
        End Function


        ''' <summary>
        ''' 台帳エントリのレース情報に記載されているレース日付を取得する
        ''' </summary>
        Public Shared Function RaceDateOf(entry As LedgerEntry) As Date
            ' Race must start with an eight-digit yyyyMMdd date; anything else throws here, before
            ' Append takes the lock or writes the file, and the result has no time part.
            Return Date.ParseExact(entry.Race.Substring(0, 8), "yyyyMMdd", CultureInfo.InvariantCulture)
        End Function


        ''' <summary>
        ''' 購入記録を追記
        ''' </summary>
        Public Sub Append(entry As LedgerEntry)
            Dim day = RaceDateOf(entry)
            SyncLock _lock
                ' Loading first ensures the bucket already holds the file's existing lines, so
                ' adding the new entry does not leave a partial cache.
                Dim bucket = LoadDay(day)
                IO.Directory.CreateDirectory(_directory)
                IO.File.AppendAllText(FilePath(day), JsonSerializer.Serialize(entry, JsonOptions) & Environment.NewLine, CsvUtil.Utf8Bom)
                bucket(entry.OrderId) = entry
                ' Re-stamping after the write lets the next LoadDay see matching size and time and
                ' keep this bucket instead of rereading the file.
                _stamps(day) = StampOf(FilePath(day))
            End SyncLock
        End Sub


        ''' <summary>指定した日付の台帳一覧を取得する</summary>
        Public Function Entries(day As Date) As IReadOnlyList(Of LedgerEntry)
            SyncLock _lock
                ' Taking only the date part matches the midnight dates used as keys by Append, and
                ' the result is a new list, so callers can enumerate it without holding the lock.
                Return LoadDay(day.Date).Values.OrderBy(Function(e) e.Time).ToList()
            End SyncLock
        End Function


        ''' <summary>
        ''' 台帳ファイルの情報を取得する
        ''' </summary>
        ''' <param name="p">台帳ファイル</param>
        ''' <returns>台帳ファイル 情報(サイズ、最終更新日時)</returns>
        Private Shared Function StampOf(p As String) As (Length As Long, Modified As Date)
            Dim fi As New IO.FileInfo(p)
            ' A missing file gets the stamp (0, MinValue), so an empty day stays cached until a
            ' file appears and changes the stamp.
            If Not fi.Exists Then Return (0L, Date.MinValue)
            Return (fi.Length, fi.LastWriteTimeUtc)
        End Function


        ''' <summary>指定した日付に紐づく台帳をキャッシュ、もしくは再読み込みする</summary>
        Private Function LoadDay(day As Date) As Dictionary(Of String, LedgerEntry)
            Dim bucket As Dictionary(Of String, LedgerEntry) = Nothing
            Dim p = FilePath(day)
            Dim current = StampOf(p)
            Dim last As (Length As Long, Modified As Date) = Nothing
            ' The cached bucket is reused only when both it and a stamp exist and both size and
            ' write time are unchanged.
            If _byDay.TryGetValue(day, bucket) AndAlso _stamps.TryGetValue(day, last) AndAlso
               last.Length = current.Length AndAlso last.Modified = current.Modified Then Return bucket
            bucket = New Dictionary(Of String, LedgerEntry)
            ' The stamp is taken before reading, so a write landing during the read leaves a newer
            ' file stamp and forces another reload next time.
            _stamps(day) = current
            If IO.File.Exists(p) Then
                For Each jsonLine In IO.File.ReadAllLines(p, CsvUtil.Utf8Bom)
                    ' Blank lines are skipped, and a line that fails to parse is dropped so one
                    ' bad line does not hide the rest of the day.
                    If String.IsNullOrWhiteSpace(jsonLine) Then Continue For
                    Try
                        Dim entry = JsonSerializer.Deserialize(Of LedgerEntry)(jsonLine, JsonOptions)
                        If entry IsNot Nothing Then bucket(entry.OrderId) = entry
                    Catch ex As JsonException
                        ' 不正行は読み飛ばす
                    End Try
                Next
            End If
            _byDay(day) = bucket
            Return bucket
        End Function


        ''' <summary>注文を台帳エントリに変換する</summary>
        Public Shared Function FromOrder(
            order As BetOrder,
            isDryRun As Boolean,
            status As LedgerStatus,
            time As Date
        ) As LedgerEntry
            ' The combinations are copied into a new list so later edits to the order do not alter
            ' the entry; Race is stored as its string form, which RaceDateOf later parses for the
            ' day.
            Return New LedgerEntry With {
                .OrderId = order.OrderId,
                .Fingerprint = order.Fingerprint,
                .Race = order.Race.ToString(),
                .RaceName = order.Race.DisplayName,
                .BetType = order.BetType,
                .Combinations = order.Combinations.ToList(),
                .UnitYen = order.UnitYen,
                .TotalYen = order.TotalYen,
                .IsDryRun = isDryRun,
                .Status = status,
                .Time = time
            }
        End Function


    End Class

End Namespace
