Namespace CW1
''' <summary>Spectrum model for the waterfall: fills one row of per-cell energy in S-units
''' from background noise speckle, the band's keying stations (with their QSB swell), other
''' callers and the operator's own transmission. Each tone is a peak whose width grows with
''' its amplitude and whose skirts fall off steeply. Each cell spans 10 Hz.</summary>
Friend NotInheritable Class ClassArenaWaterfallModel
	''' <summary>One spectrum cell, spanning 10 Hz.</summary>
	Public Const CellHz As Integer = 10

	''' <summary>
	''' With 6001 cells at 10 Hz, the default row covers 14000000 to 14060000 Hz inclusive.
	''' </summary>
	Private _startHz As Long = 14000000
	Private _cellCount As Integer = 6001
	Public Const SpeckleSUnits As Single = 2.0F
	Public Const HalfWidthMinHz As Double = 40.0
	Public Const HalfWidthSpanHz As Double = 60.0
	Public Const SkirtSUnits As Double = 10.0

	''' <summary>
	''' The fixed seed gives the same speckle sequence on every run.
	''' </summary>
	Private ReadOnly _rnd As New Random(7)
	Private _HalfWidthScale As Double = 1.0
	Public Const WeakLiftSUnits As Double = 4.0
	Public Const WeakLiftFadeSUnits As Double = 12.0
	Private _NoiseSUnits As Double = 1.0
	Public Const OwnTxAmplitude As Double = 1.0
	Private _rowNoise As Double = 1.0

	''' <summary>How many cells to each side the widest peak reaches at a width scale of 1.</summary>
	Public Shared ReadOnly OwnTxReachCells As Integer = CInt(Math.Ceiling((HalfWidthMinHz + HalfWidthSpanHz) * 1.5 / SkirtSUnits))

	''' <summary>The number of cells in the row.</summary>
	Public ReadOnly Property CellCount As Integer
		Get
			Return _cellCount
		End Get
	End Property

	''' <summary>The frequency in Hz of the first cell.</summary>
	Public ReadOnly Property StartHz As Long
		Get
			Return _startHz
		End Get
	End Property

	''' <summary>Define the segment the spectrum covers.</summary>
	Public Sub SetSegment(startHz As Long, endHz As Long)
		_startHz = startHz
		' The +1 includes both end frequencies. Integer division drops a partial last cell.
		_cellCount = CInt((endHz - startHz) \ CellHz) + 1
	End Sub

	''' <summary>The scale applied to every peak's half width.</summary>
	Public Property HalfWidthScale As Double
		Get
			Return _HalfWidthScale
		End Get
		Set(value As Double)
			_HalfWidthScale = value
		End Set
	End Property

	''' <summary>The noise floor in S-units used when no band is given.</summary>
	Public Property NoiseSUnits As Double
		Get
			Return _NoiseSUnits
		End Get
		Set(value As Double)
			_NoiseSUnits = value
		End Set
	End Property

	''' <summary>One cell's raw amplitude as S-units over the noise floor, with up to four
	''' S-units of lift for weak signals, fading to nothing twelve S-units over the floor;
	''' zero when nothing arrives.</summary>
	Public Shared Function CellSUnits(amplitude As Double, noiseSUnits As Double) As Single
		If amplitude <= 0.0 Then Return 0.0F
		Dim snr As Double = ClassQsoContentGenerator.MeterSUnits(amplitude) - noiseSUnits
		' Lift is 4 S-units at SNR 0 or below, 2 at SNR 6, and 0 from SNR 12 up.
		Dim weakLift As Double = WeakLiftSUnits * Math.Max(0.0, Math.Min(1.0, 1.0 - snr / WeakLiftFadeSUnits))
		' A result below the floor is cut to 0 instead of going negative.
		Return CSng(Math.Max(0.0, snr + weakLift))
	End Function

	''' <summary>
	''' Fill one spectrum row in place. The row starts as random speckle of up to 2 S-units
	''' while noise is on, or empty otherwise. Then every keying station of the band (and its
	''' on-air ghosts), every caller and, when given, the operator's own transmission at
	''' <paramref name="ownTxHz"/> is laid on as a peak.</summary>
	Public Sub FillRow(row() As Single, band As ClassArenaBand,
					   callers As IEnumerable(Of (frequencyHz As Long, amplitude As Double)),
					   noiseOn As Boolean, nowUtc As Date, Optional ownTxHz As Long = 0L)
		If row Is Nothing Then Return
		If noiseOn Then
			For i = 0 To row.Length - 1
				row(i) = CSng(_rnd.NextDouble() * SpeckleSUnits)
			Next
		Else
			Array.Clear(row, 0, row.Length)
		End If
		' Must be set before any AddPeak, which reads _rowNoise for every peak height.
		_rowNoise = If(band IsNot Nothing, band.NoiseSUnits, NoiseSUnits)
		If band IsNot Nothing Then
			Dim stations = band.Stations
			For i = 0 To stations.Count - 1
				Dim st = stations(i)
				For Each g In st.OnAirGhosts
					If g.IsKeyingAt(nowUtc) Then
						' Ghost peaks sit at the station frequency plus their offset and use their
						' own amplitude without QSB swell.
						AddPeak(row, st.FrequencyHz + g.OffsetHz, g.HeardAmplitude)
					End If
				Next
				If st.IsKeyingAt(nowUtc) Then
					AddPeak(row, st.FrequencyHz, st.Amplitude * Swell(st, nowUtc))
				End If
			Next
		End If
		If callers IsNot Nothing Then
			For Each c In callers
				AddPeak(row, c.frequencyHz, c.amplitude)
			Next
		End If
		' 0 means no own transmission; it is drawn at the fixed OwnTxAmplitude.
		If ownTxHz > 0L Then AddPeak(row, ownTxHz, OwnTxAmplitude)
	End Sub

	''' <summary>A peak's raw amplitude as S-units over a floor of 1 S-unit, zero when nothing arrives.</summary>
	Public Shared Function PeakSUnits(amplitude As Double) As Single
		If amplitude <= 0.0 Then Return 0.0F
		Return CSng(Math.Max(0.0, ClassQsoContentGenerator.MeterSUnits(amplitude) - 1))
	End Function

	''' <summary>The cell a frequency falls in, clamped to the segment's limits.</summary>
	Public Function CellOf(hz As Long) As Integer
		' An off-segment frequency is pinned to the first or last cell. Example: start 14000000,
		' hz 14025037 gives cell 2503.
		Return CInt(Math.Max(0, Math.Min(CLng(_cellCount - 1), (hz - _startHz) \ CellHz)))
	End Function

	''' <summary>Lay one peak onto the row, symmetric around its cell, brightest at the centre
	''' and falling off quadratically to either side, its width growing with its amplitude.
	''' A cell only ever rises.</summary>
	Private Sub AddPeak(row() As Single, hz As Long, amplitude As Double)
		Dim height As Single = CellSUnits(amplitude, _rowNoise)
		If height <= 0.0F Then Return
		' Amplitude is capped at 1, so the base half width is 40 to 100 Hz. The 0.05 scale floor
		' keeps the width positive for the division below. Example: amplitude 0.5 gives 70 Hz.
		Dim halfWidthHz As Double = (HalfWidthMinHz + HalfWidthSpanHz * Math.Min(1.0, amplitude)) * Math.Max(0.05, HalfWidthScale)
		Dim center As Integer = CellOf(hz)
		' Reaches 1.5 half widths, where the skirt is 22.5 S-units down. Example: 70 Hz gives 11
		' cells each side.
		Dim reach As Integer = CInt(Math.Ceiling(halfWidthHz * 1.5 / SkirtSUnits))
		For i = -reach To reach
			Dim idx As Integer = center + i
			' Peaks near either end are clipped at the row edge.
			If idx >= 0 AndAlso idx < row.Length Then
				Dim x As Double = (i * CellHz) / halfWidthHz
				' One half width from the centre, the value is 10 S-units below the peak height.
				Dim value As Single = CSng(height - SkirtSUnits * x * x)
				' Overlapping peaks take the maximum rather than adding, and speckle survives only
				' where it is higher.
				If value > row(idx) Then row(idx) = value
			End If
		Next
	End Sub

	''' <summary>The QSB swell multiplier for one station at a given moment, its depth read
	''' from QsbPercent; 1 while the station has no QSB.</summary>
	Private Shared Function Swell(st As ClassArenaBandStation, nowUtc As Date) As Double
		If st.QsbPercent <= 0.0 Then Return 1.0
		' This is a 0.35 Hz swell, a period of about 2.9 s. The frequency mod 997 shifts each
		' station's phase so stations do not fade in step.
		Dim phase As Double = (nowUtc.Ticks / 1.0E+07) * 0.35 * 2.0 * Math.PI + CDbl(st.FrequencyHz Mod 997L)
		' The multiplier ranges from 1 - QsbPercent/100 up to 1. Example: 40 percent swings
		' between 0.6 and 1.0.
		Return 1.0 - (st.QsbPercent / 100.0) * (1.0 - (Math.Sin(phase) + 1.0) / 2.0)
	End Function
End Class
End Namespace
