Imports System.Threading
Imports NAudio.Wave

Namespace CW1
''' <summary>
''' The members of the own keyer that the QSO audio router calls: one keyed message at a time,
''' on the PC sidetone (a WinKeyer-style send buffer keyed by the software keyer) or written to the
''' Box's WinKeyer, with the T/R hang before it and an abort that keeps the words keyed in full.
''' While a message goes out, the call in it can still be edited (<see cref="UpdateLiveCall"/>):
''' the characters not yet keyed are rewritten with the WinKeyer pointer commands.
''' </summary>
Partial Public Class ClassQsoOwnTxKeyer

    Public Event DiagnosticMessage(message As Object)

    Private ReadOnly _routerSync As New Object()
    ''' <summary>PC sink: the text waits here until the software keyer locks it.</summary>
    Private ReadOnly _buffer As New ClassWinkeySendBuffer()
    Private ReadOnly _softKeyer As ClassSoftwareCwKeyer
    ''' <summary>PC sink: the tone the software keyer's segments sound on, and its output.</summary>
    Private _sidetone As ClassListenSidetoneGenerator
    Private _output As IWavePlayer
    ''' <summary>PC sink: the characters of the message whose keying is done.</summary>
    Private ReadOnly _keyed As New Text.StringBuilder()
    Private _keyerBusySeen As Boolean
    Private _txFailure As Exception
    Private _inTx As Boolean
    Private _aborted As Integer
    Private _boxKeyingUntilTicks As Long
    Private _boxStartTicks As Long
    Private _boxSession As Boolean
    Private _wpm As Integer = 20
    Private _toneHz As Double = 600.0
    ' The message going out: its text as the keyer holds it (one character a buffer place), where
    ' the call stands in it, the call now, and the places the call takes (nulls left by a shorter
    ' call included).
    Private _liveActive As Boolean
    Private _liveText As String = ""
    Private _liveCallStart As Integer = -1
    Private _liveCall As String = ""
    Private _liveCallSlots As Integer

    Public Sub New()
        _softKeyer = New ClassSoftwareCwKeyer(_buffer) With {
            .OnSegment = AddressOf SoftKeyer_Segment,
            .OnCharacterDone = AddressOf SoftKeyer_CharacterDone,
            .OnBusyChanged = AddressOf SoftKeyer_BusyChanged}
        _softKeyer.SetSerialEcho(False)
    End Sub

    ''' <summary>Where the message sounds: the PC sidetone or the Box.</summary>
    Public Property Sink As QsoAudioSink = QsoAudioSink.Pc

    ''' <summary>The own speed; a change applies at once, also to the message going out.</summary>
    Public Property Wpm As Integer
        Get
            Return _wpm
        End Get
        Set(value As Integer)
            Dim previous = Math.Max(5, _wpm)
            _wpm = value
            _softKeyer.HostWpm = Math.Max(5, value)
            SyncLock _routerSync
                If Not _liveActive OrElse Sink <> QsoAudioSink.Box OrElse BoxSendCommand Is Nothing Then Return
                ' The Box's time estimate goes on from the part keyed so far, at the new speed.
                Dim now = TickCount64
                Dim keyedPart = _liveText.Substring(0, BoxKeyedCount(_liveText, previous, now - _boxStartTicks))
                _boxStartTicks = ReanchoredStartTicks(now, keyedPart, Math.Max(5, value))
                Interlocked.Exchange(_boxKeyingUntilTicks, _boxStartTicks + BoxDurationMs(_liveText, Math.Max(5, value)))
            End SyncLock
            Dim unused = BoxSendCommand.Invoke("WINKEY:BYTES:02" & Math.Max(5, Math.Min(99, value)).ToString("X2"))
        End Set
    End Property

    ''' <summary>The own tone; a change reaches the running sidetone.</summary>
    Public Property ToneHz As Double
        Get
            Return _toneHz
        End Get
        Set(value As Double)
            _toneHz = value
            Dim tone = _sidetone
            If tone IsNot Nothing Then tone.Frequency = value
        End Set
    End Property

    ''' <summary>The T/R hang before a message, in ms; it ends early once another message is stacked.</summary>
    Public Property TurnaroundMsOverride As Integer = 0
    ''' <summary>Writes one command to the Box (Box sink only).</summary>
    Public Property BoxSendCommand As Func(Of String, Task)
    ''' <summary>Makes the PC sidetone's output; Nothing takes the PC audio output.</summary>
    Public Property PcOutputFactory As Func(Of IWavePlayer)
    ''' <summary>The words the last aborted message had keyed in full.</summary>
    Public ReadOnly Property LastAbortKeyedWords As String = ""

    ''' <summary>Starts the keyer for a session: the PC sidetone opens; on the Box the rig's key and PTT
    ''' outputs are gated off and the session counts as a Box session.</summary>
    Public Async Function StartAsync() As Task
        If Sink = QsoAudioSink.Box AndAlso BoxSendCommand IsNot Nothing Then
            SyncLock _routerSync
                If Not _boxSession Then Interlocked.Increment(_boxSessions)
                _boxSession = True
            End SyncLock
            Await BoxSendCommand.Invoke("KEYOUT:OFF")
            Await BoxSendCommand.Invoke("PTT:OFF")
        Else
            _softKeyer.Start()
            EnsureOutput()
        End If
    End Function

    ''' <summary>Ends the session: what is keyed stops, the sidetone closes, the Box session ends.</summary>
    Public Function StopAsync() As Task
        Abort()
        _softKeyer.Stop()
        SyncLock _routerSync
            RetireOutput()
            If _boxSession Then Interlocked.Decrement(_boxSessions)
            _boxSession = False
        End SyncLock
        Return Task.CompletedTask
    End Function

    ''' <summary>True while the Box keys a message, or did so within the last ms.</summary>
    Public Function BoxKeyingWithin(ms As Integer) As Boolean
        Return TickCount64 <= Interlocked.Read(_boxKeyingUntilTicks) + ms
    End Function

    ''' <summary>
    ''' Keys text after the T/R hang, which runs while turnaroundGate allows it (Nothing: always);
    ''' True when the message went out whole, False when aborted. A sidetone output that stopped
    ''' during the message fails it with an InvalidOperationException. callToken is the call the
    ''' message carries, which <see cref="UpdateLiveCall"/> may still edit.
    ''' </summary>
    Public Async Function PlayMessageAsync(text As String, callToken As String, turnaroundGate As Func(Of Boolean)) As Task(Of Boolean)
        Dim generation = Volatile.Read(_aborted)
        Dim message = If(text, "").Trim().ToUpperInvariant()
        _LastAbortKeyedWords = ""
        If message.Length = 0 Then Return True
        Dim onBox = Sink = QsoAudioSink.Box AndAlso BoxSendCommand IsNot Nothing
        SyncLock _routerSync
            _txFailure = Nothing
            _inTx = True
        End SyncLock
        Try
            ' A stopped or paused sidetone is replaced before the message.
            If Not onBox Then EnsureOutput()
            If TurnaroundMsOverride > 0 Then
                Dim hang = Stopwatch.StartNew()
                While hang.ElapsedMilliseconds < TurnaroundMsOverride AndAlso generation = Volatile.Read(_aborted) AndAlso
                      _txFailure Is Nothing AndAlso (turnaroundGate Is Nothing OrElse turnaroundGate())
                    Await Task.Delay(CInt(Math.Max(1, Math.Min(10, TurnaroundMsOverride - hang.ElapsedMilliseconds))))
                End While
            End If
            If onBox Then Return Await PlayOnBoxAsync(message, callToken, generation)
            Return Await PlayOnPcAsync(message, callToken, generation)
        Finally
            SyncLock _routerSync
                _inTx = False
                _liveActive = False
            End SyncLock
        End Try
    End Function

    Private Async Function PlayOnPcAsync(message As String, callToken As String, generation As Integer) As Task(Of Boolean)
        ThrowIfOutputFailed()
        If generation <> Volatile.Read(_aborted) Then Return False
        _softKeyer.Start()
        Dim places As New Text.StringBuilder()
        SyncLock _routerSync
            _buffer.Clear()
            _keyed.Clear()
            _keyerBusySeen = False
            _softKeyer.HostWpm = Math.Max(5, Wpm)
            For Each token In TokenizeWinkeySymbols(message, Wpm)
                Select Case token.Kind
                    Case WkTokenKind.Character
                        _buffer.AppendCharacter(token.Ch)
                        places.Append(token.Ch)
                    Case WkTokenKind.ProsignJoin
                        _buffer.AppendCharacter(ChrW(1))
                        places.Append(ChrW(1))
                End Select
            Next
            BeginLive(places.ToString(), callToken)
        End SyncLock
        _softKeyer.SignalWork()
        Do
            If generation <> Volatile.Read(_aborted) Then
                SyncLock _routerSync
                    _LastAbortKeyedWords = CompleteWords(_keyed.ToString(), False)
                End SyncLock
                Return False
            End If
            ThrowIfOutputFailed()
            SyncLock _routerSync
                If _keyerBusySeen AndAlso Not _softKeyer.IsBusy AndAlso Not _buffer.HasPending Then
                    _liveActive = False
                    Return True
                End If
            End SyncLock
            Await Task.Delay(5)
        Loop
    End Function

    ''' <summary>The Box keys the message on its WinKeyer: the speed first, then the text, then the
    ''' pattern mark that the live edits after it refer to. Its end is estimated from the speed.</summary>
    Private Async Function PlayOnBoxAsync(message As String, callToken As String, generation As Integer) As Task(Of Boolean)
        If generation <> Volatile.Read(_aborted) Then Return False
        Dim speed = Math.Max(5, Math.Min(99, Wpm))
        Await BoxSendCommand.Invoke("WINKEY:BYTES:02" & speed.ToString("X2"))
        ' An abort while the Box took the speed keeps the text from going out.
        If generation <> Volatile.Read(_aborted) Then Return False
        Dim bytes = WinkeyBytes(message)
        Dim hex = String.Concat(bytes.Select(Function(c) AscW(c).ToString("X2")))
        SyncLock _routerSync
            _boxStartTicks = TickCount64
            Interlocked.Exchange(_boxKeyingUntilTicks, _boxStartTicks + BoxDurationMs(bytes, speed))
            BeginLive(bytes, callToken)
        End SyncLock
        Await BoxSendCommand.Invoke("WINKEY:BYTES:" & hex)
        Await BoxSendCommand.Invoke("KEY:CWPATTERN:" & hex)
        While TickCount64 < Interlocked.Read(_boxKeyingUntilTicks) AndAlso generation = Volatile.Read(_aborted)
            Await Task.Delay(10)
        End While
        If generation = Volatile.Read(_aborted) Then Return True
        Interlocked.Exchange(_boxKeyingUntilTicks, 0L)
        ' The words whose time had passed when the abort came count as keyed.
        Dim keyedMs = TickCount64 - _boxStartTicks
        SyncLock _routerSync
            Dim keyedPart = _liveText.Substring(0, BoxKeyedCount(_liveText, Math.Max(5, Wpm), keyedMs))
            _LastAbortKeyedWords = CompleteWords(keyedPart.Replace(ChrW(&H1B), ""), False)
        End SyncLock
        Return False
    End Function

    ''' <summary>The message as WinKeyer bytes: a prosign's letters joined by the merge command 0x1B.</summary>
    Private Shared Function WinkeyBytes(message As String) As String
        Dim bytes As New Text.StringBuilder()
        For Each token In TokenizeWinkeySymbols(message, 20)
            If token.Kind = WkTokenKind.Character Then
                bytes.Append(token.Ch)
            ElseIf token.Kind = WkTokenKind.ProsignJoin AndAlso bytes.Length > 0 Then
                bytes.Insert(bytes.Length - 1, ChrW(&H1B))
            End If
        Next
        Return bytes.ToString()
    End Function

    Private Shared Function BoxDurationMs(places As String, wpm As Integer) As Integer
        Return ClassMorsePlayer.EstimateBoxPlaybackDurationMs(places.Replace(ChrW(&H1B), "").Replace(ChrW(0), ""), wpm)
    End Function

    ''' <summary>How many places of the text the Box has begun to key after elapsedMs.</summary>
    Private Shared Function BoxKeyedCount(places As String, wpm As Integer, elapsedMs As Long) As Integer
        Dim count = 0
        For i = 0 To places.Length - 1
            Dim startMs = BoxDurationMs(places.Substring(0, i + 1), wpm) - BoxDurationMs(places(i).ToString(), wpm)
            If startMs > elapsedMs Then Exit For
            count = i + 1
        Next
        Return count
    End Function

    ''' <summary>The start of a message re-anchored after a speed change: now less the length of the
    ''' part already keyed, at the new speed.</summary>
    Public Shared Function ReanchoredStartTicks(nowTicks As Long, keyedText As String, wpm As Integer) As Long
        Return nowTicks - ClassMorsePlayer.EstimateBoxPlaybackDurationMs(If(keyedText, ""), Math.Max(5, wpm))
    End Function

    Private Sub BeginLive(places As String, callToken As String)
        Dim callText = If(callToken, "").Trim().ToUpperInvariant()
        _liveText = places
        _liveCall = callText
        _liveCallSlots = callText.Length
        _liveCallStart = If(callText.Length = 0, -1, places.IndexOf(callText, StringComparison.Ordinal))
        _liveActive = True
    End Sub

    ''' <summary>
    ''' Puts a new call in place of the one the message going out carries, as far as its characters
    ''' are not keyed yet: a shorter call that begins like it blanks the rest with nulls, any other
    ''' goes in from its first different character on (the rest of the message after it). False when
    ''' no message with a call goes out, the call is empty, or the change reaches a keyed character.
    ''' </summary>
    Public Function UpdateLiveCall(callsign As String) As Boolean
        Dim newCall = If(callsign, "").Trim().ToUpperInvariant()
        Dim command As String
        SyncLock _routerSync
            If Not _liveActive OrElse _liveCallStart < 0 OrElse newCall.Length = 0 Then Return False
            If newCall = _liveCall Then Return True
            Dim onBox = Sink = QsoAudioSink.Box AndAlso BoxSendCommand IsNot Nothing
            Dim keyedPlaces = If(onBox, BoxKeyedCount(_liveText, Math.Max(5, Wpm), TickCount64 - _boxStartTicks), _buffer.LockedCount)
            Dim common = 0
            While common < Math.Min(newCall.Length, _liveCall.Length) AndAlso newCall(common) = _liveCall(common)
                common += 1
            End While
            If _liveCallStart + common < keyedPlaces Then Return False
            Dim edit As New List(Of Integer)
            Dim afterCall = _liveText.Substring(_liveCallStart + _liveCallSlots)
            If common = newCall.Length Then
                ' A shorter call: the places after it go blank (WinKeyer 0x16 0x01 overwrite, 0x16 0x03 nulls).
                edit.AddRange({&H16, 1, _liveCallStart + common + 1, &H16, 3, _liveCall.Length - common})
                _liveText = _liveText.Substring(0, _liveCallStart + common) &
                    New String(ChrW(0), _liveCallSlots - common) & afterCall
            Else
                ' The rest goes in anew from the first different place (0x16 0x02: append from there).
                Dim tail = newCall.Substring(common) & afterCall
                edit.AddRange({&H16, 2, _liveCallStart + common + 1})
                edit.AddRange(tail.Select(Function(c) AscW(c)))
                _liveText = _liveText.Substring(0, _liveCallStart) & newCall & afterCall
                _liveCallSlots = newCall.Length
            End If
            _liveCall = newCall
            If onBox Then
                Interlocked.Exchange(_boxKeyingUntilTicks, _boxStartTicks + BoxDurationMs(_liveText, Math.Max(5, Wpm)))
                command = "WINKEY:BYTES:" & String.Concat(edit.Select(Function(b) b.ToString("X2")))
            Else
                ApplyWinkeyEdit(edit)
                command = Nothing
            End If
        End SyncLock
        If command Is Nothing Then
            _softKeyer.SignalWork()
        Else
            Dim unused = BoxSendCommand.Invoke(command)
        End If
        Return True
    End Function

    ''' <summary>PC sink: the WinKeyer edit bytes applied to the send buffer as the Box's WinKeyer
    ''' applies them.</summary>
    Private Sub ApplyWinkeyEdit(bytes As List(Of Integer))
        Dim p = 0
        While p < bytes.Count
            If bytes(p) = &H16 AndAlso p + 2 < bytes.Count Then
                ClassWinkeyHostParser.ApplyPointerCommand(_buffer, bytes(p + 1), bytes(p + 2))
                p += 3
            Else
                _buffer.AppendCharacter(ChrW(bytes(p)))
                p += 1
            End If
        End While
    End Sub

    ''' <summary>Ends what is keyed now; the PC sidetone's output is retired (the next message opens
    ''' a new one).</summary>
    Public Sub Abort()
        Interlocked.Increment(_aborted)
        _softKeyer.Abort()
        SyncLock _routerSync
            _buffer.Clear()
            _liveActive = False
            RetireOutput()
        End SyncLock
        If Sink = QsoAudioSink.Box AndAlso BoxSendCommand IsNot Nothing AndAlso BoxKeyingWithin(0) Then
            Interlocked.Exchange(_boxKeyingUntilTicks, 0L)
            Dim unused = BoxSendCommand.Invoke("STOP:ALL")
        End If
    End Sub

#Region "PC sidetone"

    ''' <summary>Opens the sidetone output unless one plays; a stopped or paused one is replaced.</summary>
    Private Sub EnsureOutput()
        SyncLock _routerSync
            If _output IsNot Nothing AndAlso _output.PlaybackState = PlaybackState.Playing Then Return
            RetireOutput()
            Dim tone As New ClassListenSidetoneGenerator() With {
                .Frequency = ToneHz, .FaithfulTiming = True, .PrebufferMs = 0}
            _sidetone = tone
            Try
                Dim output = If(PcOutputFactory IsNot Nothing, PcOutputFactory.Invoke(), ClassMorsePlayer.CreateDeviceOutput())
                AddHandler output.PlaybackStopped, AddressOf Output_PlaybackStopped
                _output = output
                output.Init(New SidetoneWaveProvider(tone))
                output.Play()
            Catch ex As Exception
                ' Without a sound device the message is still timed and keyed, unheard.
                RaiseEvent DiagnosticMessage("SIDETONE OUTPUT FAILED: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Private Sub RetireOutput()
        Dim output = _output
        _output = Nothing
        If output Is Nothing Then Return
        RemoveHandler output.PlaybackStopped, AddressOf Output_PlaybackStopped
        Try
            output.Dispose()
        Catch ex As Exception
            RaiseEvent DiagnosticMessage("SIDETONE OUTPUT CLOSE FAILED: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The device stopped the sidetone: noted at once; a message being sent fails.</summary>
    Private Sub Output_PlaybackStopped(sender As Object, e As StoppedEventArgs)
        If sender IsNot _output Then Return
        RaiseEvent DiagnosticMessage("SIDETONE OUTPUT STOPPED" & If(e?.Exception Is Nothing, "", ": " & e.Exception.Message))
        SyncLock _routerSync
            If Not _inTx Then Return
            _txFailure = New InvalidOperationException("The sidetone output stopped while the message was sent.", e?.Exception)
            ' The rest of the failed message is not keyed later.
            _buffer.Clear()
        End SyncLock
        _softKeyer.Abort()
    End Sub

    Private Sub ThrowIfOutputFailed()
        Dim failure = _txFailure
        If failure IsNot Nothing Then Throw failure
    End Sub

    Private Sub SoftKeyer_Segment(keyDown As Boolean, durationMs As Double)
        _sidetone?.EnqueueSegment(keyDown, durationMs)
    End Sub

    Private Sub SoftKeyer_CharacterDone(c As Char)
        SyncLock _routerSync
            _keyed.Append(c)
        End SyncLock
    End Sub

    Private Sub SoftKeyer_BusyChanged(busy As Boolean)
        If busy Then Volatile.Write(_keyerBusySeen, True)
    End Sub

    ''' <summary>The sidetone generator as 16-bit mono samples; silence while nothing is keyed.</summary>
    Private NotInheritable Class SidetoneWaveProvider
        Implements IWaveProvider
        Private ReadOnly _tone As ClassListenSidetoneGenerator
        Private _frame As Byte() = Array.Empty(Of Byte)()

        Public Sub New(tone As ClassListenSidetoneGenerator)
            _tone = tone
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat = New WaveFormat(ClassListenSidetoneGenerator.OutputSampleRate, 16, 1) Implements IWaveProvider.WaveFormat

        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Dim samples = count \ 2
            If _frame.Length < samples * 2 Then _frame = New Byte(samples * 2 - 1) {}
            Dim written = _tone.ReadFrame(_frame, samples)
            System.Buffer.BlockCopy(_frame, 0, buffer, offset, written)
            Return written
        End Function
    End Class

#End Region

End Class
End Namespace
