Imports System.Text

Namespace CW1
''' <summary>
''' Headless regression tests for the listening pipeline:
'''   * <see cref="ClassListenTxEdgeParser"/> turns interleaved
'''     <c>TX:</c>/<c>PTT:</c> protocol text into edge and PTT events.
'''   * <see cref="ClassListenSidetoneGenerator"/> ramps keyed tones up
'''     and down at the audio level (attack/release envelope), returning
'''     to an exact digital silence when idle.
''' </summary>
Module TestListenPipeline
    Public Function RunTests() As String
        Dim sb As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        RunTxParserTests(sb, passed, failed)
        RunSidetoneEnvelopeTests(sb, passed, failed)

        ' This line is inserted at the start after both sections ran, so the totals come before
        ' the details.
        sb.Insert(0, $"ListenPipeline tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return sb.ToString()
    End Function

    Private Sub RunTxParserTests(sb As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        sb.AppendLine("== ClassListenTxEdgeParser ==")

        ' --- Edge / PTT parsing (unit) ---------------------------------
        Dim edges As New List(Of Boolean)
        Dim durations As New List(Of Double)
        Dim pttStates As New List(Of Boolean)
        Dim parser As New ClassListenTxEdgeParser()
        ' Each KeyEdge gives the key state and a duration in milliseconds.
        AddHandler parser.KeyEdge, Sub(d, dur)
                                       edges.Add(d)
                                       durations.Add(dur)
                                   End Sub
        AddHandler parser.PttChanged, Sub(o) pttStates.Add(o)

        ' A well-formed stream: a 60 ms key-down, a 20 ms key-up, and a PTT
        ' assertion and release.
        parser.Push(Encoding.ASCII.GetBytes("TX: 12 1 60000" & vbLf))
        ' The last field is expected to come out divided by 1000: 60000 gives 60.0 ms and 20000
        ' gives 20.0 ms. Lines with three fields and with two are both accepted.
        parser.Push(Encoding.ASCII.GetBytes("TX: 0 20000" & vbLf))
        parser.Push(Encoding.ASCII.GetBytes("PTT:SET:ON" & vbLf))
        parser.Push(Encoding.ASCII.GetBytes("PTT:SET:OFF" & vbLf))

        Assert(sb, passed, failed, "two key edges parsed", edges.Count = 2)
        ' The count guards make a missing event a FAIL instead of an index exception that would
        ' end the run.
        Assert(sb, passed, failed, "first edge is key DOWN (type 1)", edges.Count >= 1 AndAlso edges(0) = True)
        Assert(sb, passed, failed, "second edge is key UP (type 0)", edges.Count >= 2 AndAlso edges(1) = False)
        ' Durations are doubles, so they are compared within 0.001 ms.
        Assert(sb, passed, failed, "first edge duration ~60 ms", durations.Count >= 1 AndAlso Math.Abs(durations(0) - 60.0) < 0.001)
        Assert(sb, passed, failed, "second edge duration ~20 ms", durations.Count >= 2 AndAlso Math.Abs(durations(1) - 20.0) < 0.001)
        Assert(sb, passed, failed, "two PTT events parsed", pttStates.Count = 2)
        Assert(sb, passed, failed, "PTT ON then OFF", pttStates.Count = 2 AndAlso pttStates(0) = True AndAlso pttStates(1) = False)

        ' --- A line split across two Push() calls assembles once -------
        Dim splitEdges As New List(Of Boolean)
        Dim splitParser As New ClassListenTxEdgeParser()
        AddHandler splitParser.KeyEdge, Sub(d, dur) splitEdges.Add(d)
        ' Without an LF the bytes must be held. Once joined they read as a 40 ms key-down.
        splitParser.Push(Encoding.ASCII.GetBytes("TX: 5 1 4"))   ' no LF yet
        splitParser.Push(Encoding.ASCII.GetBytes("0000" & vbLf))
        Assert(sb, passed, failed, "split TX line parses exactly once", splitEdges.Count = 1 AndAlso splitEdges(0) = True)

        ' --- Unknown / garbage lines do not throw ----------------------
        Dim badParser As New ClassListenTxEdgeParser()
        Dim threw As Boolean = False
        Try
            ' Only the absence of an exception is checked, not whether any events fired.
            badParser.Push(Encoding.ASCII.GetBytes("HELLO WORLD" & vbLf & "TX: bogus" & vbLf))
        Catch
            threw = True
        End Try
        Assert(sb, passed, failed, "unknown/garbage lines do not throw", Not threw)
        sb.AppendLine()
    End Sub

    Private Sub RunSidetoneEnvelopeTests(sb As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        sb.AppendLine("== ClassListenSidetoneGenerator ==")

        ' PrebufferMs = 0 and short 240-sample frames so the envelope can
        ' be inspected frame by frame; envelope time is tracked
        ' independently of the frame size, so a multi-frame attack/release
        ' reaches a plateau over several calls.
        Dim gen As New ClassListenSidetoneGenerator() With {
            .Frequency = 600.0,
            .Volume = 1.0F,
            .PrebufferMs = 0.0
        }
        ' 96000 bytes hold 48000 mono PCM16 samples, and the largest read below is 1920 samples.
        ' The buffer is reused without clearing, so the silence checks hold only if ReadFrame
        ' writes every requested sample.
        Dim buf(95999) As Byte   ' generous PCM16 buffer
        Dim frameSamples As Integer = 240

        ' Idle: nothing queued -> a pure digital-zero frame.
        gen.ReadFrame(buf, 960)
        Assert(sb, passed, failed, "idle frame is silent", IsSilent(buf, 960))

        ' A short key-down / key-up: the onset is click-suppressed via
        ' the attack ramp, so the first frame starts near zero and ramps
        ' up; across the plateau the tone reaches high amplitude.
        gen.EnqueueSegment(True, 50.0)
        gen.EnqueueSegment(False, 50.0)
        gen.ReadFrame(buf, frameSamples)      ' attack start (~0)
        ' 1500 is under 5% of full scale (32767).
        Dim firstMono = Math.Abs(CInt(BitConverter.ToInt16(buf, 0)))
        Dim peakOn = PeakAbs(buf, frameSamples)  ' rising slope
        Assert(sb, passed, failed, "attack starts near zero (click suppression)", firstMono < 1500)
        Assert(sb, passed, failed, "amplitude rises across the attack ramp", peakOn > firstMono)
        gen.ReadFrame(buf, frameSamples)      ' on-plateau
        Dim peakPlateau = PeakAbs(buf, frameSamples)
        Assert(sb, passed, failed, "steady tone reaches high amplitude", peakPlateau > 20000)
        ' Ride through the remainder of the on-segment and the release,
        ' then inspect the decay point.
        gen.ReadFrame(buf, 2400 - frameSamples * 2)   ' rest of the on-segment
        gen.ReadFrame(buf, frameSamples)      ' decaying frame
        ' During the release the first half of the frame must be louder
        ' than the second half.
        Dim half = frameSamples \ 2
        Dim firstHalfPeak = PeakAbs(buf, half)
        Dim secondHalfPeak = PeakWindow(buf, half, frameSamples - half)
        Assert(sb, passed, failed, "release decays (first half louder than second)", firstHalfPeak > secondHalfPeak)
        gen.ReadFrame(buf, 960)
        ' This frame still lies inside the 50 ms key-up, so the release must finish within the
        ' single 240-sample (5 ms) frame before it.
        Assert(sb, passed, failed, "post-release frame is silent", IsSilent(buf, 960))

        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Exact zero is required, so any residue left by the envelope fails.
    ''' </summary>
    Private Function IsSilent(buf() As Byte, sampleCount As Integer) As Boolean
        Return PeakAbs(buf, sampleCount) = 0
    End Function

    Private Function PeakAbs(buf() As Byte, sampleCount As Integer) As Integer
        Return PeakWindow(buf, 0, sampleCount)
    End Function

    Private Function PeakWindow(buf() As Byte, startSample As Integer, count As Integer) As Integer
        Dim peak As Integer = 0
        For i As Integer = startSample To startSample + count - 1
            ' The sample is widened to Integer first because Math.Abs on Short.MinValue throws
            ' OverflowException.
            Dim mono As Integer = Math.Abs(CInt(BitConverter.ToInt16(buf, i * 2)))
            If mono > peak Then peak = mono
        Next
        Return peak
    End Function

    ''' <summary>
    ''' A failure is counted and reported, and the run continues with the next check.
    ''' </summary>
    Private Sub Assert(sb As StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, condition As Boolean)
        If condition Then
            passed += 1
            sb.AppendLine($"  [PASS] {name}")
        Else
            failed += 1
            sb.AppendLine($"  [FAIL] {name}")
        End If
    End Sub

End Module
End Namespace
