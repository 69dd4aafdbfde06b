Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' A single previous TX attempt, parsed from a saved <c>txresults*_*.txt</c> file.
''' </summary>
Public Class TxImportedAttempt
    Public Property FilePath As String = ""
    Public Property Callsign As String = ""
    Public Property Comment As String = ""
    Public Property Attempt As String = ""
    Public Property Category As String = ""
    Public Property StraightKey As Boolean
    Public Property Timestamp As DateTime
    Public Property DurationSeconds As Integer = 60
    Public Property Ruleset As TxRuleset = TxRuleset.GermanDtm
    ''' <summary>The reference text, without a trailing "[...]" marker.</summary>
    Public Property Reference As String = ""
    Public Property ReferenceTrimmed As Boolean
    ''' <summary>The decoded text as stored in the file.</summary>
    Public Property Decoded As String = ""
    Public Property Timings As New List(Of ClassTiming)
    ''' <summary>Per char of <see cref="Decoded"/>: the TimeStamp assigned to that char.
    ''' Empty when the decoded text could not be matched against the timing table.</summary>
    Public Property CharTimes As New List(Of TimeSpan?)
End Class

''' <summary>
''' Reads a saved TX result file (<c>txresults*_*.txt</c>) back in: the metadata,
''' the reference and decoded texts, the timing table and the per-char times.
''' </summary>
Public NotInheritable Class ClassTxResultImporter

    ''' <summary>
    ''' The class holds only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads and parses one saved TX result file. Throws InvalidDataException when the
    ''' file is not a result file.
    ''' </summary>
    Public Shared Function Read(path As String) As TxImportedAttempt
        ' The separators are box-drawing characters, so the file must be read as UTF-8.
        Dim attempt = Parse(File.ReadAllLines(path, Encoding.UTF8))
        attempt.FilePath = path
        Return attempt
    End Function

    ''' <summary>
    ''' The decimal may use a comma or a dot and may be negative. "rest" holds the optional decoded
    ''' sign and time.
    ''' </summary>
    Private Shared ReadOnly TimingRowPattern As New Regex("^\s*(?<index>\d+)\s+(?<seq>\d+|-)\s.*?\b(?<type>dot|dash|signal|pause)\s+(?<ms>-?[\d.,]+)\s*(?<pause>intra|char|word|IGNRD)?(?<rest>.*)$", RegexOptions.Compiled)

    Private Shared ReadOnly TimeStampPattern As New Regex("^\d{2}:\d{2}:\d{2}\.\d{3}$", RegexOptions.Compiled)

    ' Fixed table columns (0-based).
    Private Const VirtColumn As Integer = 17
    Private Const ChkColumn As Integer = 22

    ''' <summary>
    ''' Parses the lines of a result file into an imported attempt.
    ''' </summary>
    Friend Shared Function Parse(lines As String()) As TxImportedAttempt

        ' The marker must appear within the first five lines.
        If lines Is Nothing OrElse Not lines.Take(5).Any(Function(line) line.Contains("TX Result Export")) Then
            Throw New InvalidDataException("This is not a TX result file.")
        End If

        ' The metadata are the header lines before the first section.
        Dim header = lines.TakeWhile(Function(line) Not line.TrimStart().StartsWith("───", StringComparison.Ordinal)).ToArray()

        Dim attempt As New TxImportedAttempt With {
            .Callsign = HeaderValue(header, "Callsign:"),
            .Attempt = HeaderValue(header, "Attempt:"),
            .Category = HeaderValue(header, "Category:"),
            .StraightKey = HeaderValue(header, "Mode:").StartsWith("Straight", StringComparison.OrdinalIgnoreCase),
            .Ruleset = If(HeaderValue(header, "Rules:").StartsWith("IARU HST", StringComparison.OrdinalIgnoreCase), TxRuleset.IaruHst, TxRuleset.GermanDtm)}
        Dim comment = HeaderValue(header, "Comment:")
        attempt.Comment = If(comment = "(none)", "", comment)
        Dim timestamp As DateTime
        ' An unparsable timestamp leaves the default DateTime.
        If DateTime.TryParseExact(HeaderValue(header, "Timestamp:"), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, timestamp) Then
            attempt.Timestamp = timestamp
        End If
        ' Only the first number in the value counts. A missing or zero value keeps the default of
        ' 60, and CInt rounds to the nearest integer.
        Dim duration = ParseNumber(Regex.Match(HeaderValue(header, "Duration:"), "[\d.,]+").Value)
        If duration > 0 Then attempt.DurationSeconds = CInt(duration)

        ' A trailing "[...]" marks a trimmed reference text.
        Dim reference = SectionText(lines, Function(title) title.StartsWith("REFERENCE TEXT", StringComparison.Ordinal))
        attempt.ReferenceTrimmed = Regex.IsMatch(reference, "\[\.\.\.\]\s*$")
        attempt.Reference = Regex.Replace(reference, "\s*\[\.\.\.\]\s*$", "")
        Dim decoded = SectionText(lines, Function(title) title = "DECODED TEXT")
        attempt.Decoded = If(decoded = "(empty)", "", decoded)

        attempt.Timings = TimingRows(lines)
        attempt.CharTimes = CharTimesFor(attempt.Decoded, attempt.Timings)

        Return attempt

    End Function

    Private Shared Function HeaderValue(header As String(), label As String) As String
        ' The first matching line wins, and a missing label gives "".
        Dim line = header.FirstOrDefault(Function(item) item.TrimStart().StartsWith(label, StringComparison.Ordinal))
        Return If(line Is Nothing, "", line.TrimStart().Substring(label.Length).Trim())
    End Function

    ''' <summary>The text of one section: the lines between its title (after the
    ''' separator) and the next separator, minus leading/trailing blank lines.</summary>
    Private Shared Function SectionText(lines As String(), isTitle As Func(Of String, Boolean)) As String
        Dim titleIndex = Array.FindIndex(lines, Function(line) isTitle(line.Trim()))
        If titleIndex < 0 Then Return ""
        Dim raw As New List(Of String)
        ' Parsing starts two lines below the title, because the separator under the title would
        ' otherwise end the section at once.
        For index = titleIndex + 2 To lines.Length - 1 ' title line + separator beneath it
            If lines(index).TrimStart().StartsWith("───", StringComparison.Ordinal) Then Exit For
            raw.Add(lines(index))
        Next
        While raw.Count > 0 AndAlso String.IsNullOrWhiteSpace(raw(0))
            raw.RemoveAt(0)
        End While
        While raw.Count > 0 AndAlso String.IsNullOrWhiteSpace(raw(raw.Count - 1))
            raw.RemoveAt(raw.Count - 1)
        End While
        Return String.Join(Environment.NewLine, raw)
    End Function

    Private Shared Function TimingRows(lines As String()) As List(Of ClassTiming)
        Dim rows As New List(Of ClassTiming)
        Dim sectionIndex = Array.FindIndex(lines, Function(line) line.Trim() = "TIMING TABLE")
        If sectionIndex < 0 Then Return rows
        For index = sectionIndex + 1 To lines.Length - 1
            Dim line = lines(index)
            ' Lines that do not parse, such as column headings, are skipped until one of these end
            ' markers.
            If line.TrimStart().StartsWith("Total entries", StringComparison.Ordinal) OrElse line.TrimStart().StartsWith("═══", StringComparison.Ordinal) Then Exit For
            Dim timing = ParseTimingRow(line)
            If timing IsNot Nothing Then rows.Add(timing)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' One row of the timing table; Nothing when the line is not a table row.
    ''' </summary>
    Private Shared Function ParseTimingRow(line As String) As ClassTiming
        Dim match = TimingRowPattern.Match(line)
        If Not match.Success Then Return Nothing
        Dim timing As New ClassTiming With {
            .TimingType = If(match.Groups("type").Value = "pause", TimingType.Pause, TimingType.Signal),
            .DotDash = If(match.Groups("type").Value = "dot", DotDash.Dot, If(match.Groups("type").Value = "dash", DotDash.Dash, DotDash.Ignored)),
            .TimingMicroSeconds = CLng(ParseNumber(match.Groups("ms").Value) * 1000),
            .IsVirtual = (line.Length > VirtColumn AndAlso line(VirtColumn) = "Y"c),
            .checked = (line.Length > ChkColumn AndAlso line(ChkColumn) = "Y"c)}
        Dim sequence = match.Groups("seq").Value
        ' A "-" sequence is stored as -1.
        timing.SequenceNumber = If(sequence = "-", CLng(-1), Long.Parse(sequence, CultureInfo.InvariantCulture))
        Select Case match.Groups("pause").Value
            Case "intra" : timing.PauseType = TimingPauseType.Intra
            Case "char" : timing.PauseType = TimingPauseType.Char
            Case "word" : timing.PauseType = TimingPauseType.Word
            ' A debounced pause keeps the default PauseType.
            Case "IGNRD"
                timing.IsDebounced = True
        End Select
        Dim rest = match.Groups("rest").Value.Split(" "c, StringSplitOptions.RemoveEmptyEntries).ToList()
        ' Only the last token of the row can be the time, and only in hh:mm:ss.fff form. Whatever
        ' comes first after that is the decoded sign: " E 00:01:02.345" gives DecodedSign "E" and
        ' TimeStamp 00:01:02.345.
        If rest.Count > 0 AndAlso TimeStampPattern.IsMatch(rest(rest.Count - 1)) Then
            timing.TimeStamp = TimeSpan.ParseExact(rest(rest.Count - 1), "hh\:mm\:ss\.fff", CultureInfo.InvariantCulture)
            rest.RemoveAt(rest.Count - 1)
        End If
        If rest.Count > 0 Then timing.DecodedSign = rest(0)
        Return timing
    End Function

    Private Shared Function ParseNumber(text As String) As Double
        If String.IsNullOrEmpty(text) Then Return 0
        Dim number As Double
        ' A comma is turned into a dot, so "12,5" reads as 12.5. Empty or unparsable text gives 0.
        Return If(Double.TryParse(text.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, number), number, 0)
    End Function

    ''' <summary>
    ''' Per char of the decoded text: the TimeStamp of the char, rebuilt by matching
    ''' the decoded signs in order against the timing table ("#" signs are skipped).
    ''' Returns no times when no sign has a time or when the decoded text does not
    ''' match the signs of the timing table.
    ''' </summary>
    Private Shared Function CharTimesFor(decoded As String, timings As List(Of ClassTiming)) As List(Of TimeSpan?)

        ' Decoded signs in order, each with the time of the last timed signal before it
        ' (or its own time when there is none).
        Dim ends As New List(Of (Sign As String, Begin As TimeSpan))
        Dim gapStart = TimeSpan.Zero
        For Each timing In timings
            If timing.TimingType = TimingType.Signal Then
                ' A zero TimeStamp counts as untimed. gapStart is not reset after a sign, so a
                ' sign with no timed signal since the previous one reuses that earlier time.
                If timing.TimeStamp > TimeSpan.Zero Then gapStart = timing.TimeStamp
            ElseIf Not String.IsNullOrWhiteSpace(timing.DecodedSign) AndAlso timing.DecodedSign.Trim() <> "#" Then
                ends.Add((timing.DecodedSign.Trim().ToUpperInvariant(), If(gapStart > TimeSpan.Zero, gapStart, timing.TimeStamp)))
            End If
        Next
        ' With no signs, or no sign carrying a time, the result is empty rather than a list of
        ' Nothing.
        If ends.Count = 0 OrElse ends.All(Function(item) item.Begin = TimeSpan.Zero) Then Return New List(Of TimeSpan?)

        ' Every decoded char (or <prosign>) claims the next sign in order; any mismatch
        ' aborts the rebuild.
        Dim times As New List(Of TimeSpan?)
        Dim next_ = 0
        Dim current As TimeSpan? = Nothing
        ' A bracketed prosign is one token that must match one table sign. Every other character,
        ' whitespace included, is its own token.
        For Each match As Match In Regex.Matches(If(decoded, ""), "<[^>]+>|\S|\s")
            If String.IsNullOrWhiteSpace(match.Value) Then
                ' Whitespace takes the time of the char before it, or Nothing when no char has
                ' been matched yet.
                times.Add(current) ' separator — keeps offset with the decoded text
                Continue For
            End If
            ' Signs are compared after upper-casing both sides, so a lower-case decoded text still
            ' matches. Signs left over in the table after the last decoded char do not abort the
            ' rebuild.
            If next_ >= ends.Count OrElse Not String.Equals(ends(next_).Sign, match.Value.ToUpperInvariant(), StringComparison.Ordinal) Then Return New List(Of TimeSpan?)
            current = ends(next_).Begin
            next_ += 1
            ' A prosign gets one entry per character, so that CharTimes stays index-aligned with
            ' Decoded: "<SK>" adds four equal entries.
            For i = 1 To match.Length ' one entry per character of the match
                times.Add(current)
            Next
        Next
        Return times

    End Function

End Class

''' <summary>
''' One attempt as listed in txoverview*.csv.
''' </summary>
Public Class TxOverviewEntry
    Public Property Timestamp As DateTime
    Public Property Callsign As String = ""
    Public Property Attempt As String = ""
    Public Property Category As String = ""
    Public Property Rules As String = ""
    Public Property KeyMode As String = ""
    Public Property DurationSeconds As Integer
    Public Property DtmScore As Integer?
    Public Property CreditedMarks As Integer?
    Public Property ScoredErrors As Integer?
    Public Property Position As Integer
    Public Property Sent As Integer
    Public Property Errors As Integer
    Public Property Corrections As Integer
    Public Property SpacesExpected As Integer
    Public Property SpacesDetected As Integer
    Public Property ExtraSpaces As Integer
    Public Property MissingSpaces As Integer
    Public Property Wpm As Integer?
    Public Property Comment As String = ""
    Public Property ReportFile As String = ""
End Class

End Namespace
