Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' Global, continuously maintained overview of all TX attempts. Every attempt
''' that is scored (or otherwise assessed) is recorded here.
''' <para>
''' Three files are kept, all in the given folder:
''' </para>
''' <list type="bullet">
'''   <item><description>
''' TX-Overview.json – canonical record (a plain JSON list);
'''   </description></item>
'''   <item><description>
''' TX-Overview.csv – spreadsheet export (semicolon separated, BOM, UTF-8);
'''   </description></item>
'''   <item><description>
''' TX-Overview.txt – plain text view readable in any editor.
'''   </description></item>
''' </list>
''' Writes and reads share a lock.
''' </summary>
Public NotInheritable Class ClassTxResultOverview

    Public Const DataFileName As String = "TX-Overview.json"

    Public Const CsvFileName As String = "TX-Overview.csv"

    Public Const TextFileName As String = "TX-Overview.txt"

    ''' <summary>
    ''' Every load-modify-save runs under this one lock, so concurrent Record and UpdateComment
    ''' calls cannot overwrite each other's changes. It only covers callers in this process.
    ''' </summary>
    Private Shared ReadOnly WriteLock As New Object()

    ' Single source of truth for the exported layout (columns in order)
    Private Shared ReadOnly Columns As String() = {
        "Date", "Time", "Callsign", "Comment", "Attempt", "Category", "Rules", "Key",
        "Duration (s)", "DTM score", "HST credited marks", "HST scored errors",
        "Position", "Sent", "Errors", "Corrections",
        "Spaces expected", "Spaces detected", "Extra spaces", "Missing spaces",
        "WPM", "Report file"
    }

    ''' <summary>
    ''' Only shared members exist, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds one overview record from an analysed attempt.
    ''' </summary>
    Public Shared Function CreateEntry(timestamp As DateTime,
                                       callsign As String,
                                       attempt As String,
                                       category As String,
                                       result As CompareResult,
                                       score As Double,
                                       durationSeconds As Double,
                                       timings As List(Of ClassTiming),
                                       isStraightKey As Boolean,
                                       assessment As TxAssessment,
                                       comment As String,
                                       reportFile As String) As TxOverviewEntry

        ' A missing assessment counts as German DTM rules.
        Dim isHst As Boolean = assessment IsNot Nothing AndAlso assessment.Ruleset = TxRuleset.IaruHst
        ' Only one rule set's columns are filled: DtmScore for DTM, the two HST counts for HST.
        ' The other stays Nothing and exports as an empty cell. CInt and Math.Round both round
        ' halves to even, so 12.5 s becomes 12 and a score of 2.5 becomes 2.
        Dim entry As New TxOverviewEntry With {
            .Timestamp = timestamp,
            .Callsign = If(callsign, "").Trim(),
            .Attempt = If(attempt, "").Trim(),
            .Category = If(category, "").Trim(),
            .Rules = If(isHst, "IARU HST", "German DTM"),
            .KeyMode = If(isStraightKey, "Straight key", "Paddle"),
            .DurationSeconds = CInt(durationSeconds),
            .DtmScore = If(isHst, CType(Nothing, Integer?), CInt(Math.Round(score, 0))),
            .CreditedMarks = If(isHst, CType(assessment.CreditedMarks, Integer?), CType(Nothing, Integer?)),
            .ScoredErrors = If(isHst, CType(assessment.ScoredErrors, Integer?), CType(Nothing, Integer?)),
            .Wpm = ClassResultExporter.AverageWpm(timings),
            .Comment = ClassResultExporter.NormalizeComment(comment),
            .ReportFile = If(reportFile, "")
        }
        ' Without a comparison, the position and count fields keep their default values.
        If result IsNot Nothing Then
            entry.Position = result.LastCorrectPosition
            entry.Sent = result.SentNonSpaceCount
            entry.Errors = result.Errors
            entry.Corrections = result.Corrections
        End If
        If assessment IsNot Nothing AndAlso assessment.Spaces IsNot Nothing Then
            entry.SpacesExpected = assessment.Spaces.Expected
            entry.SpacesDetected = assessment.Spaces.Detected
            entry.ExtraSpaces = assessment.Spaces.Extra.Count
            entry.MissingSpaces = assessment.Spaces.Missing.Count
        End If
        Return entry
    End Function

    ''' <summary>
    ''' Appends or updates one attempt in the overview and refreshes all views.
    ''' Attempts are keyed by their report file, so re-assessments replace the
    ''' previous entry instead of adding duplicates.
    ''' </summary>
    Public Shared Sub Record(folder As String, entry As TxOverviewEntry)
        ' A missing entry is ignored rather than treated as an error.
        If entry Is Nothing Then Return
        SyncLock WriteLock
            Dim entries = Load(folder)
            ' An entry with an empty report file never matches, so it is always appended. Report
            ' names compare case-insensitively.
            Dim index = entries.FindIndex(Function(item)
                                              Return Not String.IsNullOrEmpty(entry.ReportFile) AndAlso
                                                  String.Equals(item.ReportFile, entry.ReportFile,
                                                                StringComparison.OrdinalIgnoreCase)
                                          End Function)
            ' Replacing in place keeps the attempt at its original position in the oldest-first
            ' list.
            If index >= 0 Then
                entries(index) = entry
            Else
                entries.Add(entry)
            End If
            Save(folder, entries)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates the comment of the most recent attempt that produced the given
    ''' report file, then refreshes all views. Returns False when no entry for
    ''' such a report exists.
    ''' </summary>
    Public Shared Function UpdateComment(folder As String, reportFile As String, comment As String) As Boolean
        SyncLock WriteLock
            Dim entries = Load(folder)
            ' Unlike Record, an empty report name is not excluded here. An empty name can
            ' therefore match the latest entry recorded without a report file.
            Dim match = entries.LastOrDefault(Function(item) String.Equals(item.ReportFile, reportFile,
                                                                           StringComparison.OrdinalIgnoreCase))
            If match Is Nothing Then Return False
            ' The match is the object held in the list, so changing it here changes what Save
            ' writes.
            match.Comment = ClassResultExporter.NormalizeComment(comment)
            Save(folder, entries)
            Return True
        End SyncLock
    End Function

    ''' <summary>Reads all attempts (oldest first); empty list if nothing was recorded yet.</summary>
    Public Shared Function ReadEntries(folder As String) As List(Of TxOverviewEntry)
        ' Reading under the lock keeps it from running during a Save, or during a Load that moves
        ' a damaged file aside.
        SyncLock WriteLock
            Return Load(folder)
        End SyncLock
    End Function

    ''' <summary>Rebuilds and writes the CSV and text view from the overview data.</summary>
    Public Shared Sub Refresh(folder As String)
        SyncLock WriteLock
            ' Without recorded data, no views are created, so no header-only files appear.
            If Not File.Exists(Path.Combine(folder, DataFileName)) Then Return
            WriteViews(folder, Load(folder))
        End SyncLock
    End Sub

    Friend Shared Function BuildCsv(entries As IEnumerable(Of TxOverviewEntry)) As String
        Dim csv As New StringBuilder()
        csv.AppendLine(String.Join(";", Columns.Select(Function(caption) CsvField(caption))))
        For Each entry In entries
            Dim entryCells = Cells(entry)
            csv.AppendLine(String.Join(";", entryCells.Select(Function(cell) CsvField(cell))))
        Next
        Return csv.ToString()
    End Function

    Friend Shared Function BuildText(entries As IEnumerable(Of TxOverviewEntry), generated As DateTime) As String
        ' The caption row is included so the column widths also cover the captions.
        Dim rows As New List(Of String()) From {Columns}
        rows.AddRange(entries.Select(Function(entry) Cells(entry)))

        ' Column widths; columns are separated by two spaces
        Dim widths(Columns.Length - 1) As Integer
        For column As Integer = 0 To Columns.Length - 1
            ' A width is the longest cell in that column. For example, a "Date" caption of 4
            ' characters under 10-character dates gives a width of 10.
            widths(column) = rows.Max(Function(row) row(column).Length)
        Next

        Dim text As New StringBuilder()
        ' The count leaves out the caption row.
        text.AppendLine($"OpenShack - TX attempt overview (updated {generated:yyyy-MM-dd HH:mm:ss}, {rows.Count - 1} attempts)")
        text.AppendLine("Full report of each attempt: see the report file in this folder.")
        text.AppendLine()
        For rowIndex As Integer = 0 To rows.Count - 1
            Dim row = rows(rowIndex)
            Dim line As New StringBuilder()
            For column As Integer = 0 To row.Length - 1
                If column > 0 Then line.Append("  ")
                ' The last column is never padded, and TrimEnd drops the padding left when
                ' trailing cells are empty.
                line.Append(If(column = row.Length - 1, row(column), row(column).PadRight(widths(column))))
            Next
            text.AppendLine(line.ToString().TrimEnd())
            ' The rule spans every width plus two spaces per gap. For example, widths 10 and 8
            ' give 10 + 8 + 2 = 20 dashes.
            If rowIndex = 0 Then text.AppendLine(New String("-"c, widths.Sum() + 2 * (widths.Length - 1)))
        Next
        Return text.ToString()
    End Function

    Private Shared Function Cells(entry As TxOverviewEntry) As String()
        ' The invariant culture keeps numbers free of locale group separators. Nothing becomes an
        ' empty cell.
        Dim number As Func(Of Integer?, String) = Function(value As Integer?) If(value.HasValue, value.Value.ToString(CultureInfo.InvariantCulture), "")
        ' The order must match Columns exactly, or cells land under the wrong caption.
        Return {
            entry.Timestamp.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
            entry.Timestamp.ToString("HH:mm:ss", CultureInfo.InvariantCulture),
            entry.Callsign,
            If(entry.Comment, ""),
            entry.Attempt,
            entry.Category,
            entry.Rules,
            entry.KeyMode,
            number(entry.DurationSeconds),
            number(entry.DtmScore),
            number(entry.CreditedMarks),
            number(entry.ScoredErrors),
            number(entry.Position),
            number(entry.Sent),
            number(entry.Errors),
            number(entry.Corrections),
            number(entry.SpacesExpected),
            number(entry.SpacesDetected),
            number(entry.ExtraSpaces),
            number(entry.MissingSpaces),
            number(entry.Wpm),
            If(entry.ReportFile, "")
        }
    End Function

    Private Shared Function CsvField(value As String) As String
        value = If(value, "")
        ' A field is quoted only when it holds the separator, a quote or a line break. Inner
        ' quotes are doubled, so a"b becomes "a""b".
        If value.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
        Return """" & value.Replace("""", """""") & """"
    End Function

    Private Shared Function Load(folder As String) As List(Of TxOverviewEntry)
        Dim dataFile = Path.Combine(folder, DataFileName)
        If Not File.Exists(dataFile) Then Return New List(Of TxOverviewEntry)
        Try
            ' A file containing only null deserializes to Nothing and is treated as empty.
            Return If(JsonConvert.DeserializeObject(Of List(Of TxOverviewEntry))(
                File.ReadAllText(dataFile, Encoding.UTF8)), New List(Of TxOverviewEntry)())
        Catch ex As JsonException
            ' An unreadable overview file must not keep every attempt from being
            ' recorded again – move the damaged file aside and start fresh
            Dim backup = dataFile & ".damaged-" & DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
            File.Move(dataFile, backup)
            Return New List(Of TxOverviewEntry)
        End Try
    End Function

    Private Shared Sub Save(folder As String, entries As List(Of TxOverviewEntry))
        ' The folder is created first, so the first Record works in a new folder.
        Directory.CreateDirectory(folder)
        Dim dataFile = Path.Combine(folder, DataFileName)
        Dim temp = dataFile & ".tmp"
        ' Writing to a temporary file and then replacing the record means an interrupted write
        ' leaves the previous JSON intact.
        File.WriteAllText(temp, JsonConvert.SerializeObject(entries, Formatting.Indented), Encoding.UTF8)
        MoveFile(temp, dataFile, True)
        ' The views are written only after the JSON is saved, so they never show data the record
        ' lacks.
        WriteViews(folder, entries)
    End Sub

    Private Shared Sub WriteViews(folder As String, entries As List(Of TxOverviewEntry))
        WriteView(Path.Combine(folder, CsvFileName), BuildCsv(entries))
        WriteView(Path.Combine(folder, TextFileName), BuildText(entries, DateTime.Now))
    End Sub

    Private Shared Sub WriteView(filePath As String, content As String)
        Try
            ' Encoding.UTF8 writes a BOM, which lets spreadsheet programs recognise the CSV as
            ' UTF-8.
            File.WriteAllText(filePath, content, Encoding.UTF8)
        Catch ex As IOException
            ' The canonical JSON record is already saved; the views are an
            ' export aid and must not disturb scoring
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

End Class
End Namespace
