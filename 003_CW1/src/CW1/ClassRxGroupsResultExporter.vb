Imports System.Text

Namespace CW1

    ''' <summary>
    ''' Exports a finished RX Groups run (ClassRxGroupsResult) to the local AppData
    ''' folder: one TXT for each run (header with comment, sheet, details, the
    ''' original sent text and what was copied), plus one line in an overview CSV
    ''' for spreadsheets.
    ''' </summary>
    Public NotInheritable Class ClassRxGroupsResultExporter

        Private Const OverviewFileName As String = "RXGroups-overview.csv"
        ''' <summary>
        ''' UpdateComment finds the comment line by this prefix without its trailing spaces, so
        ''' changing the text makes comment lines in files already written impossible to update.
        ''' </summary>
        Private Const CommentPrefix As String = "  Comment:       "

        ''' <summary>CSV header for the overview file (';' as delimiter so that
        ''' spreadsheets in de-DE region interpret the columns correctly).</summary>
        Public Const CsvHeader As String = "Date;Time;Callsign;Attempt;Category;SpeedCpm;" & _
                                            "Score;Valid;Errors;Wrong;Missed;Additional;" & _
                                            "SentMarks;Accuracy;PlayedCpm;FarnsworthCpm;" & _
                                            "Audio;Frequency;LastCharacterEnd;StoppedAt;" & _
                                            "Comment;File"

        ''' <summary>
        ''' Only shared members; the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Everything about the run that the result file shows, besides the
        ''' result itself. All fields can keep their defaults, the file simply then
        ''' shows less.</summary>
        Public Class RunInfo
            ''' <summary>Point of time of the run.</summary>
            Public Property Timestamp As DateTime = DateTime.Now
            ''' <summary>Callsign at the time of the run.</summary>
            Public Property Callsign As String = ""
            ''' <summary>Attempt number, starting at 1, 0 if unknown.</summary>
            Public Property Attempt As Integer
            ''' <summary>Effective Farnsworth speed in CpM, 0 = off.</summary>
            Public Property FarnsworthMarks As Integer
            ''' <summary>"Computer" or "File".</summary>
            Public Property AudioSource As String = "Computer"
            ''' <summary>Center frequency of the reception in Hz.</summary>
            Public Property FrequencyHz As Integer
            ''' <summary>Speed the audio was played at in CpM; 0 = only the audio
            ''' source is shown.</summary>
            Public Property PlayedMarks As Double
            ''' <summary>Dot length the audio was played at in ms.</summary>
            Public Property DotMs As Double
            ''' <summary>Measured end of the last played character in seconds from
            ''' the start.</summary>
            Public Property LastCharacterSeconds As Double
            ''' <summary>When stopped early: measured time of the stop in seconds
            ''' from the start, the rest of the minute counts as missed. Nothing
            ''' when not stopped.</summary>
            Public Property StoppedAtSeconds As Double?
            ''' <summary>Optional comment. It can be changed later with
            ''' UpdateComment.</summary>
            Public Property Comment As String = ""
        End Class

        ''' <summary>Folder override for testing environments; otherwise the
        ''' AppData folder "RXGroups" under ClassAppDataPaths is used.</summary>
        Friend Shared Property FolderOverride As String = Nothing

        ''' <summary>Destination folder for the result files.</summary>
        Public Shared ReadOnly Property Folder As String
            Get
                ' An empty override counts as none, so the AppData folder is used.
                If Not String.IsNullOrEmpty(FolderOverride) Then Return FolderOverride
                Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "RXGroups")
            End Get
        End Property

        ''' <summary>Path of the overview CSV.</summary>
        Public Shared ReadOnly Property OverviewPath As String
            Get
                Return IO.Path.Combine(Folder, OverviewFileName)
            End Get
        End Property

        ''' <summary>
        ''' Renders the received text as a result sheet for checking, in blocks of
        ''' up to five words. Each block has a sent line, a copy line under it in the
        ''' same character columns, and a note line; words are separated by a space.
        '''
        ''' The note line shows for each column:
        '''   "." correctly copied
        '''   "x" copied wrongly (sent character above, copied character below)
        '''   "_" not answered (missing)
        '''   "+" extra answer (additional character, no character in the sent text)
        ''' </summary>
        Public Shared Function RenderSheet(result As ClassRxGroupsResult) As String
            ' A missing result or an empty column list gives a one-line placeholder instead of an
            ' empty sheet.
            If result Is Nothing OrElse result.Columns Is Nothing OrElse
               result.Columns.Count = 0 Then
                Return "(nothing sent)"
            End If

            ' Group the columns into words: a new word starts at each word start;
            ' extra characters stay with the preceding word.
            Dim words As New List(Of List(Of ClassTrainerCopyDiff.CopyDiffColumn))
            For Each column In result.Columns
                ' The first column always opens a word, even if it is Extra or has no WordStart,
                ' so words(words.Count - 1) always exists.
                If words.Count = 0 OrElse
                   (column.State <> ClassTrainerCopyDiff.CopyDiffState.Extra AndAlso column.WordStart) Then
                    words.Add(New List(Of ClassTrainerCopyDiff.CopyDiffColumn)())
                End If
                ' An Extra column never opens a word, so it is added to the word before it.
                words(words.Count - 1).Add(column)
            Next

            Dim sb As New StringBuilder()
            Dim maxPerRow As Integer = 5
            ' With 12 words the blocks start at 0, 5 and 10 and are headed "Groups 1-5", "Groups
            ' 6-10" and "Groups 11-12".
            For start As Integer = 0 To words.Count - 1 Step maxPerRow
                Dim chunk = words.Skip(start).Take(maxPerRow).ToList()
                ' Build sent line, copy line, and note line next to each other per word (fixed columns).
                Dim senderLine As New StringBuilder("SENT  ")
                Dim copyLine As New StringBuilder("COPY  ")
                Dim noteLine As New StringBuilder("      ")
                For w As Integer = 0 To chunk.Count - 1
                    ' The separator goes into all three lines at once; adding it to only one would
                    ' shift every later column.
                    If w > 0 Then
                        senderLine.Append(" "c)
                        copyLine.Append(" "c)
                        noteLine.Append(" "c)
                    End If
                    For Each col In chunk(w)
                        ' Each handled state appends exactly one character to each line, which
                        ' keeps the three lines the same width.
                        Select Case col.State
                            Case ClassTrainerCopyDiff.CopyDiffState.Correct
                                senderLine.Append(col.SentChar)
                                copyLine.Append(col.AnswerChar)
                                noteLine.Append("."c)
                            Case ClassTrainerCopyDiff.CopyDiffState.Substituted
                                senderLine.Append(col.SentChar)
                                copyLine.Append(col.AnswerChar)
                                noteLine.Append("x"c)
                            Case ClassTrainerCopyDiff.CopyDiffState.Missed
                                senderLine.Append(col.SentChar)
                                copyLine.Append("_"c)
                                noteLine.Append("_"c)
                            Case ClassTrainerCopyDiff.CopyDiffState.Extra
                                ' The blank in the sent line holds the column for the extra
                                ' character copied below it.
                                senderLine.Append(" "c)
                                copyLine.Append(col.AnswerChar)
                                noteLine.Append("+"c)
                        End Select
                    Next
                Next
                sb.AppendLine($"Groups {start + 1}-{start + chunk.Count}")
                sb.AppendLine(senderLine.ToString())
                sb.AppendLine(copyLine.ToString())
                ' Only the note line is trimmed. The sent and copy lines keep their full width.
                sb.AppendLine(noteLine.ToString().TrimEnd())
                sb.AppendLine()
            Next
            ' Removes the blank line after the last block.
            Return sb.ToString().TrimEnd()
        End Function

        ''' <summary>Builds the full text of a result file: header, sheet (see
        ''' RenderSheet), details and the sent and copied text.</summary>
        Public Shared Function BuildResultText(info As RunInfo,
                                               result As ClassRxGroupsResult) As String
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim sb As New StringBuilder()

            sb.AppendLine("═══════════════════════════════════════════════════════════════")
            sb.AppendLine("  OpenShack  —  RX Groups (IARU HST receiving)")
            sb.AppendLine("═══════════════════════════════════════════════════════════════")
            sb.AppendLine()
            If Not String.IsNullOrWhiteSpace(info.Callsign) Then _
                sb.AppendLine($"  Callsign:      {info.Callsign}")
            If info.Attempt > 0 Then _
                sb.AppendLine($"  Attempt:       {info.Attempt}")
            ' The comment line is always written, so that UpdateComment can find it later.
            sb.AppendLine(CommentPrefix & (If(info.Comment, "").Replace(vbCr, " ").Replace(vbLf, " ")))
            ' Formatted with the current culture, unlike the CSV; ':' in this format is the
            ' culture's time separator.
            sb.AppendLine($"  Timestamp:     {info.Timestamp:yyyy-MM-dd HH:mm:ss}")
            sb.AppendLine($"  Category:      {result.Category}")
            sb.AppendLine($"  Speed:         {ClassRxGroupsText.SpeedLabel(result.SpeedMarks)}")
            ' Played speed and dot length are shown only when a played speed is known; otherwise
            ' only the audio source is shown.
            If info.PlayedMarks > 0 Then
                sb.AppendLine($"  Played:        {info.PlayedMarks.ToString("0.0", inv)} CpM, " &
                              $"dot {info.DotMs.ToString("0.0", inv)} ms ({info.AudioSource})")
            Else
                sb.AppendLine($"  Audio:         {info.AudioSource}")
            End If
            ' Zero or a negative value is shown as "off".
            Dim farnsworthText As String = If(info.FarnsworthMarks > 0,
                                              "effective " & ClassRxGroupsText.FarnsworthLabel(info.FarnsworthMarks), "off")
            sb.AppendLine($"  Farnsworth:    {farnsworthText}")
            sb.AppendLine($"  Frequency:     {info.FrequencyHz} Hz")
            ' Timing information: relative to the first character in the total minute
            ' of 60 seconds.
            If info.LastCharacterSeconds > 0 Then _
                sb.AppendLine($"  Minute:        60 s from the first character; the last character " &
                              $"ends at {info.LastCharacterSeconds.ToString("0.0", inv)} s")
            ' When stopped early, the rest of the minute counts as missed characters.
            If info.StoppedAtSeconds.HasValue Then _
                sb.AppendLine($"  Stopped:       at {info.StoppedAtSeconds.Value.ToString("0.0", inv)} s; " &
                              $"the rest of the minute counts as missed")
            sb.AppendLine($"  Errors:        {result.Errors} (wrong {result.Wrong}, " &
                          $"missed {result.Missed}, additional {result.Extra})")
            ' The 5 must match the limit in ClassRxGroupsResult.Valid; change both together.
            Dim scoreText As String = If(result.Valid,
                                         CStr(result.Score) & " CpM (speed - errors)",
                                         "not scored (more than " & CStr(5) & " errors)")
            sb.AppendLine($"  Score:         {scoreText}")
            sb.AppendLine()

            sb.AppendLine("───────────────────────────────────────────────────────────────")
            sb.AppendLine("  SHEET  (. correct, x wrong, _ missed, + additional)")
            sb.AppendLine("───────────────────────────────────────────────────────────────")
            sb.AppendLine()
            sb.AppendLine(RenderSheet(result))
            sb.AppendLine()

            sb.AppendLine("───────────────────────────────────────────────────────────────")
            sb.AppendLine("  DETAILS")
            sb.AppendLine("───────────────────────────────────────────────────────────────")
            sb.AppendLine()
            sb.AppendLine(ClassRxGroupsScoring.DetailLines(result))
            sb.AppendLine()
            sb.AppendLine("  Sent:  " & result.SentText)
            sb.AppendLine("  Copy:  " & result.CopyText)
            ' Not trimmed, so the file ends with a line break.
            Return sb.ToString()
        End Function

        ''' <summary>Builds the CSV line for the overview file. ';' as delimiter
        ''' so that spreadsheets in de-DE region
        ''' interpret the columns correctly; numbers always use the invariant
        ''' culture (point as decimal separator).</summary>
        Public Shared Function BuildCsvLine(info As RunInfo,
                                            result As ClassRxGroupsResult,
                                            fileName As String) As String
            Dim inv = Globalization.CultureInfo.InvariantCulture
            ' The order and number of cells (22) must match CsvHeader, or values land under the
            ' wrong column names.
            Dim cells As String() = {
                info.Timestamp.ToString("yyyy-MM-dd", inv),
                info.Timestamp.ToString("HH:mm:ss", inv),
                If(info.Callsign, ""),
                If(info.Attempt > 0, info.Attempt.ToString(inv), ""),
                result.Category,
                result.SpeedMarks.ToString(inv),
                If(result.Valid, result.Score.ToString(inv), ""),
                If(result.Valid, "1", "0"),
                result.Errors.ToString(inv),
                result.Wrong.ToString(inv),
                result.Missed.ToString(inv),
                result.Extra.ToString(inv),
                result.SentMarks.ToString(inv),
                result.AccuracyPercent.ToString("0.0", inv),
                If(info.PlayedMarks > 0, info.PlayedMarks.ToString("0.0", inv), ""),
                If(info.FarnsworthMarks > 0, info.FarnsworthMarks.ToString(inv), "off"),
                If(info.AudioSource, ""),
                info.FrequencyHz.ToString(inv),
                If(info.LastCharacterSeconds > 0, info.LastCharacterSeconds.ToString("0.0", inv), ""),
                If(info.StoppedAtSeconds.HasValue,
                   info.StoppedAtSeconds.Value.ToString("0.0", inv), ""),
                If(info.Comment, "").Replace(";"c, ","c).Replace(vbCr, " ").Replace(vbLf, " "),
                If(fileName, "")}
            Return String.Join(";", cells)
        End Function

        ''' <summary>Builds the file name: RXG_[Callsign]_V[n]_[Category]_
        ''' [Speed]_datetime.txt; callsign and attempt are left out when unknown.
        ''' No spaces in the name.</summary>
        Public Shared Function BuildFileName(info As RunInfo, result As ClassRxGroupsResult) As String
            ' Example: with no callsign, attempt 2 and speed 100, the name is "RXG_V2_", then the
            ' category, then "_100_" and the timestamp.
            Dim parts As New List(Of String) From {"RXG"}
            Dim callsign = SanitizeFileName(If(info.Callsign, ""))
            If callsign.Length > 0 Then parts.Add(callsign)
            If info.Attempt > 0 Then parts.Add("V" & CStr(info.Attempt))
            parts.Add(result.Category)
            parts.Add(result.SpeedMarks.ToString(Globalization.CultureInfo.InvariantCulture))
            ' The timestamp has a resolution of one second. A second export with the same name
            ' parts in the same second overwrites the first TXT.
            parts.Add(info.Timestamp.ToString("yyyy-MM-dd_HH-mm-ss",
                                              Globalization.CultureInfo.InvariantCulture))
            Return String.Join("_", parts) & ".txt"
        End Function

        ''' <summary>Writes the result TXT and appends a record to the overview CSV
        ''' (the header line is written when the file is created). Returns the path
        ''' of the created file, or Nothing on failure.</summary>
        Public Shared Function Export(info As RunInfo, result As ClassRxGroupsResult) As String
            Try
                ' Does nothing if the folder already exists.
                IO.Directory.CreateDirectory(Folder)

                Dim fileName = BuildFileName(info, result)
                Dim path = IO.Path.Combine(Folder, fileName)
                ' An existing file of the same name is replaced.
                IO.File.WriteAllText(path, BuildResultText(info, result),
                                     Encoding.UTF8)

                Try
                    Dim overview = OverviewPath
                    ' The header is written only when the file is created; an existing file gets
                    ' new rows appended as they are, whatever its first line is.
                    If Not IO.File.Exists(overview) Then _
                        IO.File.WriteAllText(overview, CsvHeader & Environment.NewLine,
                                             Encoding.UTF8)
                    IO.File.AppendAllText(overview,
                                          BuildCsvLine(info, result, fileName) & Environment.NewLine,
                                          Encoding.UTF8)
                Catch ex As Exception
                    ' A failing overview CSV (e.g. the file is opened in Excel) does not
                    ' make the export of the result file fail.
                End Try
                ' The path is returned even if the CSV row could not be written.
                Return path
            Catch ex As Exception
                ' Any failure while creating the folder or writing the TXT returns Nothing; no
                ' exception reaches the caller.
                Return Nothing
            End Try
        End Function

        ''' <summary>Replaces the comment line in an existing result file after the run.</summary>
        Public Shared Function UpdateComment(path As String, comment As String) As Boolean
            Try
                ' A missing path or file returns False without touching anything.
                If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Return False
                Dim lines As String() = IO.File.ReadAllLines(path, Encoding.UTF8)
                ' Line breaks become spaces so the new comment still fills exactly one line.
                Dim safe As String = If(comment, "").Replace(vbCr, " ").Replace(vbLf, " ")
                For i As Integer = 0 To lines.Length - 1
                    ' The match uses the prefix without its trailing spaces, so a line whose
                    ' trailing blanks were removed by an editor is still found. The comparison is
                    ' ordinal and case-sensitive, and only the first matching line is replaced.
                    If lines(i).StartsWith(CommentPrefix.TrimEnd(), StringComparison.Ordinal) Then
                        lines(i) = CommentPrefix & safe
                        ' The whole file is rewritten with the changed line.
                        IO.File.WriteAllLines(path, lines, Encoding.UTF8)
                        Return True
                    End If
                Next
                ' The file has no comment line, so nothing was written.
                Return False
            Catch
                ' Read or write errors give False.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Drops characters that are invalid in file names, and all whitespace. An all-invalid
        ''' callsign gives an empty string, and BuildFileName then leaves the callsign part out.
        ''' </summary>
        Private Shared Function SanitizeFileName(name As String) As String
            Dim invalid = IO.Path.GetInvalidFileNameChars()
            Dim sb As New StringBuilder()
            For Each ch In name
                If Not invalid.Contains(ch) AndAlso Not Char.IsWhiteSpace(ch) Then sb.Append(ch)
            Next
            Return sb.ToString()
        End Function

    End Class

End Namespace
