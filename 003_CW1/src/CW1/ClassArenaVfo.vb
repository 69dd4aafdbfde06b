Imports System.Threading

Namespace CW1
''' <summary>Thread-safe Arena VFO A/B state.</summary>
''' <remarks>
''' Two VFOs exist: VFO A (the transmit frequency) and VFO B (the split receive frequency).
''' Without split, receive and transmit are both on VFO A. Turning split on places VFO B the
''' segment's split start offset above VFO A, clamped to the segment's split offset range.
''' Tune moves the receive VFO by the current step (10 / 50 / 100 / 500 Hz).
''' </remarks>
Public Class ClassArenaVfo

	''' <summary>Mode becomes Run within this many Hz of the marked CQ frequency.</summary>
	Public Const RunToleranceHz As Integer = 300

	''' <summary>Smallest split offset in Hz (3 kHz).</summary>
	Public Const SplitMinOffsetHz As Integer = 3000

	''' <summary>Largest split offset in Hz (18 kHz).</summary>
	Public Const SplitMaxOffsetHz As Integer = 18000

	''' <summary>The split offset in Hz (5 kHz) at which VFO B starts when split is engaged.</summary>
	Public Const SplitStartOffsetHz As Integer = 5000

	''' <summary>Split transmit frequency in Hz.</summary>
	Public Const SplitTxHz As Long = 14030000

	''' <summary>Initial VFO A frequency in Hz.</summary>
	Public Const RunStartHz As Long = 14025000

	''' <summary>The band segment the VFOs are tuned within (clamped to its limits).</summary>
	Private _segment As ClassArenaBandPlan.BandEntry

	''' <summary>Current VFO A frequency in Hz.</summary>
	Private _vfoAHz As Long

	''' <summary>Current VFO B (split receive) frequency in Hz.</summary>
	Private _vfoBHz As Long

	''' <summary>
	''' Whether split is on. While on, VFO B is the receive frequency and is moved on its own.
	''' </summary>
	Private _split As Boolean

	''' <summary>Current Tune step size in Hz, one of StepsHz.</summary>
	Private _stepHz As Integer = 50

	''' <summary>Current operating mode.</summary>
	Private _mode As ArenaOperatingMode = ArenaOperatingMode.Run

	''' <summary>
	''' The TX frequency the operator last marked as CQ/running, or 0 if never marked. Mode
	''' is Run while VFO A is within RunToleranceHz of this marked frequency and SearchPounce
	''' otherwise.
	''' </summary>
	Private _cqMarkerHz As Long

	''' <summary>Fired whenever frequency, split, step or mode changes state.</summary>
	Public Event Changed()

	''' <summary>The fixed Tune step sizes in Hz: 10 fine, 50 medium, 100 coarse, 500 big jumps.</summary>
	Public Shared ReadOnly StepsHz() As Integer = {10, 50, 100, 500}

	''' <summary>Create the tuner starting at <paramref name="startHz"/>, within <paramref name="segment"/>.</summary>
	Public Sub New(startHz As Long, Optional segment As ClassArenaBandPlan.BandEntry = Nothing)
		' Falls back to the segment containing startHz, and to Band20 when no segment contains it.
		_segment = If(If(segment, ClassArenaBandPlan.ForFrequency(startHz)), ClassArenaBandPlan.Band20)
		_vfoAHz = Clamp(startHz)
		_vfoBHz = _vfoAHz
	End Sub

	''' <summary>The segment the VFOs are tuned within.</summary>
	Public ReadOnly Property Segment As ClassArenaBandPlan.BandEntry
		Get
			Return Volatile.Read(_segment)
		End Get
	End Property

	''' <summary>The narrowest split offset in Hz for the current segment.</summary>
	Public ReadOnly Property SplitMinHz As Integer
		Get
			Return Segment.SplitMinOffsetHz
		End Get
	End Property

	''' <summary>The widest split offset in Hz for the current segment.</summary>
	Public ReadOnly Property SplitMaxHz As Integer
		Get
			Return Segment.SplitMaxOffsetHz
		End Get
	End Property

	''' <summary>Move the tuner to another band: a new segment and frequency; with split on VFO B is re-placed at the segment's split start offset, the marked CQ point clears and the mode returns to Run.</summary>
	Public Sub ChangeBand(segment As ClassArenaBandPlan.BandEntry, hz As Long)
		If segment Is Nothing Then Return
		' The segment is written before clamping because Clamp reads Segment and must use the new
		' band's limits.
		Volatile.Write(_segment, segment)
		Dim newA = Clamp(hz)
		' VFO A is written before VFO B because ClampB measures the split range from the current
		' VfoAHz.
		Volatile.Write(_vfoAHz, newA)
		Volatile.Write(_vfoBHz, If(_split, ClampB(newA + CLng(segment.SplitStartOffsetHz)), newA))
		' A cleared marker (0) turns off automatic Run/SearchPounce switching until the next mark.
		_cqMarkerHz = 0
		_mode = ArenaOperatingMode.Run
		RaiseEvent Changed()
	End Sub

	''' <summary>The VFO A (transmit) frequency in Hz.</summary>
	Public ReadOnly Property VfoAHz As Long
		Get
			Return Volatile.Read(_vfoAHz)
		End Get
	End Property

	''' <summary>The VFO B (receive in split) frequency in Hz.</summary>
	Public ReadOnly Property VfoBHz As Long
		Get
			Return Volatile.Read(_vfoBHz)
		End Get
	End Property

	''' <summary>
	''' Whether split is on. Turning it on places VFO B the segment's split start offset above
	''' VFO A, clamped to the split offset range.
	''' </summary>
	Public Property Split As Boolean
		Get
			Return _split
		End Get
		Set
			' Setting the same value does nothing and raises no event.
			If _split <> Value Then
				_split = Value
				' Turning split off leaves VFO B where it is; RxHz simply reads VFO A again.
				If Value Then
					' Slide VFO B away from VFO A by the segment's split start offset, clamped to the split range
					Volatile.Write(_vfoBHz, ClampB(VfoAHz + Segment.SplitStartOffsetHz))
				End If
				RaiseEvent Changed()
			End If
		End Set
	End Property

	''' <summary>Clamp a VFO B frequency to the split offset range for the current band.</summary>
	Private Function ClampB(hz As Long) As Long
		Dim base = VfoAHz
		' Bounds come from the segment's split offsets. The segment clamp runs last, so band edges
		' win over the split range. Example: A 14025000, min 3000, max 18000, hz 14026000 gives
		' 14028000.
		Return Clamp(Math.Max(base + SplitMinHz, Math.Min(base + SplitMaxHz, hz)))
	End Function

	''' <summary>The receive frequency: VFO B when split, otherwise VFO A.</summary>
	Public ReadOnly Property RxHz As Long
		Get
			Return If(_split, VfoBHz, VfoAHz)
		End Get
	End Property

	''' <summary>The transmit frequency: always VFO A.</summary>
	Public ReadOnly Property TxHz As Long
		Get
			Return VfoAHz
		End Get
	End Property

	''' <summary>The current step size in Hz, one of StepsHz.</summary>
	Public Property StepHz As Integer
		Get
			Return _stepHz
		End Get
		Set(value As Integer)
			' A value not in StepsHz becomes 50 Hz instead of being rejected.
			Dim v = If(Array.IndexOf(StepsHz, value) >= 0, value, 50)
			If v <> _stepHz Then
				_stepHz = v
				RaiseEvent Changed()
			End If
		End Set
	End Property

	''' <summary>Cycle the Tune step through 10 -> 50 -> 100 -> 500 Hz.</summary>
	Public Sub CycleStep()
		Dim i = Array.IndexOf(StepsHz, _stepHz)
		' The modulo wraps 500 back to 10.
		StepHz = StepsHz((i + 1) Mod StepsHz.Length)
	End Sub

	''' <summary>
	''' Tune: move the receive VFO by <paramref name="clicks"/> steps of the current step size.
	''' With split on VFO B moves, otherwise VFO A moves.
	''' </summary>
	Public Sub Tune(clicks As Integer)
		If clicks = 0 Then Return
		' CLng keeps clicks times step in Long arithmetic.
		SetRx(RxHz + CLng(clicks) * _stepHz)
	End Sub

	''' <summary>
	''' Set the receive frequency. With split on only VFO B moves, otherwise VFO A moves.
	''' Clamped to bounds.
	''' </summary>
	Public Sub SetRx(hz As Long)
		Dim nv = If(_split, ClampB(hz), Clamp(hz))
		' Comparing with the clamped value means no event fires when a band edge or split bound
		' stops the move.
		If nv <> RxHz Then
			If _split Then
				Volatile.Write(_vfoBHz, nv)
			Else
				Volatile.Write(_vfoAHz, nv)
				' Only VFO A moves affect the mode; moving VFO B in split never changes
				' Run/SearchPounce.
				UpdateModeFromMarker()
			End If
			RaiseEvent Changed()
		End If
	End Sub

	''' <summary>Set the transmit frequency; without split VFO B follows VFO A. Clamped to bounds.</summary>
	Public Sub SetTx(hz As Long)
		Dim nv = Clamp(hz)
		Volatile.Write(_vfoAHz, nv)
		' With split on, VFO B keeps its frequency.
		If Not _split Then Volatile.Write(_vfoBHz, nv)
		' Changed always fires below, even if the frequency did not move.
		UpdateModeFromMarker()
		RaiseEvent Changed()
	End Sub

	''' <summary>The current operating mode, Run while calling CQ, SearchPounce while hunting.</summary>
	Public ReadOnly Property Mode As ArenaOperatingMode
		Get
			Return _mode
		End Get
	End Property

	''' <summary>The TX frequency last marked as CQ/running, or 0 if never marked.</summary>
	Public ReadOnly Property CqMarkerHz As Long
		Get
			Return _cqMarkerHz
		End Get
	End Property

	''' <summary>Mark the current TX frequency as running CQ and set the mode to Run.</summary>
	Public Sub MarkCq()
		_cqMarkerHz = TxHz
		' Changed fires only if the mode actually switches; re-marking while already in Run raises
		' nothing.
		SetMode(ArenaOperatingMode.Run)
	End Sub

	''' <summary>
	''' Toggle between Run and SearchPounce. Switching to Run marks the current TX frequency,
	''' switching to SearchPounce leaves the marker as it is.
	''' </summary>
	Public Sub ToggleMode()
		If _mode = ArenaOperatingMode.Run Then
			SetMode(ArenaOperatingMode.SearchPounce)
		Else
			' The marker is set before SetMode so Changed listeners see the new marker.
			_cqMarkerHz = TxHz
			SetMode(ArenaOperatingMode.Run)
		End If
	End Sub

	''' <summary>Set the operating mode directly, firing Changed only on an actual change.</summary>
	Public Sub SetMode(mode As ArenaOperatingMode)
		If _mode <> mode Then
			_mode = mode
			RaiseEvent Changed()
		End If
	End Sub

	''' <summary>Set the mode to match TX position relative to the marked CQ frequency (Run inside the tolerance, SearchPounce outside).</summary>
	Private Sub UpdateModeFromMarker()
		If _cqMarkerHz <> 0 Then
			' The tolerance is inclusive. Example: marker 14025000, TX 14025300 stays Run; TX
			' 14025310 is SearchPounce.
			Dim m = If(Math.Abs(TxHz - _cqMarkerHz) <= RunToleranceHz,
					   ArenaOperatingMode.Run, ArenaOperatingMode.SearchPounce)
			' Writes _mode without raising Changed; SetRx and SetTx raise it afterwards.
			If m <> _mode Then _mode = m
		End If
	End Sub

	''' <summary>Clamp to the current segment's limits.</summary>
	Private Function Clamp(hz As Long) As Long
		Dim s = Segment
		' Both segment limits are inclusive.
		Return Math.Max(s.StartHz, Math.Min(s.EndHz, hz))
	End Function

	''' <summary>Format a Hz value to the tens of Hz as MHz.kkk.dd.</summary>
	Public Shared Function Format(hz As Long) As String
		Dim mhz = hz \ 1000000
		Dim kk = (hz \ 1000) Mod 1000
		' Units below 10 Hz are dropped. Example: 14025378 formats as 14.025.37.
		Dim dd = (hz Mod 1000) \ 10
		Return $"{mhz}.{kk:000}.{dd:00}"
	End Function

End Class
End Namespace
