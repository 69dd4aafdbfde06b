Namespace CW1
Module TestAudioDecoderWaterfall
    ' Tests for the listening screen's scrolling waterfall (ClassAudioDecoderWaterfall):
    ' that noise inside the decoder filter's passband stays dark once the display has
    ' settled, and that a keyed station's marks and a held carrier stay bright.

    Private Const SampleRate As Integer = 48000
    Private Const BinCount As Integer = 2048                 ' bin width SampleRate / (2 * BinCount) = 11.72 Hz
    Private Const StopbandGain As Double = 0.000316          ' nominal bandpass attenuation (~-70 dB)
    Private ReadOnly RowWidth As Integer = 176

    Public Function RunTests() As String
        Dim sb As New System.Text.StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        RunNarrowFilterTests(sb, passed, failed)
        RunWideFilterTests(sb, passed, failed)
        ' The summary is inserted at the front only after both groups have updated the counts.
        sb.Insert(0, $"AudioDecoder waterfall tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return sb.ToString()
    End Function

    '--- Narrow (100 Hz) decoder filter -------------------------------------------------

    Private Sub RunNarrowFilterTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        Dim wf As New ClassAudioDecoderWaterfall()
        ' Fixed seeds make every run produce the same noise and the same results.
        Dim rnd As New Random(11)

        ' Passband noise: early rows are still bright, settled rows must be dark.
        Dim midBright As Double = 0, lateBright As Double = 0
        For i As Integer = 1 To 150
            wf.PushRow(NoiseFrame(rnd, 550, 650), SampleRate)
            If i = 10 Then midBright = VisibleShare(NewestRow(wf))            ' early: cell floor not yet reliable
            ' Rows 121 to 150 are 30 rows, so dividing each share by 30 gives their mean.
            If i > 120 Then lateBright += VisibleShare(NewestRow(wf)) / 30    ' late: floor stable
        Next
        Check(sb, passed, failed, "100 Hz filter: passband noise is bright while only the median is used", midBright >= 0.2, midBright.ToString("P1"))
        Check(sb, passed, failed, "100 Hz filter: passband noise dark once the cell floor is ready (under 3 % visible)", lateBright < 0.03, lateBright.ToString("P1"))

        ' Same for other bandwidths' passbands.
        Dim bands() As (low As Double, high As Double) = {(575, 625), (375, 625)}
        For Each b In bands
            ' A fresh instance per band keeps the previous band's settled floor out of this run.
            ' The random stream continues from the earlier runs.
            wf = New ClassAudioDecoderWaterfall()
            lateBright = 0
            For i As Integer = 1 To 150
                wf.PushRow(NoiseFrame(rnd, b.low, b.high), SampleRate)
                If i > 120 Then lateBright += VisibleShare(NewestRow(wf)) / 30
            Next
            Check(sb, passed, failed, $"{b.low:0}-{b.high:0} Hz filter: passband noise dark (under 3 % visible)", lateBright < 0.03, lateBright.ToString("P1"))
        Next

        ' A keying station's marks stay bright.
        wf = New ClassAudioDecoderWaterfall()
        Dim mark As Integer = ColumnOf(600)
        Dim minMarkBrightness As Integer = Integer.MaxValue
        For i As Integer = 1 To 150
            ' i Mod 4 in {0, 1} means two rows on and then two rows off.
            Dim toneOn As Boolean = (i Mod 4) < 2
            wf.PushRow(NoiseFrame(rnd, 550, 650, If(toneOn, 600, 0), 30), SampleRate)
            If i > 120 AndAlso toneOn Then
                Using row As Bitmap = NewestRow(wf)
                    minMarkBrightness = Math.Min(minMarkBrightness, Brightness(row.GetPixel(mark, 0)))
                End Using
            End If
        Next
        Check(sb, passed, failed, "100 Hz filter: a keyed station's marks stay bright", minMarkBrightness >= 400, minMarkBrightness.ToString())
    End Sub

    '--- Widest (3000 Hz) decoder filter: the AM setting ---------------------------------

    Private Sub RunWideFilterTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        Dim wf As New ClassAudioDecoderWaterfall()
        Dim rnd As New Random(23)

        ' 3 kHz of noise stays dark once the cell floor is ready.
        Dim lateBright As Double = 0
        For i As Integer = 1 To 150
            wf.PushRow(NoiseFrame(rnd, 0, 3000), SampleRate)
            If i > 120 Then lateBright += VisibleShare(NewestRow(wf)) / 30
        Next
        Check(sb, passed, failed, "wide filter: noise dark (under 3 % visible)", lateBright < 0.03, lateBright.ToString("P1"))

        ' A held carrier stays visibly bright.
        wf = New ClassAudioDecoderWaterfall()
        Dim mark As Integer = ColumnOf(700)
        For i As Integer = 1 To 117
            ' The carrier is present from row 59 to row 117, which is 59 rows.
            wf.PushRow(NoiseFrame(rnd, 0, 3000, If(i > 58, 700, 0), 30), SampleRate)
        Next
        Dim b1 As Integer = Brightness(NewestRow(wf).GetPixel(mark, 0))
        Check(sb, passed, failed, "wide filter: a carrier held for 5 s stays bright", b1 >= 400, b1.ToString())
    End Sub

    '--- Synthetic spectra ----------------------------------------------------------------

    ' Power spectrum of complex Gaussian noise (like an FFT of a noisy signal) - bins
    ' inside [lowHz, highHz] are full strength, outside carry only the residual band
    ' suppression. Optionally adds toneHz above the noise floor with toneLevel.
    Private Function NoiseFrame(rnd As Random, lowHz As Double, highHz As Double, Optional toneHz As Double = 0, Optional toneLevel As Double = 0) As Double()
        Dim binHz As Double = SampleRate / (2.0 * BinCount)
        Dim bins As Double() = New Double(BinCount - 1) {}
        For i As Integer = 0 To BinCount - 1
            Dim gI As Double = Gaussian(rnd), gQ As Double = Gaussian(rnd)
            Dim f As Double = i * binHz
            ' The magnitude of a complex Gaussian pair. Bins outside the band are scaled by
            ' StopbandGain rather than zeroed.
            bins(i) = Math.Sqrt(gI * gI + gQ * gQ) * If(f >= lowHz AndAlso f <= highHz, 1.0, StopbandGain)
        Next
        If toneHz > 0 Then
            Dim t As Integer = CInt(toneHz / binHz)
            ' Spreads the tone over bins t-1, t and t+1, so t must lie in 1 to BinCount-2.
            ' Example: 600 Hz / 11.71875 Hz = 51.2, so t = 51, and 700 Hz gives t = 60.
            bins(t - 1) += 0.5 * toneLevel : bins(t) += toneLevel : bins(t + 1) += 0.5 * toneLevel
        End If
        Return bins
    End Function

    Private Function Gaussian(rnd As Random) As Double
        ' Taking 1 - NextDouble keeps u1 in (0, 1], so Math.Log never receives zero. This is the
        ' Box-Muller transform and returns one standard normal value.
        Dim u1 As Double = 1.0 - rnd.NextDouble(), u2 As Double = rnd.NextDouble()
        Return Math.Sqrt(-2.0 * Math.Log(u1)) * Math.Cos(2.0 * Math.PI * u2)
    End Function

    '--- Rendering and row inspection ------------------------------------------------------

    Private Function NewestRow(wf As ClassAudioDecoderWaterfall) As Bitmap
        Dim bmp As New Bitmap(RowWidth, 1)
        Using g As Graphics = Graphics.FromImage(bmp)
            wf.Render(g, New Rectangle(0, 0, RowWidth, 1))
        End Using
        Return bmp
    End Function

    Private Function ColumnOf(hz As Double) As Integer
        ' Assumes the rendered row starts at 500 Hz with 2 Hz per column. Example: 600 Hz is
        ' column 50 and 700 Hz is column 100, and 176 columns span 500 to 850 Hz.
        Return CInt((hz - 500) / 2)
    End Function

    Private Function Brightness(c As Color) As Integer
        ' Converting R to Integer first makes the sum Integer arithmetic, so the result lies in 0
        ' to 765 and cannot overflow a Byte.
        Return CInt(c.R) + c.G + c.B
    End Function

    ' Fraction of a rendered row whose pixels are brighter than 120 (sum of channels).
    Private Function VisibleShare(row As Bitmap) As Double
        Dim visible As Integer = 0, width As Integer = row.Width
        For x As Integer = 0 To width - 1
            If Brightness(row.GetPixel(x, 0)) > 120 Then visible += 1
        Next
        ' Disposes the row passed in, so a caller must not use that bitmap afterwards.
        row.Dispose()
        Return visible / width
    End Function

    Private Sub Check(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, condition As Boolean, Optional actual As String = Nothing)
        If condition Then
            passed += 1
            sb.AppendLine("PASS: " & name)
        Else
            failed += 1
            sb.AppendLine("FAIL: " & name & If(actual Is Nothing, "", $" (got '{actual}')"))
        End If
    End Sub

End Module
End Namespace
