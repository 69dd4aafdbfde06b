Imports System.Globalization
Imports System.Text

Namespace CW1
''' <summary>
''' Writes a TX attempt as the plain-text result file that the TX window saves and imports
''' again (ClassTxResultImporter reads it): a header, the reference and decoded text, the result
''' and the timing table.
''' </summary>
Public Module ClassResultExporter

    Private ReadOnly Rule As String = New String("─"c, 60)
    Private ReadOnly DoubleRule As String = New String("═"c, 60)

    ''' <summary>The comment on one line, trimmed.</summary>
    Public Function NormalizeComment(comment As String) As String
        Return String.Join(" ", If(comment, "").Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>The keying speed from the marks of the timing (PARIS: 1200 ms / dot), Nothing without marks.</summary>
    Public Function AverageWpm(timings As IEnumerable(Of ClassTiming)) As Integer?
        Dim units = 0.0, micros = 0.0
        For Each t In If(timings, Enumerable.Empty(Of ClassTiming)())
            If t Is Nothing OrElse t.TimingType <> TimingType.Signal OrElse t.IsDebounced Then Continue For
            If t.DotDash = DotDash.Dot Then
                units += 1
            ElseIf t.DotDash = DotDash.Dash Then
                units += 3
            Else
                Continue For
            End If
            micros += t.TimingMicroSeconds
        Next
        If units = 0 OrElse micros <= 0 Then Return Nothing
        Return CInt(Math.Round(1200.0 / (micros / 1000.0 / units)))
    End Function

    ''' <summary>The result file of one attempt.</summary>
    Public Function BuildTxResultText(timestamp As DateTime, callsign As String, attempt As String, category As String,
                                      reference As String, decoded As String, comparison As CompareResult,
                                      score As Double, durationSeconds As Double, timings As List(Of ClassTiming),
                                      isStraightKey As Boolean, assessment As TxAssessment, comment As String,
                                      qualityDetails As String, keyingNotes As String) As String
        Dim inv = CultureInfo.InvariantCulture
        Dim isHst = assessment IsNot Nothing AndAlso assessment.Ruleset = TxRuleset.IaruHst
        Dim note = NormalizeComment(comment)
        Dim sb As New StringBuilder()
        sb.AppendLine(DoubleRule)
        sb.AppendLine("TX Result Export")
        sb.AppendLine(DoubleRule)
        sb.AppendLine("Callsign:   " & If(callsign, "").Trim())
        sb.AppendLine("Attempt:    " & If(attempt, "").Trim())
        sb.AppendLine("Category:   " & If(category, "").Trim())
        sb.AppendLine("Mode:       " & If(isStraightKey, "Straight key", "Paddle"))
        sb.AppendLine("Rules:      " & If(isHst, "IARU HST", "German DTM"))
        sb.AppendLine("Timestamp:  " & timestamp.ToString("yyyy-MM-dd HH:mm:ss", inv))
        sb.AppendLine("Duration:   " & durationSeconds.ToString("0", inv) & " s")
        Dim wpm = AverageWpm(timings)
        If wpm.HasValue Then sb.AppendLine("Speed:      " & wpm.Value.ToString(inv) & " WpM")
        sb.AppendLine("Comment:    " & If(note.Length = 0, "(none)", note))
        Section(sb, "REFERENCE TEXT", If(reference, ""))
        Section(sb, "DECODED TEXT", If(String.IsNullOrEmpty(decoded), "(empty)", decoded))
        Dim result As New StringBuilder()
        If isHst Then
            result.AppendLine("Credited marks: " & assessment.CreditedMarks.ToString(inv))
            result.Append("Scored errors:  " & assessment.ScoredErrors.ToString(inv))
        Else
            result.Append("Score: " & score.ToString("0.0", inv))
        End If
        Section(sb, "RESULT", result.ToString())
        If Not String.IsNullOrWhiteSpace(qualityDetails) Then Section(sb, "QUALITY", qualityDetails.Trim())
        If Not String.IsNullOrWhiteSpace(keyingNotes) Then Section(sb, "KEYING", keyingNotes.Trim())
        sb.AppendLine(Rule)
        sb.AppendLine("TIMING TABLE")
        sb.AppendLine("    # Seq    Virt Chk  Type        ms Pause Sign Time")
        Dim rows = If(timings, New List(Of ClassTiming)())
        For i = 0 To rows.Count - 1
            sb.AppendLine(TimingRow(i + 1, rows(i)))
        Next
        sb.AppendLine("Total entries: " & rows.Count.ToString(inv))
        sb.AppendLine(DoubleRule)
        Return sb.ToString()
    End Function

    Private Sub Section(sb As StringBuilder, title As String, body As String)
        sb.AppendLine(Rule)
        sb.AppendLine(title)
        sb.AppendLine(Rule)
        sb.AppendLine(body)
        sb.AppendLine()
    End Sub

    ''' <summary>One row; the virtual flag stands in column 17 and the checked flag in column 22,
    ''' where the importer reads them.</summary>
    Private Function TimingRow(index As Integer, t As ClassTiming) As String
        Dim inv = CultureInfo.InvariantCulture
        Dim kind = If(t.TimingType = TimingType.Pause, "pause",
                   If(t.DotDash = DotDash.Dot, "dot", If(t.DotDash = DotDash.Dash, "dash", "signal")))
        Dim pause = ""
        If t.IsDebounced Then
            pause = "IGNRD"
        ElseIf t.TimingType = TimingType.Pause Then
            Select Case t.PauseType
                Case TimingPauseType.Intra : pause = "intra"
                Case TimingPauseType.Char : pause = "char"
                Case TimingPauseType.Word : pause = "word"
            End Select
        End If
        Dim seq = If(t.SequenceNumber < 0, "-", t.SequenceNumber.ToString(inv))
        Dim row = index.ToString(inv).PadLeft(5) & " " & seq.PadLeft(6) & New String(" "c, 5) &
                  If(t.IsVirtual, "Y", "N") & New String(" "c, 4) & If(t.Checked, "Y", "N") & "  " &
                  kind.PadRight(6) & " " & (t.TimingMicroSeconds / 1000.0).ToString("0.000", inv).PadLeft(9) & " " & pause.PadRight(5)
        If Not String.IsNullOrEmpty(t.DecodedSign) Then row &= " " & t.DecodedSign
        Return row & " " & t.TimeStamp.ToString("hh\:mm\:ss\.fff", inv)
    End Function

End Module
End Namespace
