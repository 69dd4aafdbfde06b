' Regression checks that the operator's own keying reaches the band waterfall as separate Morse
' elements, not as one smeared bar. The first block streams a played voice through the band mixer
' and samples IsKeyDown once per mixer read. The second drives the key trace with a fake clock.
' The third fills a waterfall row for the own transmission, renders it through the control's
' private members, and checks the pixel colours.
Imports System.Threading
Imports NAudio.Wave

Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestArenaWaterfallKeying()
        Using output As New ClassArenaBandOutput
            Dim voice As New ClassPileUpMorsePlayer With {
                .PlaybackFactory = Function() output.CreatePlayer()}
            Check("caller keying: without a streamed voice the key reads down (the harness's voices without a player)",
                  voice.IsKeyDown())
            ' At 28 WPM a dot and the gap after it each last 1200/28 ≈ 43 ms, so "EEEE" is four
            ' dots with gaps of equal length between them.
            Dim playTask = voice.PlayTextAsync("EEEE", New ClassPileUpParameter With {
                .Wpm = 28, .Frequency = 600.0, .Amplitude = 0.5, .VariationPercent = 0.0}, Nothing, Nothing)
            Dim buffer(440) As Single
            Dim readings As New List(Of Boolean)
            Dim watch = Stopwatch.StartNew()
            While Not playTask.IsCompleted AndAlso watch.ElapsedMilliseconds < 5000
                output.Mixer.Read(buffer, 0, buffer.Length)
                ' Recording starts at the first audible block so that reading 0 lines up with the
                ' start of the first dot. Once started, every later read is recorded, including
                ' silent ones.
                If readings.Count > 0 OrElse buffer.Any(Function(x) Math.Abs(x) > 0.01F) Then
                    readings.Add(voice.IsKeyDown())
                End If
                Thread.Yield()
            End While
            Check($"caller keying: the key reads down through the first dot (10–40 ms) and up 50 ms in ({readings.Count} reads)",
                  readings.Count > 20 AndAlso readings(0) AndAlso readings(3) AndAlso
                  Not readings(4) AndAlso Not readings(8))
            ' Taking every eighth reading imitates the waterfall's slower row rate.
            Dim rows = Enumerable.Range(0, readings.Count \ 8).Select(Function(i) readings(i * 8)).ToList()
            Dim keyedRows = rows.Where(Function(k) k).Count()
            ' Continuous keying would light every row. Dots with gaps at least as long as the dots
            ' should light at most half of them.
            Check($"caller keying: sampled at the waterfall's 12 rows/s the dots read as dots, not as a bar ({keyedRows} of {rows.Count} rows keyed)",
                  rows.Count >= 5 AndAlso keyedRows >= 1 AndAlso Not (keyedRows * 2 > rows.Count))
            voice.StopPlayback()
        End Using

        Dim fakeTime = 0.0
        Dim keyTrace = New ClassOperatorKeyTrace(Function() fakeTime)

        ' IsKeyedAt takes the age in ms before the fake now. With now at 215 the dot covers 0–43,
        ' the gap 43–86 and the 129 ms dash 86–215. So age 50 (215−50=165) is in the dash and age
        ' 150 (65) is in the gap.
        fakeTime = 43.0 : keyTrace.ReportPeriod(True, 43.0)
        fakeTime = 86.0 : keyTrace.ReportPeriod(False, 43.0)
        fakeTime = 215.0 : keyTrace.ReportPeriod(True, 129.0)
        Check("own TX trace: read behind real time the dash and the dot are marks, the gap between them and the present are not",
              keyTrace.IsKeyedAt(50.0) AndAlso
              Not keyTrace.IsKeyedAt(150.0) AndAlso
              keyTrace.IsKeyedAt(200.0) AndAlso Not keyTrace.IsKeyedAt(0.0))

        ' Chained onto the old timeline, the burst would cover 215–275, which is age 2785.
        ' Starting at arrival, it covers 2940–3000 instead.
        fakeTime = 3000.0 : keyTrace.ReportPeriod(True, 60.0)
        Check("own TX trace: a burst after idle starts at its arrival, not chained onto the old timeline",
              keyTrace.IsKeyedAt(30.0) AndAlso
              Not keyTrace.IsKeyedAt(100.0) AndAlso
              Not keyTrace.IsKeyedAt(2785.0))

        keyTrace.Reset()
        Check("own TX trace: a reset forgets the marks",
              Not keyTrace.IsKeyedAt(30.0))

        Dim model As New ClassArenaWaterfallModel
        Dim ownRow(model.CellCount - 1) As Single
        Dim ownCell As Integer = model.CellOf(14025000)
        ' The last argument is the keyed TX frequency. Passing 0, as further down, means key up.
        model.FillRow(ownRow, Nothing, Nothing, False, DateTime.UtcNow, 14025000)
        Check("own TX: the keyed transmission is a full-scale peak at the TX frequency and nothing 2 kHz away",
              ownRow(ownCell) >= 27.9F AndAlso ownRow(model.CellOf(14027000)) = 0F)

        Using waterfall As New ClassRemoteControlV2BandWaterfall With {
            .Size = New Size(1200, 200)}
            waterfall.PushRow(ownRow, ownCell)
            ' RenderStrip is invoked by reflection. Indexing _pixels by x reads the buffer's first
            ' pixel row.
            InvokePrivate(waterfall, "RenderStrip", 1200, 100)
            Dim pixels = GetField(Of Integer())(waterfall, "_pixels")
            Dim onBand = Color.FromArgb(pixels(waterfall.HzToX(14025000)))
            Dim offBand = Color.FromArgb(pixels(waterfall.HzToX(14027000)))
            ' Orange here means red high, green below red and blue below green.
            Check($"own TX: the strip tints the own signal orange ({onBand.R},{onBand.G},{onBand.B}), the quiet band stays dark",
                  onBand.R > 200 AndAlso onBand.G > 60 AndAlso onBand.G < onBand.R AndAlso onBand.B < onBand.G AndAlso
                  offBand.R < 40 AndAlso offBand.G < 40 AndAlso offBand.B < 40)

            model.FillRow(ownRow, Nothing, Nothing, False, DateTime.UtcNow, 0)
            Check("own TX: key up leaves nothing on the row",
                  ownRow(ownCell) = 0F)
            ' An own cell of −1 marks a row that holds no own signal.
            waterfall.PushRow(ownRow, -1)
            InvokePrivate(waterfall, "RenderStrip", 1200, 100)
            pixels = GetField(Of Integer())(waterfall, "_pixels")
            Check("own TX: the next row without the key is not tinted",
                  Color.FromArgb(pixels(waterfall.HzToX(14025000))).R < 40)
        End Using
    End Sub

End Module
End Namespace
