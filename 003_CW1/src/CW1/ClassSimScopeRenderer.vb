Namespace CW1
Friend NotInheritable Class ClassSimScopeRenderer

    ''' <summary>
    ''' The arena waterfall model holds the signal levels; this renderer keeps its own row
    ''' buffer, refilled from the model on each render.
    ''' </summary>
    Private ReadOnly _model As New ClassArenaWaterfallModel With {.HalfWidthScale = SignalWidthScale}
    Private _segment As ClassArenaBandPlan.BandEntry = ClassArenaBandPlan.Band20
    ''' <summary>
    ''' This relies on _model being declared above. Field initializers run in order, so moving this
    ''' line up would read CellCount from a null model.
    ''' </summary>
    Private _row() As Single = New Single(_model.CellCount - 1) {}

    Public Const Points As Integer = 689
    Public Const MaxAmplitude As Integer = 200
    Public Const FloorAmplitude As Single = 4
    ''' <summary>Amplitude units per S-unit on the rendered level axis.</summary>
    Public Const GainPerSUnit As Single = 5.7F
    ''' <summary>Cap the rendered S-unit count so the peak reads below the clip ceiling.</summary>
    Public Const MaxSUnits As Single = 24
    ''' <summary>Simulated pings are drawn at this fraction of their real-world half width.</summary>
    Public Const SignalWidthScale As Double = 0.35
    Private ReadOnly _points(Points - 1) As Byte
    ''' <summary>
    ''' The seed is fixed, so every new renderer repeats the same noise pattern.
    ''' </summary>
    Private ReadOnly _rnd As New Random(11)

    Friend ReadOnly Property Segment As ClassArenaBandPlan.BandEntry
        Get
            Return _segment
        End Get
    End Property

    Friend ReadOnly Property RowCells As Integer
        Get
            Return _row.Length
        End Get
    End Property

    ''' <summary>
    ''' Builds one Icom-style scope push for the given sim band. <paramref name="mode"/> 0 is
    ''' centre mode (uses <paramref name="centerHz"/> / <paramref name="spanHz"/>), any other
    ''' value is fixed mode (uses <paramref name="lowerHz"/> / <paramref name="upperHz"/>).
    ''' The trace has 689 points, each a level from 0 to 200 over a noise floor of about 4.
    ''' </summary>
    Public Function Render(ByVal band As ClassArenaBand,
                           ByVal callers As IEnumerable(Of (FrequencyHz As Long, Amplitude As Double)),
                           ByVal noiseOn As Boolean,
                           ByVal nowUtc As DateTime,
                           ByVal mode As Byte,
                           ByVal lowerHz As Long,
                           ByVal upperHz As Long,
                           Optional ByVal centerHz As Long = 0,
                           Optional ByVal spanHz As Long = 0,
                           Optional ByVal ownTxHz As Long = 0,
                           Optional ByVal overlay As Func(Of Double, Double, Single) = Nothing) As Byte()
        Dim segment = If(band?.Segment, _segment)
        ' Only a different band entry object resets the model and reallocates the row. A null band
        ' keeps the current segment.
        If Not ReferenceEquals(segment, _segment) Then
            _segment = segment
            _model.SetSegment(segment.StartHz, segment.EndHz)
            _row = New Single(_model.CellCount - 1) {}
        End If
        _model.FillRow(_row, band, callers, noiseOn, nowUtc, ownTxHz)

        ' In centre mode the rendered window comes from the centre and span.
        Dim bandStartHz = segment.StartHz
        Dim bandEndHz = segment.EndHz
        Dim bandRenderLo = lowerHz
        Dim bandRenderHi = upperHz
        If mode = 0 Then
            bandRenderLo = centerHz - spanHz \ 2
            bandRenderHi = centerHz + spanHz \ 2
        End If
        ' A zero or inverted window falls back to 1 kHz so the per-point width stays positive.
        If bandRenderHi <= bandRenderLo Then bandRenderHi = bandRenderLo + 1000

        ' Dividing by Points - 1 puts point 0 on the low edge and point 688 on the high edge. A
        ' 100 kHz window gives about 145.3 Hz per point.
        Dim hzPerCell = CDbl(bandRenderHi - bandRenderLo) / (Points - 1)
        Dim halfCellHz = hzPerCell / 2
        ' Width of one waterfall model cell in Hz.
        Dim bandCellHz = 10.0
        For i = 0 To Points - 1
            Dim cellRenderedHz = bandRenderLo + i * hzPerCell
            Dim cellLoHz = cellRenderedHz - halfCellHz
            Dim cellHiHz = cellRenderedHz + halfCellHz
            ' Peak content in the cell's real-band footprint -> carrier amplitude.
            Dim best As Single = -1
            If cellRenderedHz >= bandStartHz AndAlso cellRenderedHz <= bandEndHz Then
                Dim cLo = CInt(Math.Floor((Math.Max(cellLoHz, bandStartHz) - bandStartHz) / bandCellHz))
                Dim cHi = CInt(Math.Floor((Math.Min(cellHiHz, bandEndHz) - bandStartHz) / bandCellHz))
                cLo = Math.Max(0, Math.Min(_row.Length - 1, cLo))
                ' cHi never falls below cLo, so each in-band point reads at least one model cell.
                cHi = Math.Max(cLo, Math.Min(_row.Length - 1, cHi))
                best = 0
                For k = cLo To cHi
                    If _row(k) > best Then best = _row(k)
                Next
            End If

            If best < 0 Then
                ' Off-band cell: quiet, only the floor's speckle.
                best = 0.0F
            End If

            ' An overlay level wins wherever it is stronger than the band content.
            If overlay IsNot Nothing Then
                Dim ownLevel = overlay(cellLoHz, cellHiHz)
                If ownLevel > best Then best = ownLevel
            End If

            ' Levels are capped at 24 S-units before gain. That gives 4 + 24 × 5.7 = 140.8, plus
            ' up to ±1 of jitter, so the trace never reaches 200.
            Dim amplitude = FloorAmplitude + Math.Min(MaxSUnits, best) * GainPerSUnit + CSng(_rnd.NextDouble() * 2.0 - 1.0)
            _points(i) = CByte(Math.Max(0, Math.Min(MaxAmplitude, CInt(amplitude))))
        Next

        ' The frame starts with the FE FE preamble and ends with FD. Between them come the mode
        ' byte, two 5-byte BCD frequencies, a 0 byte and the 689 points.
        Dim frame As New List(Of Byte)(713) From {&HFE, &HFE, &HE0, &HB2, &H27, &H0, &H0, &H1, &H1}
        If mode = 0 Then
            frame.Add(&H0)
            frame.AddRange(ClassSimIcomRig.FreqToBcd5(centerHz))
            ' Centre mode sends half the rendered width, so a 100 kHz span arrives as 50 kHz. Odd
            ' spans lose 1 Hz to integer division.
            frame.AddRange(ClassSimIcomRig.FreqToBcd5((bandRenderHi - bandRenderLo) \ 2))
        Else
            frame.Add(&H1)
            frame.AddRange(ClassSimIcomRig.FreqToBcd5(bandRenderLo))
            frame.AddRange(ClassSimIcomRig.FreqToBcd5(bandRenderHi))
        End If
        frame.Add(&H0)
        frame.AddRange(_points)
        frame.Add(&HFD)
        Return frame.ToArray()
    End Function
End Class
End Namespace
