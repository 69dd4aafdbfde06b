Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CW1
' The TX Decoder at run time: the Box session on its serial port, the keying lines it reports
' (TX:seq type µs, type 0 a mark and 1 the pause after it) in LocalTimingList, the decode tick,
' the timed-run bookkeeping and the Box's replies.
Partial Public Class FormDecoding

    Public Event TextDecoded As TextDecodedEventHandler
    Public Event SignalDetected As SignalDetectedEventHandler
    Public Event KeyPeriodReceived As KeyPeriodReceivedEventHandler
    Public Event BoxDiagnosticReceived As BoxDiagnosticReceivedEventHandler
    Public Event BoxConnectionStatusChanged As BoxConnectionStatusChangedEventHandler
    Public Event KeyerWpmReported As KeyerWpmReportedEventHandler

    Private Shared ReadOnly TxLinePattern As New Regex("^TX:\s*(\d+)\s+(\d+)\s+(\d+)")
    Private Shared ReadOnly WpmPattern As New Regex("\bWPM[= ](\d+)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly PaddlePattern As New Regex("\bPADDLE=(\d+)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly FreqPattern As New Regex("\bfreq=(\d+)Hz", RegexOptions.IgnoreCase)
    Private Shared ReadOnly SendWpmPattern As New Regex("^(?:SENDWPM:(\d+):|WINKEY:BYTES:)", RegexOptions.IgnoreCase)

    Private ReadOnly LocalTimingList As New List(Of ClassTiming)
    Private ReadOnly timingAnalyzer As New MorseTimingAnalyzer()
    Private ReadOnly decoder As MorseDecoder
    Private ReadOnly _localStopwatch As New Stopwatch()
    Private ReadOnly _lineBuffer As New StringBuilder()
    Private ReadOnly _decodedText As New StringBuilder()
    Private ReadOnly _boxReplyLock As New Object()
    Private LastDotLength As Long
    Private LastDashLength As Long
    Private _competitionRunning As Boolean
    Private _decodingStopped As Boolean
    Private _lastLineUtc As DateTime
    Private _decodedCount As Integer
    Private _sentTextWpm As Integer
    Private _lateWordSpace As Boolean
    Private _timelineForm As FormTimeline
    Private _metricsForm As FormMetrics

    Private _lastKnownKeyerShowLine As String
    Private _boxSessionClosed As Boolean
    Private _boxTimingFailure As Exception
    Private _boxSessionCancellation As New CancellationTokenSource()
    Private _boxSessionGeneration As Integer
    Private _boxWpmWaiter As TaskCompletionSource(Of Integer)
    Private _boxWpmTarget As Integer
    Private _rigOutputsGated As Boolean
    Private _autosaveDisabledForTraining As Boolean

    ''' <summary>The keyer speed the Box last reported, 0 before a report.</summary>
    Public ReadOnly Property LastKnownKeyerWpm As Integer
    ''' <summary>The paddle mode (PADDLE=n) the Box last reported, 0 before a report.</summary>
    Public ReadOnly Property LastKnownPaddleMode As Integer
    ''' <summary>The sidetone the Box last reported, 0 before a report.</summary>
    Public ReadOnly Property LastKnownSidetoneHz As Integer
    ''' <summary>Set while a chat plays received audio through the Box.</summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ReceivedAudioActive As Boolean

    Public Sub New()
        LocalTimingLock = New Object()
        decoder = New MorseDecoder(timingAnalyzer)
        _ShowStandaloneControls = True
        _WinkeyProxyAllowed = True
        InitializeComponent()
    End Sub

    ''' <summary>True while the Box's serial port is open.</summary>
    Public Overridable ReadOnly Property IsHardwareConnected As Boolean
        Get
            Return Not _boxSessionClosed AndAlso SerialPortLocal IsNot Nothing AndAlso SerialPortLocal.IsOpen
        End Get
    End Property

    ''' <summary>The text decoded so far, as the window shows it.</summary>
    Public ReadOnly Property CurrentDecodedText As String
        Get
            Return TxtDecodedText.Text
        End Get
    End Property

#Region "Box session"

    Private Sub FormDecoding_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        If Not String.IsNullOrEmpty(PassiveModeLabel) Then Text = PassiveModeLabel
        ApplyConfirmedKeyerTiming()
        If Not PassiveMode Then ConnectBox()
    End Sub

    Private Sub FormDecoding_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not AllowClose AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
            Return
        End If
        _boxSessionClosed = True
        _boxSessionCancellation.Cancel()
        Try
            If SerialPortLocal.IsOpen Then SerialPortLocal.Close()
        Catch ex As IO.IOException
        End Try
    End Sub

    ''' <summary>Opens the Box's configured serial port and asks for its keyer set-up.</summary>
    Private Sub ConnectBox()
        Dim port As String = ClassHardware.ConfiguredPortName()
        If port = "" OrElse ClassGeneralSettingsStore.DoNotUseRENREDEXBox Then
            ShowStatus("No Box port is set.")
            Return
        End If
        Try
            SerialPortLocal.PortName = port
            SerialPortLocal.Open()
        Catch ex As Exception
            ShowStatus($"The Box on {port} could not be opened: {ex.Message}")
            RaiseEvent BoxConnectionStatusChanged(False, ex.Message)
            Return
        End Try
        _boxSessionCancellation = New CancellationTokenSource()
        _boxSessionGeneration += 1
        _boxTimingFailure = Nothing
        Dim token = _boxSessionCancellation.Token
        Task.Factory.StartNew(Sub() ReadBox(SerialPortLocal, token), TaskCreationOptions.LongRunning)
        ShowStatus($"Box connected on {port}")
        RaiseEvent BoxConnectionStatusChanged(True, port)
        Dim unused = QueryKeyerStatusForPretrainAsync()
        unused = StartWinkeyProxyIfEnabledAsync()
    End Sub

    ' Mono raises no DataReceived, so a reader task of the session takes the Box's lines.
    Private Sub ReadBox(port As IO.Ports.SerialPort, token As CancellationToken)
        Dim buffer(1023) As Byte
        Try
            While Not token.IsCancellationRequested AndAlso port.IsOpen
                Try
                    Dim count As Integer = port.Read(buffer, 0, buffer.Length)
                    If count > 0 Then InjectRawData(Encoding.ASCII.GetString(buffer, 0, count))
                Catch ex As TimeoutException
                End Try
            End While
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is InvalidOperationException
        End Try
        If Not token.IsCancellationRequested Then
            ShowStatus("The Box connection was lost.")
            RaiseEvent BoxConnectionStatusChanged(False, "connection lost")
        End If
    End Sub

    ''' <summary>The writer of the running session: a reconnect does not redirect a pending command.</summary>
    Private Function CaptureDecoderCommandWriter() As Func(Of String, Task)
        Dim port = SerialPortLocal
        Return Function(command As String) Task.Run(
            Sub()
                Try
                    If port.IsOpen Then port.Write(command & vbCrLf)
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is TimeoutException
                    _boxTimingFailure = ex
                End Try
            End Sub)
    End Function

    ''' <summary>Text the Box keys at its own speed (SENDWPM:n:text) is decoded at that speed, a
    ''' WinKeyer host's (WINKEY:BYTES) at the speed the host set, else at the keyer's.</summary>
    Private Sub NoteSentWpmCommand(command As String)
        Dim m = SendWpmPattern.Match(If(command, ""))
        If Not m.Success OrElse (Not m.Groups(1).Success AndAlso _winkeyProxy Is Nothing) Then Return
        SyncLock LocalTimingLock
            _sentTextWpm = If(m.Groups(1).Success, CInt(m.Groups(1).Value), _winkeyProxy.HostWpm)
            ApplyConfirmedKeyerTiming()
        End SyncLock
    End Sub

    ''' <summary>Asks the Box for its sidetone; the reply sets LastKnownSidetoneHz.</summary>
    Public Async Function QuerySidetoneFreqAsync() As Task
        Try
            Await RequestBoxReplyAsync("SIDETONE:SHOW", "^<SIDETONE ").ConfigureAwait(False)
        Catch ex As TimeoutException
        End Try
    End Function

    ''' <summary>The speed keyed text is read at: a SENDWPM or WinKeyer host speed, else the
    ''' keyer's; a straight key is measured from its own keying. Callers hold LocalTimingLock.</summary>
    Private Sub ApplyConfirmedKeyerTiming()
        Dim wpm As Integer = If(_sentTextWpm > 0, _sentTextWpm, LastKnownKeyerWpm)
        If StraightKeyMode OrElse wpm <= 0 Then
            LastDotLength = 0
            LastDashLength = 0
        Else
            LastDotLength = 1200000 \ wpm
            LastDashLength = 3 * LastDotLength
        End If
        timingAnalyzer.LastDotLength = LastDotLength
        timingAnalyzer.LastDashLength = LastDashLength
    End Sub

#End Region

#Region "Keying lines"

    ''' <summary>Takes raw text from the Box (or a relay of its lines): keying lines go to the
    ''' timing list, replies update the keyer state and go out as diagnostics.</summary>
    Public Sub InjectRawData(data As String)
        If String.IsNullOrEmpty(data) Then Return
        Dim lines As New List(Of String)
        SyncLock _lineBuffer
            _lineBuffer.Append(data)
            Dim text As String = _lineBuffer.ToString()
            Dim lastBreak As Integer = text.LastIndexOf(vbLf, StringComparison.Ordinal)
            If lastBreak < 0 Then Return
            lines.AddRange(text.Substring(0, lastBreak).Split(New Char() {ChrW(10)}).Select(Function(l) l.Trim(ChrW(13), " "c)).Where(Function(l) l <> ""))
            _lineBuffer.Remove(0, lastBreak + 1)
        End SyncLock
        For Each line In lines
            Dim m = TxLinePattern.Match(line)
            If m.Success Then
                ReceiveTiming(Long.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture), CInt(m.Groups(2).Value),
                              Long.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture))
            Else
                ReceiveReply(line)
            End If
        Next
    End Sub

    Private Sub ReceiveTiming(sequence As Long, kind As Integer, microseconds As Long)
        If _decodingStopped Then Return
        ' A line comes when its period ends: after a pause line the key is down.
        RaiseEvent KeyPeriodReceived(kind = TimingType.Signal, microseconds)
        SyncLock LocalTimingLock
            _lastLineUtc = DateTime.UtcNow
            Dim stamp As TimeSpan = If(_competitionRunning, _localStopwatch.Elapsed, TimeSpan.Zero)
            Dim last = If(LocalTimingList.Count > 0, LocalTimingList(LocalTimingList.Count - 1), Nothing)
            If kind = TimingType.Pause AndAlso last IsNot Nothing AndAlso last.IsVirtual Then
                ' The silence decode closed this character already: the real pause takes its place,
                ' and a word gap that the silence did not reach yet is written on the next tick.
                last.TimingMicroSeconds = microseconds
                last.SequenceNumber = sequence
                last.TimeStamp = stamp
                last.IsVirtual = False
                If last.PauseType = PauseType.InterCharacter AndAlso LastDotLength > 0 AndAlso microseconds >= LastDotLength * 5 Then
                    last.PauseType = PauseType.InterWord
                    last.DecodedSign &= " "
                    _lateWordSpace = True
                End If
                Return
            End If
            LocalTimingList.Add(New ClassTiming With {.SequenceNumber = sequence, .TimingType = kind,
                                                      .TimingMicroSeconds = microseconds, .TimeStamp = stamp})
        End SyncLock
        If kind = TimingType.Signal Then RaiseEvent SignalDetected()
    End Sub

    Private Sub ReceiveReply(line As String)
        If line.StartsWith("<KEYER", StringComparison.OrdinalIgnoreCase) Then
            Dim wpm = WpmPattern.Match(line)
            Dim paddle = PaddlePattern.Match(line)
            If paddle.Success Then _LastKnownPaddleMode = CInt(paddle.Groups(1).Value)
            If wpm.Success Then
                _LastKnownKeyerWpm = CInt(wpm.Groups(1).Value)
                _lastKnownKeyerShowLine = line
                SyncLock LocalTimingLock
                    _sentTextWpm = 0
                    ApplyConfirmedKeyerTiming()
                End SyncLock
                SyncLock _boxReplyLock
                    If _boxWpmWaiter IsNot Nothing AndAlso _boxWpmTarget = LastKnownKeyerWpm Then _boxWpmWaiter.TrySetResult(LastKnownKeyerWpm)
                End SyncLock
                RaiseEvent KeyerWpmReported(LastKnownKeyerWpm)
            End If
        ElseIf line.StartsWith("<SIDETONE", StringComparison.OrdinalIgnoreCase) Then
            Dim freq = FreqPattern.Match(line)
            If freq.Success Then _LastKnownSidetoneHz = CInt(freq.Groups(1).Value)
        End If
        RaiseEvent BoxDiagnosticReceived(line)
    End Sub

    ''' <summary>A copy of the timing list (the entries themselves are shared).</summary>
    Public Function GetLocalTimingSnapshot() As List(Of ClassTiming)
        SyncLock LocalTimingLock
            Return LocalTimingList.ToList()
        End SyncLock
    End Function

    ''' <summary>Copies of the newest timings that together just cover the window, with the
    ''' keying time they cover (virtual pauses left out).</summary>
    Public Function SnapshotRecentTimings(window As TimeSpan) As (List(Of ClassTiming), TimeSpan)
        Dim copies As New List(Of ClassTiming)
        Dim coveredUs As Long = 0
        Dim windowUs As Long = window.Ticks \ 10
        SyncLock LocalTimingLock
            For i As Integer = LocalTimingList.Count - 1 To 0 Step -1
                If coveredUs >= windowUs Then Exit For
                Dim item = LocalTimingList(i)
                copies.Insert(0, item.Clone())
                If Not item.IsVirtual Then coveredUs += item.TimingMicroSeconds
            Next
        End SyncLock
        Return (copies, TimeSpan.FromTicks(coveredUs * 10))
    End Function

#End Region

#Region "Decoding"

    Private Sub TimerLocalTimingDetect_Tick(sender As Object, e As EventArgs) Handles TimerLocalTimingDetect.Tick
        If _decodingStopped Then Return
        Dim signs As New List(Of String)
        Dim means As List(Of Double) = Nothing
        SyncLock LocalTimingLock
            If _lateWordSpace Then signs.Add(" ")
            _lateWordSpace = False
            If LastDotLength <= 0 Then LearnDotDash()
            If LastDotLength > 0 Then
                means = New List(Of Double) From {LastDotLength, LastDotLength * 1.5, LastDotLength * 5.0}
                decoder.AssignDotDash(LocalTimingList, LocalTimingLock, LastDotLength, LastDashLength)
                decoder.AssignPauseTypes(LocalTimingList, LocalTimingLock, means, LastDotLength, LastDashLength)
                signs.AddRange(decoder.DecodePauseCharacters(LocalTimingList, LocalTimingLock, AddressOf DecodeElements))
                If _lastLineUtc <> Nothing Then
                    signs.AddRange(decoder.DecodeTrailingSignalsOnSilence(LocalTimingList, LocalTimingLock, _lastLineUtc, Nothing, means,
                                                                          AddressOf DecodeElements, 500000, 1.5, 5, 2.2, True))
                End If
            End If
        End SyncLock
        For Each sign In signs
            AppendDecoded(sign)
        Next
        LabelLocalCount.Text = $"Items: {LocalTimingList.Count}"
        If _timelineForm IsNot Nothing AndAlso Not _timelineForm.IsDisposed AndAlso _timelineForm.Visible Then _timelineForm.TimelinePictureBox.Invalidate()
    End Sub

    ''' <summary>A straight key (or a keyer that never reported) is read from its own marks.</summary>
    Private Sub LearnDotDash()
        Dim marks = LocalTimingList.Where(Function(t) t.TimingType = TimingType.Signal).
            Select(Function(t) t.TimingMicroSeconds).Reverse().Take(20).ToList()
        If marks.Count < 4 Then Return
        Dim clusters = timingAnalyzer.KMeans1D(marks, 2)
        If clusters(0).Item3 = 0 OrElse clusters(1).Item3 = 0 OrElse clusters(1).Item1 < clusters(0).Item1 * 2 Then Return
        LastDotLength = CLng(clusters(0).Item1)
        LastDashLength = CLng(clusters(1).Item1)
        timingAnalyzer.LastDotLength = LastDotLength
        timingAnalyzer.LastDashLength = LastDashLength
    End Sub

    Private Shared Function DecodeElements(elements As List(Of Integer)) As String
        Dim table As New MorseTable()
        For Each element In elements
            If element = EnumMorseElement.Dit Then table.RecordDit() Else table.RecordDah()
        Next
        Return table.RetrieveSymbol()
    End Function

    Private Sub AppendDecoded(sign As String)
        _decodedText.Append(sign)
        _decodedCount += sign.Trim().Length
        TxtDecodedText.Text = _decodedText.ToString()
        TxtDecodedText.SelectionStart = TxtDecodedText.TextLength
        TxtDecodedText.ScrollToCaret()
        LabelDecodedCount.Text = $"Decoded: {_decodedCount}"
        RaiseEvent TextDecoded(_decodedText.ToString(), sign)
    End Sub

    ''' <summary>Shows a text in the decoded-text box in place of the decoding.</summary>
    Public Sub ShowMessageInDecoder(text As String)
        _decodedText.Clear().Append(text)
        TxtDecodedText.Text = text
    End Sub

    ''' <summary>Loads a saved attempt: its timings (timeline and metrics) and its decoded text.</summary>
    Public Sub ShowAttempt(timings As List(Of ClassTiming), decoded As String)
        ClearData(True)
        SyncLock LocalTimingLock
            LocalTimingList.AddRange(timings.Select(Function(t) t.Clone()))
        End SyncLock
        ShowMessageInDecoder(decoded)
        _decodedCount = decoded.Replace(" ", "").Length
        LabelDecodedCount.Text = $"Decoded: {_decodedCount}"
        LabelLocalCount.Text = $"Items: {timings.Count}"
        If _timelineForm IsNot Nothing AndAlso Not _timelineForm.IsDisposed Then _timelineForm.TimelinePictureBox.Invalidate()
        If _metricsForm IsNot Nothing AndAlso Not _metricsForm.IsDisposed Then _metricsForm.ShowTimings(GetLocalTimingSnapshot())
    End Sub

    ''' <summary>Clears the timings and the text; resetTiming also forgets the speed learned from
    ''' the keying and goes back to the keyer's.</summary>
    Public Sub ClearData(resetTiming As Boolean)
        SyncLock LocalTimingLock
            LocalTimingList.Clear()
            If resetTiming Then
                _sentTextWpm = 0
                ApplyConfirmedKeyerTiming()
            End If
        End SyncLock
        _decodedCount = 0
        ShowMessageInDecoder("")
        LabelDecodedCount.Text = "Decoded: 0"
        LabelLocalCount.Text = "Items: 0"
    End Sub

    ''' <summary>Drops what the serial port and the line buffer hold unread.</summary>
    Public Sub FlushInputBuffers()
        SyncLock _lineBuffer
            _lineBuffer.Clear()
        End SyncLock
        Try
            If SerialPortLocal.IsOpen Then SerialPortLocal.DiscardInBuffer()
        Catch ex As IO.IOException
        End Try
    End Sub

    Public Sub StopDecoding()
        _decodingStopped = True
    End Sub

    Public Sub ResumeDecoding()
        _decodingStopped = False
    End Sub

#End Region

#Region "Timed runs"

    ''' <summary>Starts the run clock: timings received from now on carry their run time.</summary>
    Public Sub StartCompetitionTimer()
        _localStopwatch.Restart()
        _competitionRunning = True
    End Sub

    ''' <summary>Whether the character keyed at the run time limit is decided: closed by a
    ''' character gap, or continued after the limit.</summary>
    Public Function IsRunEndDecided(runTime As TimeSpan) As Boolean
        SyncLock LocalTimingLock
            Dim lastMark As Integer = LocalTimingList.FindLastIndex(Function(t) t.TimingType = TimingType.Signal AndAlso t.TimeStamp <= runTime)
            If lastMark < 0 Then Return True
            If lastMark = LocalTimingList.Count - 1 Then Return False
            Dim pause = LocalTimingList(lastMark + 1)
            Return pause.PauseType >= PauseType.InterCharacter OrElse pause.IsVirtual OrElse
                   (pause.PauseType = 1 AndAlso pause.TimeStamp > runTime)
        End SyncLock
    End Function

    ''' <summary>Ends a timed run at its limit: a character complete at the limit counts, one
    ''' still being keyed is dropped, and what was keyed after the limit is removed. With a
    ''' straight key, the silence closes the last character. Returns what was done.</summary>
    Public Function FinishRunAt(runTime As TimeSpan) As String
        _competitionRunning = False
        Dim summary As String
        SyncLock LocalTimingLock
            Dim lastMark As Integer = LocalTimingList.FindLastIndex(Function(t) t.TimingType = TimingType.Signal AndAlso t.TimeStamp <= runTime)
            If lastMark < 0 Then Return "No keying before the limit."
            Dim keepUpTo As Integer
            If lastMark + 1 < LocalTimingList.Count AndAlso
                    (LocalTimingList(lastMark + 1).PauseType >= PauseType.InterCharacter OrElse LocalTimingList(lastMark + 1).IsVirtual) Then
                keepUpTo = lastMark + 1
                summary = "The last character was complete at the limit"
            ElseIf StraightKeyMode AndAlso lastMark = LocalTimingList.Count - 1 Then
                Dim silenceUs As Long = Math.Max(20000L, CLng((DateTime.UtcNow - _lastLineUtc).TotalMilliseconds * 1000))
                LocalTimingList.Add(New ClassTiming With {.TimingType = TimingType.Pause, .PauseType = PauseType.InterCharacter,
                    .TimingMicroSeconds = silenceUs, .SequenceNumber = LocalTimingList(lastMark).SequenceNumber + 1, .TimeStamp = runTime})
                Return "The operator stopped: the silence closes the last character."
            Else
                keepUpTo = LocalTimingList.FindLastIndex(lastMark, Function(t) t.TimingType = TimingType.Pause AndAlso t.PauseType >= PauseType.InterCharacter)
                summary = "The last character was still being keyed at the limit"
            End If
            Dim removed = LocalTimingList.Skip(keepUpTo + 1).ToList()
            LocalTimingList.RemoveRange(keepUpTo + 1, removed.Count)
            Dim removedText = String.Concat(removed.Where(Function(t) t.TimingType = TimingType.Pause).Select(Function(t) t.DecodedSign)).Trim()
            If removedText = "" AndAlso removed.Any(Function(t) t.TimingType = TimingType.Signal) Then
                removedText = DecodeElements(removed.Where(Function(t) t.TimingType = TimingType.Signal).Select(Function(t) t.DotDash).ToList())
            End If
            If removed.Count > 0 Then summary &= $"; removed text '{removedText}'"
            _decodedText.Clear().Append(String.Concat(LocalTimingList.Where(Function(t) t.TimingType = TimingType.Pause).Select(Function(t) t.DecodedSign)))
        End SyncLock
        TxtDecodedText.Text = _decodedText.ToString()
        Return summary & "."
    End Function

#End Region

#Region "Windows and buttons"

    ''' <summary>The timeline: the last few seconds of keying as marks on a time axis.</summary>
    Public Sub OpenTimelineForm()
        If _timelineForm Is Nothing OrElse _timelineForm.IsDisposed Then
            _timelineForm = New FormTimeline()
            AddHandler _timelineForm.TimelinePictureBox.Paint, AddressOf Timeline_Paint
        End If
        _timelineForm.Show()
        _timelineForm.BringToFront()
    End Sub

    Private Sub Timeline_Paint(sender As Object, e As PaintEventArgs)
        Dim box = DirectCast(sender, PictureBox)
        e.Graphics.Clear(ClassRemoteControlV2Theme.PanelBase)
        Dim items = GetLocalTimingSnapshot()
        Dim scale As Single = box.ClientSize.Width / CSng(TimelineWindowMs * 1000)
        Dim x As Single = box.ClientSize.Width
        Dim barTop As Integer = box.ClientSize.Height \ 3
        Using mark As New SolidBrush(ClassRemoteControlV2Theme.TextPrimary)
            For i As Integer = items.Count - 1 To 0 Step -1
                Dim width As Single = items(i).TimingMicroSeconds * scale
                x -= width
                If items(i).TimingType = TimingType.Signal Then e.Graphics.FillRectangle(mark, x, barTop, Math.Max(1, width), barTop)
                If x < 0 Then Exit For
            Next
        End Using
    End Sub

    ''' <summary>The metrics window of the keying.</summary>
    Public Sub OpenFormMetrics()
        If _metricsForm Is Nothing OrElse _metricsForm.IsDisposed Then _metricsForm = New FormMetrics()
        _metricsForm.ShowTimings(GetLocalTimingSnapshot())
        _metricsForm.Show()
        _metricsForm.BringToFront()
    End Sub

    Private Sub BtnMetrics_Click(sender As Object, e As EventArgs) Handles BtnMetrics.Click
        OpenFormMetrics()
    End Sub

    Private Sub BtnTimeline_Click(sender As Object, e As EventArgs) Handles BtnTimeline.Click
        OpenTimelineForm()
    End Sub

    Private Sub BtnClearData_Click(sender As Object, e As EventArgs) Handles BtnClearData.Click
        ClearData(True)
    End Sub

    ''' <summary>The keying measured over the decoded text: dots, dashes and gaps.</summary>
    Private Sub BtnAnalysis_Click(sender As Object, e As EventArgs) Handles BtnAnalysis.Click
        Dim text As String = _decodedText.ToString()
        Dim marks As Integer = Regex.Matches(text, "<[^>]+>|\S").Count
        Dim result = ClassTxQuality.Measure(text, Enumerable.Range(0, marks), GetLocalTimingSnapshot())
        If Not result.TimingAvailable Then
            ShowStatus(If(result.TimingStatus, "No keying to measure yet."))
            Return
        End If
        MessageBox.Show(Me, String.Join(Environment.NewLine, result.Statistics.Where(Function(s) s.SampleCount > 0).Select(
            Function(s) $"{s.Name}: {s.MeanMicroseconds / 1000:F1} ms ± {s.MeanAbsoluteDeviationMicroseconds / 1000:F1} ms ({s.SampleCount})")),
            "Keying analysis")
    End Sub

    Private Sub ShowStatus(message As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf ShowStatus), message)
            Return
        End If
        LabelMessage.Text = message
    End Sub

#End Region

End Class
End Namespace
