' Turns string values into CSV lines and appends one row at a time to a UTF-8 file, writing the
' header only when the file is new.
Imports System.Collections.Generic
Imports System.Text
Imports System.Linq

Namespace Infrastructure
    ''' <summary>
    ''' CSV 行追記の共通ユーティリティ。ファイルが無ければヘッダーを書き込み、
    ''' 値をエスケープした行を追記する。
    ''' </summary>
    Public Module CsvUtil
        Public ReadOnly Utf8Bom As New UTF8Encoding(True)

        Public Function Escape(value As String) As String
            If value Is Nothing Then Return ""
            ' Quotes a field that contains a comma, quote or line break and doubles its inner
            ' quotes, so a"b,c becomes "a""b,c".
            If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                Return """" & value.Replace("""", """""") & """"
            End If
            Return value
        End Function

        Public Function Line(values As IEnumerable(Of String)) As String
            Return String.Join(",", values.Select(AddressOf Escape))
        End Function

        Public Sub AppendLine(path As String, header As String, row As String)
            Dim dir As String = IO.Path.GetDirectoryName(path)
            If Not String.IsNullOrEmpty(dir) Then IO.Directory.CreateDirectory(dir)

            ' This is checked before the writer opens, because opening in append mode creates the
            ' file; a Nothing header writes no header line.
            Dim needsHeader As Boolean = Not IO.File.Exists(path)
            Using sw As New IO.StreamWriter(path, True, Utf8Bom)
                If needsHeader AndAlso header IsNot Nothing Then sw.WriteLine(header)
                sw.WriteLine(row)
            End Using
        End Sub
    End Module
End Namespace
