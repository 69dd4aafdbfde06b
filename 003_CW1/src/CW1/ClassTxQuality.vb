Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Measures the keying of a TX attempt from its timing recording: the lengths of the dots,
''' dashes and element gaps and the gaps between characters and groups, over the decoded
''' characters that the comparison credited.
''' </summary>
Public Module ClassTxQuality

    ''' <summary>
    ''' decoded is the decoded text, comparedPositions the indexes of its marks (characters or
    ''' &lt;..&gt; signs) to measure. The recording's characters end at a pause that carries their
    ''' decoded sign or is a character or word pause; they must read as the decoded text.
    ''' </summary>
    Public Function Measure(decoded As String, comparedPositions As IEnumerable(Of Integer), timings As List(Of ClassTiming)) As TxTimingMeasurements
        Dim result As New TxTimingMeasurements()
        If timings Is Nothing OrElse timings.Count = 0 Then Return result

        ' Each recorded character: its marks, its elements and inner gaps, and the pause closing it.
        Dim characters As New List(Of (Marks As List(Of String), Elements As List(Of ClassTiming), Closing As ClassTiming))
        Dim elements As New List(Of ClassTiming)
        For Each timing In timings
            If timing Is Nothing OrElse timing.IsDebounced Then Continue For
            If timing.TimingType = 0 Then
                elements.Add(timing)
            ElseIf timing.PauseType >= 2 OrElse Not String.IsNullOrWhiteSpace(timing.DecodedSign) Then
                Dim marks = Regex.Matches(If(timing.DecodedSign, ""), "<[^>]+>|\S").Cast(Of Match).Select(Function(m) m.Value.ToUpperInvariant()).ToList()
                If elements.Count > 0 OrElse marks.Count > 0 Then characters.Add((marks, elements, timing))
                elements = New List(Of ClassTiming)
            ElseIf elements.Count > 0 Then
                elements.Add(timing)
            End If
        Next

        Dim decodedMarks = Regex.Matches(If(decoded, ""), "<[^>]+>|\S").Cast(Of Match).Select(Function(m) m.Value.ToUpperInvariant()).ToList()
        Dim owner As New List(Of Integer)
        For i = 0 To characters.Count - 1
            owner.AddRange(Enumerable.Repeat(i, characters(i).Marks.Count))
        Next
        If Not characters.SelectMany(Function(c) c.Marks).SequenceEqual(decodedMarks) Then
            result.TimingStatus = "The timing recording does not match the decoded text."
            Return result
        End If

        Dim samples As New Dictionary(Of String, List(Of Long)) From {
            {"dots", New List(Of Long)}, {"dashes", New List(Of Long)}, {"element gaps", New List(Of Long)},
            {"character gaps", New List(Of Long)}, {"group gaps", New List(Of Long)}}
        For Each index In comparedPositions.Where(Function(p) p >= 0 AndAlso p < owner.Count).Select(Function(p) owner(p)).Distinct()
            Dim character = characters(index)
            For Each element In character.Elements
                If element.TimingType <> 0 Then
                    samples("element gaps").Add(element.TimingMicroSeconds)
                ElseIf element.DotDash = DotDash.Dot Then
                    samples("dots").Add(element.TimingMicroSeconds)
                ElseIf element.DotDash = DotDash.Dash Then
                    samples("dashes").Add(element.TimingMicroSeconds)
                End If
            Next
            ' The pause after the last character only ends the attempt.
            If index < characters.Count - 1 Then
                samples(If(character.Closing.PauseType >= 3, "group gaps", "character gaps")).Add(character.Closing.TimingMicroSeconds)
            End If
        Next
        For Each entry In samples
            Dim mean = If(entry.Value.Count = 0, 0.0, entry.Value.Average())
            result.Statistics.Add(New TxTimingStatistics With {
                .Name = entry.Key,
                .SampleCount = entry.Value.Count,
                .MeanMicroseconds = mean,
                .MeanAbsoluteDeviationMicroseconds = If(entry.Value.Count = 0, 0.0, entry.Value.Average(Function(v) Math.Abs(v - mean)))})
        Next
        result.TimingAvailable = True
        result.TimingStatus = ""
        Return result
    End Function
End Module
End Namespace
