Namespace CW1
''' <summary>The audio decoder's waterfall history buffer. The decoder feeds
''' it the FFT magnitude frame it already computed, and the buffer keeps the
''' CW band (500 to 850 Hz) as rows of dB above a slowly-adapting per-cell
''' noise floor, mapped to colour through a prepared palette.</summary>
Public Class ClassAudioDecoderWaterfall

    ''' <summary>The audio band: CW tones (500 to 850 Hz).</summary>
    Public Const LowHz As Double = 500.0
    Public Const HighHz As Double = 850.0
    ''' <summary>Cell width in Hz.</summary>
    Private Const CellHz As Double = 2.0
    ''' <summary>
    ''' 350 Hz at 2 Hz per cell is 175 steps, plus one so both 500 and 850 Hz get a cell: 176 cells.
    ''' </summary>
    Private Shared ReadOnly CellCount As Integer = CInt(Math.Floor((HighHz - LowHz) / CellHz)) + 1
    Private Const MaxRows As Integer = 256

    ''' <summary>dB range over the noise floor used for the colour mapping</summary>
    Private Const DbLow As Double = 10.0
    Private Const DbHigh As Double = 30.0
    ''' <summary>Palette position of the green stop</summary>
    Private Const RampGamma As Double = 0.75
    ''' <summary>Smoothing factor of the band noise reference</summary>
    Private Const NoiseAlpha As Double = 0.2
    ''' <summary>Per-cell noise floor statistics: a history of FloorFrames
    ''' magnitude frames, re-floored on a low quantile of that history,
    ''' raised by FloorBiasDb.</summary>
    Private Const FloorFrames As Integer = 117
    Private Const FloorPercentile As Double = 0.1
    Private Const FloorBiasDb As Double = 5.0
    ''' <summary>
    ''' 5 dB as an amplitude ratio, about 1.78, multiplied onto each cell's quantile magnitude.
    ''' </summary>
    Private Shared ReadOnly FloorBias As Double = Math.Pow(10.0, FloorBiasDb / 20.0)
    ''' <summary>Re-floor every 12 frames.</summary>
    Private Const FloorEveryFrames As Integer = 12
    ''' <summary>Frames of history needed before the per-cell floor is used
    ''' at all</summary>
    Private Const FloorMinFrames As Integer = 24

    ' ARGB ramp, index 0 = silence through index 255 = strongest tone power.
    Private Shared ReadOnly Palette As Integer() = BuildPalette()

    Private ReadOnly _lock As New Object
    Private ReadOnly _rows(0 To MaxRows - 1)() As Single
    ''' <summary>
    ''' Ring of rows: _newest is the slot last written, -1 while empty; _rowCount stops at MaxRows
    ''' once old rows start being overwritten.
    ''' </summary>
    Private _newest As Integer = -1
    Private _rowCount As Integer = 0
    ''' <summary>Smoothed band noise reference</summary>
    Private _noiseRef As Double = 0.0
    ''' <summary>Rendering picture buffer</summary>
    Private _bitmap As Bitmap
    Private _pixels() As Integer

    ' Magnitude history for the per-cell noise floor, re-sorted once every
    ' FloorEveryFrames frames in the scratch buffer below.
    Private ReadOnly _magHistory(0 To FloorFrames - 1)() As Single
    Private _magNewest As Integer = -1
    Private _magCount As Integer = 0
    Private _framesSinceFloor As Integer = 0
    Private ReadOnly _cellFloor(0 To CellCount - 1) As Double
    Private ReadOnly _floorScratch(0 To FloorFrames - 1) As Single

    ''' <summary>The decoder hands in its FFT magnitudes and the sample rate
    ''' they were computed at; this buffer resamples the band's bins into
    ''' cells and stores one row of dB over the noise floor.</summary>
    Public Sub PushRow(mags As Double(), sampleRate As Integer)
        ' With fewer than 8 bins or no sample rate the frame is dropped and nothing changes.
        If mags Is Nothing OrElse mags.Length < 8 OrElse sampleRate <= 0 _
                Then Return

        ' The magnitudes span 0 Hz to Nyquist, so each bin is sampleRate / (2 * length) wide; 8000
        ' Hz over 512 bins gives 7.8125 Hz, putting the band at bins 64 to 109.
        Dim hzPerBin As Double = CDbl(sampleRate) / (2.0 * mags.Length)
        Dim lo As Integer = Math.Max(0, CInt(Math.Floor(LowHz / hzPerBin)))
        ' Capped at length - 2 so a bin and the one after it can both be read.
        Dim hi As Integer = Math.Min(mags.Length - 2,
                                     CInt(Math.Ceiling(HighHz / hzPerBin)))
        ' A sample rate too low to reach the band leaves no bins, and the frame is dropped.
        If hi <= lo Then Return

        ' Band floor: the median of the band's raw bin magnitudes.
        Dim sorted(0 To hi - lo) As Double
        Array.Copy(mags, lo, sorted, 0, sorted.Length)
        Array.Sort(sorted)
        ' An even count picks the upper middle; the 1e-12 floor keeps later divisions and logs
        ' finite.
        Dim bandFloor As Double = Math.Max(1.0E-12, sorted(sorted.Length \ 2))

        Dim cellMags(0 To CellCount - 1) As Single
        For i As Integer = 0 To CellCount - 1
            Dim pos As Double = (LowHz + i * CellHz) / hzPerBin
            ' Clamping b keeps b + 1 in range; clamping t makes cells past the last bin take that
            ' bin's value instead of extrapolating.
            Dim b As Integer = Math.Max(0, Math.Min(mags.Length - 2, CInt(Math.Floor(pos))))
            Dim t As Double = Math.Max(0.0, Math.Min(1.0, pos - b))
            cellMags(i) = CSng(mags(b) * (1.0 - t) + mags(b + 1) * t)
        Next

        ' Fresh arrays each call: rows and cellMags are kept by reference, so reusing one would
        ' alter stored history.
        Dim row(0 To CellCount - 1) As Single
        SyncLock _lock
            ' Zero means no reference yet, so the first frame, or the first after Clear, sets it
            ' outright; later frames move it 20% of the way toward the new band floor.
            _noiseRef = If(_noiseRef <= 0, bandFloor,
                           _noiseRef + NoiseAlpha * (bandFloor - _noiseRef))
            Dim noise As Double = Math.Max(1.0E-12, _noiseRef)
            PushFloorFrame(cellMags)
            ' Until enough history is collected, the band noise reference
            ' alone serves as the floor.
            Dim cellSettled As Boolean = _magCount >= FloorMinFrames
            For i As Integer = 0 To CellCount - 1
                ' The per-cell floor never drops below the band reference.
                Dim cellFloor As Double = If(cellSettled,
                    Math.Max(noise, _cellFloor(i)), noise)
                ' A cell at ten times its floor stores 20 dB.
                row(i) = CSng(20.0 * Math.Log10(
                    Math.Max(1.0E-12, cellMags(i)) / cellFloor))
            Next
            ' Overwrites the oldest row once all 256 slots are full.
            _newest = (_newest + 1) Mod MaxRows
            _rows(_newest) = row
            _rowCount = Math.Min(MaxRows, _rowCount + 1)
        End SyncLock
    End Sub

    ''' <summary>Draws the rows newest first from the top of the rectangle, one row per pixel row
    ''' and one cell per column of the picture, scaled to the rectangle.</summary>
    Public Sub Render(g As Graphics, bounds As Rectangle)
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return
        Dim height As Integer = Math.Min(bounds.Height, MaxRows)
        SyncLock _lock
            If _bitmap Is Nothing OrElse _bitmap.Height <> height Then
                _bitmap?.Dispose()
                _bitmap = New Bitmap(CellCount, height, Imaging.PixelFormat.Format32bppArgb)
                _pixels = New Integer(CellCount * height - 1) {}
            End If
            For y As Integer = 0 To height - 1
                Dim row As Single() = If(y < _rowCount, _rows((_newest - y + MaxRows) Mod MaxRows), Nothing)
                For x As Integer = 0 To CellCount - 1
                    Dim level As Double = If(row Is Nothing, 0.0, (row(x) - DbLow) / (DbHigh - DbLow))
                    _pixels(y * CellCount + x) = Palette(CInt(Math.Max(0.0, Math.Min(1.0, level)) * 255))
                Next
            Next
            Dim data = _bitmap.LockBits(New Rectangle(0, 0, CellCount, height), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
            Runtime.InteropServices.Marshal.Copy(_pixels, 0, data.Scan0, _pixels.Length)
            _bitmap.UnlockBits(data)
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            g.DrawImage(_bitmap, bounds)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock _lock
            Array.Clear(_rows, 0, _rows.Length)
            _newest = -1
            _rowCount = 0
            _noiseRef = 0.0
            ' A wiped waterfall re-learns its floor too
            Array.Clear(_magHistory, 0, _magHistory.Length)
            _magNewest = -1
            _magCount = 0
            _framesSinceFloor = 0
            Array.Clear(_cellFloor, 0, _cellFloor.Length)
        End SyncLock
    End Sub

    ' Quantile floor statistics maintenance; called under SyncLock
    Private Sub PushFloorFrame(cellMags As Single())
        _magNewest = (_magNewest + 1) Mod FloorFrames
        _magHistory(_magNewest) = cellMags
        _magCount = Math.Min(FloorFrames, _magCount + 1)
        _framesSinceFloor += 1
        If _magCount < FloorMinFrames Then Return
        ' The floor is also computed the moment the count reaches FloorMinFrames, so the frame
        ' that switches PushRow to per-cell floors already has them.
        If _framesSinceFloor < FloorEveryFrames AndAlso
           _magCount <> FloorMinFrames Then Return
        _framesSinceFloor = 0
        ' For each cell: copy its history into the scratch buffer, sort,
        ' take the percentile
        Dim p As Integer = CInt(Math.Floor(FloorPercentile * (_magCount - 1)))
        For c As Integer = 0 To CellCount - 1
            ' Slots 0 to _magCount - 1 are exactly the stored frames whether or not the ring has
            ' wrapped; their order does not matter since they are sorted.
            For s As Integer = 0 To _magCount - 1
                _floorScratch(s) = _magHistory(s)(c)
            Next
            Array.Sort(_floorScratch, 0, _magCount)
            _cellFloor(c) = _floorScratch(p) * FloorBias
        Next
    End Sub

    ''' <summary>The palette: black through dark blue, blue, cyan, green and
    ''' yellow to white, a 256-entry ramp interpolated between the stops.</summary>
    Private Shared Function BuildPalette() As Integer()
        Dim stops() As (Double, Color) = {
            (0.0, Color.Black),
            (0.18, Color.FromArgb(8, 12, 72)),
            (0.4, Color.FromArgb(0, 90, 200)),
            (0.58, Color.FromArgb(0, 200, 220)),
            (RampGamma, Color.FromArgb(70, 255, 120)),
            (0.9, Color.FromArgb(255, 255, 90)),
            (1.0, Color.White)}
        Dim ramp(0 To 255) As Integer
        For i As Integer = 0 To 255
            ' For example i = 128 gives p of about 0.502, between the 0.4 and 0.58 stops, t of
            ' about 0.57.
            Dim p As Double = i / 255.0
            Dim s As Integer = 0
            ' Stops at the second-to-last stop so s + 1 is always a valid index.
            While s < stops.Length - 2 AndAlso p > stops(s + 1).Item1
                s += 1
            End While
            Dim t As Double = Math.Max(0.0, Math.Min(1.0,
                (p - stops(s).Item1) / (stops(s + 1).Item1 - stops(s).Item1)))
            Dim a As Color = stops(s).Item2
            Dim b As Color = stops(s + 1).Item2
            ramp(i) = Color.FromArgb(255,
                Lerp(a.R, b.R, t), Lerp(a.G, b.G, t), Lerp(a.B, b.B, t)).ToArgb()
        Next
        Return ramp
    End Function

    Private Shared Function Lerp(a As Integer, b As Integer, t As Double) As Integer
        ' Keeps the result a valid colour channel value.
        Return Math.Max(0, Math.Min(255, CInt(a + t * (b - a))))
    End Function

End Class
End Namespace
