Imports System.Runtime.InteropServices
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.CoreAudioApi

Namespace CW1

''' <summary>Thread-safe audio output for the whole run in the Arena Band view. The inputs added with
''' <see cref="AddVoice"/> (44.1 kHz float32 mono) run through their own mixer with a mute fade. The
''' main mixer feeds a mix AGC, a soft limiter as the last safety stage and a final fade provider. The
''' mix is played through WASAPI shared mode or WaveOut. If the device stops by itself, the output is
''' reopened in the background.</summary>
Friend NotInheritable Class ClassArenaBandOutput
	Implements IDisposable

	''' <summary>Playback latency of WASAPI shared mode in milliseconds, with event-driven render.</summary>
	Friend Const LatencyMs As Integer = 30

	Private ReadOnly _mixer As MixingSampleProvider
	Private ReadOnly _voices As MixingSampleProvider
	Private ReadOnly _voiceFade As FadeOutProvider
	Private ReadOnly _fade As FadeOutProvider
	Private ReadOnly _mixAgc As MixAgcProvider
	Private _player As IWavePlayer
	Private _disposed As Boolean
	''' <summary>Live inputs the mixer has taken off again, at their end or when the output is disposed.</summary>
	Friend Event InputEnded(input As ISampleProvider)

	''' <summary>Mutes all inputs added through <see cref="AddVoice"/>.</summary>
	Friend Property VoicesMuted As Boolean
		Get
			Return _voiceFade.Muted
		End Get
		Set
			_voiceFade.Muted = Value
		End Set
	End Property

	Friend Sub New()
		Dim fmt = WaveFormat.CreateIeeeFloatWaveFormat(44100, 1)
		' ReadFully makes the mixer return silence when it has no inputs, so the player is not
		' ended by an empty mix.
		_voices = New MixingSampleProvider(fmt) With {.ReadFully = True}
		_voiceFade = New FadeOutProvider(_voices)
		_mixer = New MixingSampleProvider(fmt) With {.ReadFully = True}
		' All voices pass through one fade, so the mute acts on them together.
		_mixer.AddMixerInput(_voiceFade)
		_mixAgc = New MixAgcProvider(_mixer)
		' Order of the chain: AGC, then limiter, then fade. The fade is last, so its gain scales
		' the already limited signal.
		_fade = New FadeOutProvider(New SoftLimitProvider(_mixAgc))
		AddHandler _voices.MixerInputEnded,
			Sub(s, e)
				RaiseEvent InputEnded(e.SampleProvider)
			End Sub
	End Sub

	''' <summary>Why the audio device did not open, so that the run screen can show the cause.</summary>
	Friend ReadOnly Property OpenProblem As String

	''' <summary>Reports on the state of the output for the commissioning protocol.</summary>
	Friend Event Diagnostic(message As String)

	''' <summary>Device to open again when the output has to be reopened.</summary>
	Private ReadOnly _reopenDevice As Func(Of MMDevice)

	Private _feed As DeviceFeed

	''' <summary>Opens the given device in WASAPI shared mode, or the default WaveOut device if none is
	''' given, and starts playback.</summary>
	Private Sub OpenPlayer(device As MMDevice)
		Dim player As IWavePlayer
		If device IsNot Nothing Then
			player = New WasapiOut(device, AudioClientShareMode.Shared, useEventSync:=True, latency:=LatencyMs)
		Else
			player = New WaveOutEvent With {.DeviceNumber = -1, .DesiredLatency = 70}
		End If
		Try
			AddHandler player.PlaybackStopped, AddressOf Player_PlaybackStopped
			player.Init(_feed)
			player.Play()
		Catch
			' The failed player must not trigger recovery when it stops later.
			RemoveHandler player.PlaybackStopped, AddressOf Player_PlaybackStopped
			' The original error is rethrown even if disposing the half-open player fails.
			Try : player.Dispose() : Catch : End Try
			Throw
		End Try
		' The player is stored only after Play succeeded, so the stop handler ignores a player
		' that never started.
		_player = player
	End Sub

	''' <summary>Reopens the output in the background when the player stops by itself, so that a vanished
	''' device does not leave the run silent without notice.</summary>
	Private _recovering As Integer
	Private Sub Player_PlaybackStopped(sender As Object, e As StoppedEventArgs)
		' Ignores stops after disposal and stale stops from a replaced player, and lets only one
		' recovery run at a time.
		If _disposed OrElse Not ReferenceEquals(sender, _player) OrElse Interlocked.Exchange(_recovering, 1) <> 0 Then Return
		Dim reason = If(e IsNot Nothing AndAlso e.Exception IsNot Nothing,
			$"{e.Exception.GetType().Name}: {e.Exception.Message}", "no error reported")
		RaiseEvent Diagnostic($"AUDIO OUTPUT STOPPED BY ITSELF ({reason}) - REOPENING")
		' The retry loop sleeps and can run for long, so it gets its own background thread instead
		' of blocking the thread that raised the stop event.
		Dim t As New Thread(AddressOf RecoverOutput) With {.IsBackground = True, .Name = "ArenaBandOutputRecover"}
		t.Start()
	End Sub

	''' <summary>Releases the stopped player and tries to open the output again, every 2 s until it
	''' succeeds. Meanwhile the mix is pulled at real-time pace, so that fades and inputs go on.</summary>
	Private Sub RecoverOutput()
		Try
			' The field is cleared first, so fades that start during recovery see no player and do
			' not wait on a dead device.
			Dim old = _player
			_player = Nothing
			If old IsNot Nothing Then
				' The handler is removed before disposing, so the old player's stop cannot start a
				' second recovery.
				RemoveHandler old.PlaybackStopped, AddressOf Player_PlaybackStopped
				Try : old.Dispose() : Catch : End Try
			End If
			Dim rate = _mixer.WaveFormat.SampleRate
			' Pump block of a fiftieth of a second: 44100 \ 50 = 882 samples.
			Dim scratch(rate \ 50 - 1) As Single
			Dim clock = Stopwatch.StartNew()
			Dim pumped As Long = 0
			Dim nextTry As Long = 0
			Dim attempt As Integer = 0
			While Not _disposed
				If clock.ElapsedMilliseconds >= nextTry Then
					attempt += 1
					Try
						Dim device = If(_reopenDevice IsNot Nothing, _reopenDevice(), Nothing)
						_feed.ResetThread()
						OpenPlayer(device)
						' Dispose may have run during the attempt and seen no player; the new player
						' is then released here.
						Thread.MemoryBarrier()
						If _disposed Then
							ReleasePlayer(Interlocked.Exchange(_player, Nothing))
							Return
						End If
						RaiseEvent Diagnostic($"AUDIO OUTPUT REOPENED (ATTEMPT {attempt}, SILENT FOR {clock.ElapsedMilliseconds / 1000.0:0.0} S)")
						Return
					Catch ex As Exception
						' Only the first failure is logged, so that retrying every 2 s does not
						' flood the protocol.
						If attempt = 1 Then
							RaiseEvent Diagnostic($"AUDIO OUTPUT: REOPEN FAILED ({ex.GetType().Name}: {ex.Message}) - THE RUN GOES ON SILENT, TRYING AGAIN EVERY 2 S")
						End If
						nextTry = clock.ElapsedMilliseconds + 2000
					End Try
				End If
				' Samples that real time says should have been pulled by now.
				Dim due = clock.ElapsedMilliseconds * rate \ 1000
				' After a stall of more than one second, the backlog is dropped down to one
				' second; for example, 3 s at 44100 Hz gives due 132300 and pumped jumps to 88200.
				If due - pumped > rate Then pumped = due - rate
				' Pulling the mix keeps fades running, so waits on the fade handles can finish
				' while the output is silent.
				While pumped < due AndAlso Not _disposed
					_fade.Read(scratch, 0, scratch.Length)
					pumped += scratch.Length
				End While
				Thread.Sleep(10)
			End While
		Catch ex As Exception
			RaiseEvent Diagnostic($"AUDIO OUTPUT: RECOVERY FAILED ({ex.GetType().Name}: {ex.Message})")
		Finally
			' Runs on every exit, so a later stop can start a new recovery.
			Interlocked.Exchange(_recovering, 0)
		End Try
	End Sub

	''' <summary>Timing report of the device feed for the commissioning protocol.</summary>
	Friend Function TakeTimingReport() As String
		Return _feed?.TakeReport()
	End Function

	Friend ReadOnly Property Mixer As MixingSampleProvider
		Get
			Return _mixer
		End Get
	End Property

	Friend ReadOnly Property Output As ISampleProvider
		Get
			Return _fade
		End Get
	End Property

	''' <summary>Fades the output to silence and waits for the fade to complete; returns whether it did.
	''' Without a player it does not wait.</summary>
	Friend Function FadeOut(ms As Integer) As Boolean
		If _disposed Then Return True
		' A new generation stops any pending crossfade callback from fading back in.
		Interlocked.Increment(_crossfadeGen)
		_fade.Begin(ms)
		' With no player, nothing pulls the fade, so waiting would only run into the timeout; the
		' result shows whether silence is already reached.
		If _player Is Nothing Then Return _fade.Completed.Wait(0)
		' The wait allows 150 ms beyond the fade length.
		Return _fade.Completed.Wait(ms + 150)
	End Function

	''' <summary>Starts the final fade at the end of the run; a pending crossfade does not fade back in.</summary>
	Friend Sub BeginRunEndFade(ms As Integer)
		If _disposed Then Return
		' A new generation stops any pending crossfade callback from fading back in.
		Interlocked.Increment(_crossfadeGen)
		_fade.Begin(ms)
	End Sub

	''' <summary>Fades the output out, calls <paramref name="atSilence"/> once silence is reached and fades
	''' back in, unless another fade has begun meanwhile. If the output is disposed,
	''' <paramref name="atSilence"/> is called at once.</summary>
	Private _crossfadeGen As Integer
	Friend Sub Crossfade(outMs As Integer, inMs As Integer, atSilence As Action)
		If _disposed Then atSilence?.Invoke() : Return
		Dim gen = Interlocked.Increment(_crossfadeGen)
		Dim rampDone = _fade.RampTo(0, outMs)
		Dim reg As RegisteredWaitHandle = Nothing
		' The callback runs once, either when the ramp is done or after outMs + 400 ms, so
		' atSilence is called in both cases.
		reg = ThreadPool.RegisterWaitForSingleObject(rampDone.WaitHandle,
			Sub(state, timedOut)
				' The callback can fire before the assignment to reg has returned; since the wait
				' runs only once, skipping Unregister then is harmless.
				If reg IsNot Nothing Then reg.Unregister(Nothing)
				' A failing atSilence must not stop the decision about fading back in.
				Try : atSilence?.Invoke() : Catch : End Try
				' Only the newest fade request may fade back in.
				If Not _disposed AndAlso Volatile.Read(_crossfadeGen) = gen Then _fade.RampTo(1, inMs)
			End Sub, Nothing, outMs + 400, True)
	End Sub

	''' <summary>Traces of the mix AGC (headroom use and gain rest) for the commissioning protocol.</summary>
	Friend Function MixLevelDiagnostics() As String
		Return _mixAgc.Diagnostics()
	End Function

	''' <summary>Current gain of the final output fade: 0 is silenced, 1 is the full playback level.</summary>
	Friend ReadOnly Property MixGain As Single
		Get
			Return _fade.Gain
		End Get
	End Property

	''' <summary>Fades the output down, calls <paramref name="onFaded"/> and disposes the output.</summary>
	Friend Sub FadeOutAndRelease(ms As Integer, onFaded As Action)
		If _disposed Then onFaded?.Invoke() : Return
		' This also bumps the crossfade generation, so a pending crossfade cannot fade back in
		' before the release.
		BeginRunEndFade(ms)
		If _player Is Nothing Then Finish(onFaded) : Return

		Dim reg As RegisteredWaitHandle = Nothing
		' Waits for the gain to reach 0. The timeout of ms + 500 ms makes sure the output is
		' released even if the device stops pulling.
		reg = ThreadPool.RegisterWaitForSingleObject(_fade.Completed.WaitHandle,
			Sub(state, timedOut)
				If reg IsNot Nothing Then reg.Unregister(Nothing)
				Finish(onFaded)
			End Sub, Nothing, ms + 500, True)
	End Sub

	Private Sub Finish(onFaded As Action)
		' Exceptions are swallowed so that Dispose always runs.
		Try : onFaded?.Invoke() : Catch : End Try
		Dispose()
	End Sub

	Friend ReadOnly Property IsDisposed As Boolean
		Get
			Return _disposed
		End Get
	End Property

	Friend ReadOnly Property WaveFormat As WaveFormat
		Get
			Return _mixer.WaveFormat
		End Get
	End Property

	''' <summary>Adds a live input to the voice mixer; returns False if the output is disposed or the
	''' input is missing.</summary>
	Friend Function AddVoice(input As ISampleProvider) As Boolean
		If _disposed OrElse input Is Nothing Then Return False
		_voices.AddMixerInput(input)
		Return True
	End Function

	''' <summary>Removes a live input from the voice mixer.</summary>
	Friend Sub RemoveVoice(input As ISampleProvider)
		If input IsNot Nothing Then _voices.RemoveMixerInput(input)
	End Sub

	''' <summary>Stops and disposes a player taken out of <c>_player</c>.</summary>
	Private Sub ReleasePlayer(player As IWavePlayer)
		If player Is Nothing Then Return
		' The handler is removed before Stop, so that a deliberate stop is not taken as a lost
		' device.
		RemoveHandler player.PlaybackStopped, AddressOf Player_PlaybackStopped
		Try : player.Stop() : player.Dispose() : Catch : End Try
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If Not _disposed Then
			' Set first, so that the recovery loop and the stop handler stop.
			_disposed = True
			ReleasePlayer(Interlocked.Exchange(_player, Nothing))
			' The inputs are copied before they are removed, so each owner still gets InputEnded
			' for its input.
			Dim pending = _voices.MixerInputs.ToList()
			_voices.RemoveAllMixerInputs()
			_mixer.RemoveAllMixerInputs()
			For Each input As ISampleProvider In pending
				Try
					RaiseEvent InputEnded(input)
				Catch
				End Try
			Next
		End If
	End Sub

	Private NotInheritable Class FadeOutProvider
		Implements ISampleProvider

		Private ReadOnly _source As ISampleProvider
		Private ReadOnly _lock As New Object
		Private _gain As Single = 1
		Private _start As Single = 1
		Private _target As Single = 1
		Private _len As Integer
		Private _pos As Integer
		Private _active As Boolean

		Friend ReadOnly Completed As New ManualResetEventSlim(False)
		Friend ReadOnly RampDone As New ManualResetEventSlim(False)

		Public Sub New(source As ISampleProvider)
			_source = source
		End Sub

		Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
			Get
				Return _source.WaveFormat
			End Get
		End Property

		Public Sub Begin(ms As Integer)
			RampTo(0.0F, ms)
		End Sub

		''' <summary>Starts a cosine ramp from the current gain to <paramref name="target"/> — returns the
		''' signalling handle of the ramp; it is set as soon as the target level is reached.</summary>
		Public Function RampTo(target As Single, ms As Integer) As ManualResetEventSlim
			Dim rate = _source.WaveFormat.SampleRate
			SyncLock _lock
				' Both handles are reset, so anyone waiting on an earlier fade now waits for this
				' ramp.
				RampDone.Reset()
				Completed.Reset()
				' Starting from the current gain lets a reversed ramp go on without a jump.
				_start = _gain
				_target = Math.Max(0, Math.Min(1, target))
				' Ramp length in samples: 250 ms at 44100 Hz gives 11025. Zero or negative ms
				' count as 1 ms, which is 44 samples.
				_len = Math.Max(1, CInt(Math.Max(1, ms) / 1000.0R * rate))
				_pos = 0
				_active = True
			End SyncLock
			Return RampDone
		End Function

		''' <summary>Current momentary gain.</summary>
		Public ReadOnly Property Gain As Single
			Get
				Return _gain
			End Get
		End Property

		Friend Property Muted As Boolean

		Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
			' The source is read even while muted, so inputs advance and can end.
			Dim got = _source.Read(buffer, offset, count)
			' Mute clears the samples without a ramp, and the ramp position does not advance while
			' muted.
			If Muted Then
				Array.Clear(buffer, offset, got)
				Return got
			End If
			SyncLock _lock
				If Not _active Then Return got
				Dim level = _gain
				For n = offset To offset + got - 1
					If _pos < _len Then
						_pos += 1 : Dim x = CDbl(_pos) / _len
						' Raised cosine. Halfway through (x = 0.5), a ramp from 1 to 0 gives 0.5.
						level = CSng(_start + (_target - _start) * (1 - Math.Cos(Math.PI * x)) / 2)
						' The last sample lands exactly on the target despite rounding.
						If _pos >= _len Then level = _target
					End If
					buffer(n) *= level
				Next
				_gain = level
				' At 0 the provider stays active and keeps the output silent. Only at full gain
				' does it go back to pass-through.
				If _pos >= _len Then
					RampDone.Set()
					If level <= 0 Then Completed.Set()
					If level >= 1 Then _active = False
				End If
			End SyncLock
			Return got
		End Function
	End Class

	''' <summary>Gain stage on the mix sum: keeps peaks below <see cref="Ceiling"/> with a short lookahead.
	''' The deepest required reduction in the window is held for a while and then released; a sliding
	''' mean smooths the gain before it is applied to the delayed signal.</summary>
	Friend NotInheritable Class MixAgcProvider
		Implements ISampleProvider

		''' <summary>Clipping level in the float sample (+/-1 = full scale).</summary>
		Friend Const Ceiling As Single = 0.7F

		''' <summary>Lookahead of the peak measurement.</summary>
		Friend Const LookAheadMs As Double = 2.0

		''' <summary>Hold time before the release in milliseconds.</summary>
		Friend Const HoldMs As Double = 120.0

		''' <summary>Time constant of the release of the gain reduction in milliseconds.</summary>
		Friend Const ReleaseMs As Double = 300.0

		''' <summary>Level band in which a new minimum renews the hold time instead of deepening the
		''' reduction: 1.122 = +1 dB.</summary>
		Private Const HoldBandFactor As Double = 1.122

		Private ReadOnly _source As ISampleProvider
		Private ReadOnly _window As Integer
		Private ReadOnly _holdSamples As Integer
		Private ReadOnly _releaseCoef As Double
		Private ReadOnly _delay() As Single
		Private _delayPos As Integer
		''' <summary>Monotone queue with the minima of the required gains in the lookahead window.</summary>
		Private ReadOnly _qIndex() As Long
		Private ReadOnly _qGain() As Single
		Private _qHead, _qCount As Integer
		Private _n As Long
		Private _held As Double = 1.0
		Private _holdLeft As Integer
		''' <summary>Sliding mean of the held gains of the window.</summary>
		Private ReadOnly _box() As Double
		Private _boxPos As Integer
		Private _boxSum As Double

		Private _samples, _overCeiling, _reducedSamples As Long
		Private _inputPeak As Single
		Private _minGain As Single = 1.0F

		Public Sub New(source As ISampleProvider)
			_source = source
			Dim rate = source.WaveFormat.SampleRate
			' At 44100 Hz the window is 88 samples, and the delay line adds the same 2 ms.
			_window = Math.Max(1, CInt(rate * LookAheadMs / 1000))
			_holdSamples = CInt(rate * HoldMs / 1000)
			' Per-sample release factor exp(-1 / 13230) for 300 ms; the hold time is 5292 samples.
			_releaseCoef = Math.Exp(-1.0 / (rate * ReleaseMs / 1000))
			ReDim _delay(_window - 1)
			' One slot more than the window: after a push the queue holds one entry until the oldest expires.
			ReDim _qIndex(_window)
			ReDim _qGain(_window)
			ReDim _box(_window - 1)
			For i = 0 To _window - 1 : _box(i) = 1.0 : Next
			_boxSum = _window
		End Sub

		Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
			Get
				Return _source.WaveFormat
			End Get
		End Property

		Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
			Dim got = _source.Read(buffer, offset, count)
			Dim reducedHere, overCeilingHere As Long
			Dim peak = _inputPeak, minGain = _minGain
			For n = offset To offset + got - 1
				Dim x = buffer(n)
				Dim a = Math.Abs(x)
				Dim req As Single = 1.0
				' Gain needed to bring this sample down to the ceiling: a = 1.4 gives 0.5.
				If a > Ceiling Then req = Ceiling / a : overCeilingHere += 1 : If a > peak Then peak = a
				' Entries not smaller than the new requirement leave the queue; the head holds the
				' minimum of the lookahead window.
				While _qCount > 0 AndAlso _qGain((_qHead + _qCount - 1) Mod _qGain.Length) >= req
					_qCount -= 1
				End While
				Dim pos = (_qHead + _qCount) Mod _qGain.Length
				_qIndex(pos) = _n : _qGain(pos) = req : _qCount += 1
				' One push per sample means at most one entry expires per sample.
				If _qIndex(_qHead) <= _n - _window Then
					_qHead = (_qHead + 1) Mod _qGain.Length : _qCount -= 1
				End If
				Dim floorGain = _qGain(_qHead)
				' A deeper minimum is taken at once; a minimum within the hold band renews the hold
				' time; after the hold time the gain is released exponentially towards 1.
				If floorGain < _held Then
					_held = floorGain : _holdLeft = _holdSamples
				ElseIf floorGain < 1.0 AndAlso floorGain < _held * HoldBandFactor Then
					_holdLeft = _holdSamples
				ElseIf _holdLeft > 0 Then
					_holdLeft -= 1
				Else
					' The remaining reduction shrinks by the factor each sample, which is the 300
					' ms time constant.
					_held = 1.0 - (1.0 - _held) * _releaseCoef
					If _held > 0.99999 Then _held = 1.0
					' The release never goes above what the current window requires.
					If _held > floorGain Then _held = floorGain
				End If
				' Sliding mean of the held gain over the window, applied to the delayed sample.
				_boxSum += _held - _box(_boxPos) : _box(_boxPos) = _held
				_boxPos += 1
				If _boxPos = _window Then
					' The sum is recomputed at each wrap, so rounding drift cannot build up.
					_boxPos = 0 : Dim s = 0.0
					For i = 0 To _window - 1 : s += _box(i) : Next
					_boxSum = s
				End If
				Dim gain = If(_boxSum >= _window, 1.0F, CSng(_boxSum / _window))
				' The sample is one window old. The mean reaches the full reduction when the peak
				' leaves the delay.
				Dim d = _delay(_delayPos) : _delay(_delayPos) = x
				_delayPos += 1 : If _delayPos = _window Then _delayPos = 0
				buffer(n) = If(gain = 1.0F, d, d * gain)
				' 0.891 is -1 dB.
				If gain < 0.891F Then reducedHere += 1
				If gain < minGain Then minGain = gain
				_n += 1
			Next
			_samples += got : _overCeiling += overCeilingHere : _reducedSamples += reducedHere
			_inputPeak = peak : _minGain = minGain
			Return got
		End Function

		Friend Function Diagnostics() As String
			Dim total = Math.Max(1L, _samples)
			Dim peakDb = If(_inputPeak > 0, 20 * Math.Log10(CDbl(_inputPeak)), -120.0)
			' The gain is clamped so the logarithm stays finite.
			Dim gainDb = 20 * Math.Log10(CDbl(Math.Max(0.000001F, _minGain)))
			Return $"mix AGC: input above the ceiling {Ceiling:0.00} " &
				   $"in {100.0 * _overCeiling / total:0.00} % of the samples, " &
				   $"input peak {_inputPeak:0.000} ({peakDb:+0.0;-0.0} dBFS), " &
				   $"more than 1 dB down {100.0 * _reducedSamples / total:0.0} % of the time, " &
				   $"deepest {gainDb:0.0} dB"
		End Function
	End Class

	''' <summary>Last line of defence of the output chain: samples beyond <see cref="Knee"/> are bent
	''' softly towards full scale with a tanh curve instead of being clipped; below the knee the signal
	''' passes untouched.</summary>
	Friend NotInheritable Class SoftLimitProvider
		Implements ISampleProvider
		Friend Const Knee As Single = 0.8F
		Private ReadOnly _source As ISampleProvider
		Public Sub New(source As ISampleProvider)
			_source = source
		End Sub
		Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
			Get
				Return _source.WaveFormat
			End Get
		End Property
		Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
			Dim got = _source.Read(buffer, offset, count)
			For i = offset To offset + got - 1
				Dim s = buffer(i)
				If s > Knee Then
					' The curve meets the knee with slope 1 and stays below full scale: s = 1.0
					' gives 0.8 + 0.2 × tanh(1) ≈ 0.952.
					buffer(i) = Knee + (1.0F - Knee) * CSng(Math.Tanh((s - Knee) / (1.0F - Knee)))
				ElseIf s < -Knee Then
					buffer(i) = -Knee - (1.0F - Knee) * CSng(Math.Tanh((-s - Knee) / (1.0F - Knee)))
				End If
			Next
			Return got
		End Function
	End Class

	''' <summary>Link between the mix and the render thread of the device: records late device pulls
	''' and the thread priority result, and reports them for the commissioning protocol.</summary>
	Private Partial NotInheritable Class DeviceFeed
		Implements ISampleProvider

		Private ReadOnly _source As ISampleProvider
		Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
		Private ReadOnly _lock As New Object
		Private _lastReadTicks As Long = -1
		Private _priorityTried As Boolean
		Private _priorityText As String
		Private _lateCount As Integer
		Private _longestGapMs, _slowestMixMs As Double
		Private ReadOnly _bufferMs As Integer

		<DllImport("avrt.dll", EntryPoint:="AvSetMmThreadCharacteristics", CharSet:=CharSet.Unicode, SetLastError:=True)>
		Private Shared Function AvSetMmThreadCharacteristics(taskName As String, ByRef taskIndex As UInteger) As IntPtr
		End Function

		Public Sub New(source As ISampleProvider, bufferMs As Integer)
			_source = source
			_bufferMs = bufferMs
		End Sub

		Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
			Get
				Return _source.WaveFormat
			End Get
		End Property

		''' <summary>The first pull after a reopening starts fresh: no gap is measured against the
		''' previous player, and the thread priority is set again.</summary>
		Friend Sub ResetThread()
			SyncLock _lock
				_lastReadTicks = -1L
			End SyncLock
			_priorityTried = False
		End Sub

		''' <summary>Reports the thread priority result and the late device pulls since the last report,
		''' for the commissioning protocol — Nothing if there is nothing to report.</summary>
		Public Function TakeReport() As String
			SyncLock _lock
				Dim parts As New List(Of String)
				If _priorityText IsNot Nothing Then parts.Add(_priorityText) : _priorityText = Nothing
				If _lateCount > 0 Then
					parts.Add($"AUDIO LATE — DEVICE WAITED {_lateCount}× OVER {_bufferMs} MS, " &
							  $"LONGEST {_longestGapMs:0} MS, SLOWEST MIX {_slowestMixMs:0.0} MS")
				End If
				' Counters restart at each report, so every report covers only the time since the
				' previous one.
				_lateCount = 0 : _longestGapMs = 0 : _slowestMixMs = 0
				Return If(parts.Count = 0, Nothing, String.Join(" · ", parts))
			End SyncLock
		End Function

	End Class

End Class
End Namespace
