Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' One rigctld link shared by several consumers (remote control, proxy, cluster QSY ...). The hub
''' queues their commands and sends one at a time, hands each reply to the consumer that asked,
''' keeps a cache of the VFO state, shows consumers a rigctld without --vfo while it adds the VFO
''' argument on the wire, and lets the rig maker's vendor extension answer the commands it claims.
''' </summary>
Public Class ClassRigctldCommandHub
    Implements IRigFrequencySource

    Public Event FrequencyChanged() Implements IRigFrequencySource.FrequencyChanged

    ''' <summary>Where the hub and the vendor extensions log to.</summary>
    Public Property Log As Action(Of String)

    Private Const Lf As String = ChrW(10)
    Private Const CommandTimeoutMs As Integer = 5000
    Private Const DumpCapsTimeoutMs As Integer = 10000
    Private Const SetGraceMs As Integer = 1500
    Private Const HubConsumer As String = "Hub"
    Private Const CapsHeader As String = "Caps dump for model:"
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private Shared ReadOnly EchoRegex As New Regex("^([a-z][a-z0-9]*(?:_[a-z0-9]+)+):")

    ''' <summary>rigctld's one-letter commands and the names their replies carry.</summary>
    Private Shared ReadOnly LongNames As New Dictionary(Of String, String) From {
        {"f", "get_freq"}, {"F", "set_freq"}, {"m", "get_mode"}, {"M", "set_mode"},
        {"v", "get_vfo"}, {"V", "set_vfo"}, {"t", "get_ptt"}, {"T", "set_ptt"},
        {"s", "get_split_vfo"}, {"S", "set_split_vfo"}, {"i", "get_split_freq"}, {"I", "set_split_freq"},
        {"x", "get_split_mode"}, {"X", "set_split_mode"}, {"j", "get_rit"}, {"J", "set_rit"},
        {"z", "get_xit"}, {"Z", "set_xit"}, {"l", "get_level"}, {"L", "set_level"},
        {"u", "get_func"}, {"U", "set_func"}, {"p", "get_parm"}, {"P", "set_parm"}, {"G", "vfo_op"}}

    ''' <summary>Commands that take a VFO argument when rigctld runs with --vfo.</summary>
    Private Shared ReadOnly VfoVerbs As String = "fFmMtTsSiIxXjJzZlLuUG"
    Private Shared ReadOnly KnownVfoNames As String() = {"VFOA", "VFOB", "VFOC", "Main", "Sub", "MainA", "MainB", "SubA", "SubB", "currVFO", "MEM", "VFO"}

    Private Class HubCommand
        Public Consumer As String
        Public Text As String
        Public Wire As String
        Public Internal As Boolean
        Public Ascii As Boolean
        Public TimeoutMs As Integer = CommandTimeoutMs
        Public ReadOnly Done As New TaskCompletionSource(Of Byte())(TaskCreationOptions.RunContinuationsAsynchronously)
    End Class

    Private ReadOnly _sync As New Object()
    Private ReadOnly _consumers As New Dictionary(Of String, Action(Of Byte(), String))
    Private ReadOnly _activeConsumers As New HashSet(Of String)
    Private ReadOnly _queue As New List(Of HubCommand)
    Private ReadOnly _inbound As New StringBuilder()
    Private _inFlight As HubCommand
    Private _inFlightSeq As Integer
    Private _backend As ClassRigctldBackend
    Private _transportReady As Boolean
    Private _initStarted As Boolean

    Private _vfoMode As Boolean
    Private _mainName As String = "VFOA"
    Private _subName As String = "VFOB"
    Private _vfoAHz As Long
    Private _vfoBHz As Long
    Private _vfoAMode As String
    Private _vfoBMode As String
    Private _splitState As Integer
    Private _ptt As Boolean
    Private ReadOnly _graceUntil As New Dictionary(Of String, DateTime)

    Private _targetable As String
    Private _maxRitHz As Integer
    Private _maxXitHz As Integer
    Private _vendor As IRigVendorExtension

    ' Late dump_caps absorber: 0 off, 1 waiting for the header, 2 inside the caps text,
    ' 3 inside a caps text that had begun before the timeout.
    Private _absorbState As Integer
    Private _absorbPending As String = ""

#Region "Consumers and transport"

    Public Sub RegisterConsumer(name As String, onReply As Action(Of Byte(), String))
        SyncLock _sync
            _consumers(name) = onReply
        End SyncLock
        StartInitializationIfReady()
        Pump()
    End Sub

    Public Sub SetConsumerActive(name As String, active As Boolean)
        SyncLock _sync
            If active Then _activeConsumers.Add(name) Else _activeConsumers.Remove(name)
        End SyncLock
    End Sub

    Public Sub AttachBackend(backend As ClassRigctldBackend)
        SyncLock _sync
            _backend = backend
        End SyncLock
    End Sub

    ''' <summary>The link to rigctld is open: chk_vfo and dump_caps go first, then the queue.</summary>
    Public Sub NotifyTransportReady()
        SyncLock _sync
            _transportReady = True
        End SyncLock
        StartInitializationIfReady()
        Pump()
    End Sub

    Private Sub StartInitializationIfReady()
        SyncLock _sync
            If _initStarted OrElse Not _transportReady OrElse (_consumers.Count = 0 AndAlso _activeConsumers.Count = 0) Then Return
            _initStarted = True
            _queue.Insert(0, New HubCommand With {.Consumer = HubConsumer, .Text = "\chk_vfo", .Wire = "\chk_vfo", .Internal = True})
            _queue.Insert(1, New HubCommand With {.Consumer = HubConsumer, .Text = "\dump_caps", .Wire = "\dump_caps", .Internal = True, .TimeoutMs = DumpCapsTimeoutMs})
        End SyncLock
    End Sub

    ''' <summary>Forgets the rig, the queue and the link; the consumers stay registered.</summary>
    Public Sub Reset()
        Dim dropped As List(Of HubCommand)
        SyncLock _sync
            dropped = New List(Of HubCommand)(_queue)
            If _inFlight IsNot Nothing Then dropped.Add(_inFlight)
            _queue.Clear()
            _inFlight = Nothing
            _inFlightSeq += 1
            _inbound.Clear()
            _backend = Nothing
            _transportReady = False
            _initStarted = False
            _vfoMode = False
            _mainName = "VFOA"
            _subName = "VFOB"
            _vfoAHz = 0 : _vfoBHz = 0
            _vfoAMode = Nothing : _vfoBMode = Nothing
            _splitState = 0
            _ptt = False
            _graceUntil.Clear()
            _targetable = Nothing
            _maxRitHz = 0 : _maxXitHz = 0
            _vendor = Nothing
            _absorbState = 0
            _absorbPending = ""
        End SyncLock
        For Each droppedCommand In dropped
            droppedCommand.Done.TrySetResult(Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Takes one or more command lines of a consumer. chk_vfo is answered at once with the plain
    ''' (non-VFO) facade; a command the vendor extension claims goes to it; the rest is queued.
    ''' </summary>
    Public Sub SendCommand(consumer As String, data As Byte())
        Dim text = Encoding.ASCII.GetString(data)
        For Each rawLine In text.Split({ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
            Dim line = rawLine.Trim()
            If line.Length = 0 Then Continue For
            If line.TrimStart("+"c) = "\chk_vfo" Then
                Deliver(consumer, Encoding.ASCII.GetBytes("0" & Lf), line)
                Continue For
            End If
            Dim verb = FirstToken(NormalizeCommandForHubSemantics(line))
            If verb.Length = 1 AndAlso Char.IsUpper(verb(0)) Then QueueSetCacheEffects(line)
            Dim vendor = _vendor
            If vendor IsNot Nothing Then
                Dim semantic = VendorClaimSemantic(line)
                If semantic IsNot Nothing AndAlso vendor.ClaimsHubCommand(semantic) Then
                    RunVendorCommand(vendor, consumer, line, semantic)
                    Continue For
                End If
            End If
            Enqueue(consumer, line)
        Next
        Pump()
    End Sub

    Private Sub Enqueue(consumer As String, line As String)
        SyncLock _sync
            _queue.Add(New HubCommand With {.Consumer = consumer, .Text = line})
        End SyncLock
    End Sub

    Private Sub RunVendorCommand(vendor As IRigVendorExtension, consumer As String, line As String, semantic As String)
        Task.Run(Async Function()
                     Dim reply As String = Nothing
                     Try
                         reply = Await vendor.HandleHubCommandAsync(semantic, line.StartsWith("+"), Me).ConfigureAwait(False)
                     Catch ex As Exception
                         LogVendorExtensionEvent(vendor.ExtensionKey, "EXT-CMD", $"{semantic} failed: {ex.Message}")
                     End Try
                     If reply Is Nothing Then
                         Enqueue(consumer, line)
                         Pump()
                     Else
                         Deliver(consumer, Encoding.ASCII.GetBytes(reply), line)
                     End If
                 End Function)
    End Sub

    ''' <summary>
    ''' A raw CAT command through rigctld (W cmd n). The reply bytes come back; a write waits for
    ''' rigctld's NUL. The command waits its turn in the queue like every other.
    ''' </summary>
    Public Function SendRigctldAsciiCommandAsync(owner As String, catCommand As String, expectsReply As Boolean,
                                                 maxReplyBytes As Integer, timeoutMs As Integer) As Task(Of Byte())
        Dim command As New HubCommand With {
            .Consumer = owner, .Text = catCommand, .Ascii = True, .TimeoutMs = timeoutMs,
            .Wire = "W " & catCommand & " " & If(expectsReply, maxReplyBytes, 0).ToString(CultureInfo.InvariantCulture)}
        SyncLock _sync
            _queue.Add(command)
        End SyncLock
        Pump()
        Return command.Done.Task
    End Function

    ''' <summary>Exchanges VFO A and B on the rig and in the cache.</summary>
    Public Sub SwapVfos(consumer As String)
        SyncLock _sync
            Dim hz = _vfoAHz : _vfoAHz = _vfoBHz : _vfoBHz = hz
            Dim mode = _vfoAMode : _vfoAMode = _vfoBMode : _vfoBMode = mode
            ArmGrace("FA", "FB", "MA", "MB")
        End SyncLock
        SyncLock _sync
            _queue.Add(New HubCommand With {.Consumer = consumer, .Text = "G XCHG"})
        End SyncLock
        RaiseEvent FrequencyChanged()
        Pump()
    End Sub

    Private Sub Pump()
        Dim command As HubCommand
        Dim seq As Integer
        Dim backend As ClassRigctldBackend
        SyncLock _sync
            If _inFlight IsNot Nothing OrElse Not _transportReady OrElse _backend Is Nothing OrElse _queue.Count = 0 Then Return
            command = _queue(0)
            _queue.RemoveAt(0)
            ' The VFO argument is added only now, once chk_vfo has told whether rigctld wants it.
            If command.Wire Is Nothing Then command.Wire = AdaptForWire(command.Text)
            _inFlight = command
            _inFlightSeq += 1
            seq = _inFlightSeq
            backend = _backend
        End SyncLock
        Task.Delay(command.TimeoutMs).ContinueWith(Sub(t) OnTimeout(seq))
        Try
            backend.Send(Encoding.ASCII.GetBytes(command.Wire & Lf))
        Catch ex As Exception
            Log?.Invoke("rigctld send failed: " & ex.Message)
            OnTimeout(seq)
        End Try
    End Sub

    Private Sub OnTimeout(seq As Integer)
        Dim command As HubCommand
        Dim partialReply As String
        SyncLock _sync
            If _inFlight Is Nothing OrElse seq <> _inFlightSeq Then Return
            command = _inFlight
            partialReply = _inbound.ToString()
            _inbound.Clear()
            _inFlight = Nothing
        End SyncLock
        ArmLateDumpCaps(command.Wire, partialReply)
        command.Done.TrySetResult(Latin1.GetBytes(partialReply))
        Pump()
    End Sub

    ''' <summary>Bytes from rigctld: they complete the command on the wire, or go to every consumer.</summary>
    Public Sub HandleInboundData(data As Byte())
        Dim rest = AbsorbLateDumpCaps(data)
        If rest.Length = 0 Then Return
        Dim completed As HubCommand = Nothing
        Dim reply As String = Nothing
        Dim unsolicited As Boolean
        SyncLock _sync
            unsolicited = _inFlight Is Nothing
            If Not unsolicited Then
                _inbound.Append(Latin1.GetString(rest))
                reply = TakeReply(_inFlight, _inbound)
                If reply IsNot Nothing Then
                    completed = _inFlight
                    _inFlight = Nothing
                    _inbound.Clear()
                End If
            End If
        End SyncLock
        If completed Is Nothing Then
            If unsolicited Then
                For Each consumer In _consumers.Keys.ToArray()
                    Deliver(consumer, rest, "")
                Next
            End If
            Return
        End If
        Dim replyBytes = Latin1.GetBytes(reply)
        If completed.Internal Then
            HandleInitializationReply(completed.Wire, reply)
        ElseIf Not completed.Ascii Then
            CachePollReply(completed.Wire, reply)
            Deliver(completed.Consumer, replyBytes, completed.Text)
        End If
        completed.Done.TrySetResult(replyBytes)
        Pump()
    End Sub

    Private Sub Deliver(consumer As String, data As Byte(), commandText As String)
        Dim callback As Action(Of Byte(), String) = Nothing
        SyncLock _sync
            If Not _consumers.TryGetValue(consumer, callback) Then Return
        End SyncLock
        Try
            callback(data, commandText)
        Catch ex As Exception
            Log?.Invoke($"rigctld consumer {consumer} failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>The complete reply of the command at the front of the buffer, or Nothing while it is incomplete.</summary>
    Private Shared Function TakeReply(command As HubCommand, buffer As StringBuilder) As String
        Dim text = buffer.ToString()
        If command.Ascii Then
            Dim ending = text.IndexOfAny({ChrW(0), ChrW(10)})
            Return If(ending < 0, Nothing, text.Substring(0, ending))
        End If
        If command.Wire.StartsWith("+") Then
            ' A reply that names another command is a late reply of an earlier one and is dropped.
            Dim expected = ExpectedReplyName(command.Wire)
            Do
                Dim name As String = ""
                Dim length = LeadingReplyLength(text, name)
                If length = 0 Then
                    buffer.Clear().Append(text)
                    Return Nothing
                End If
                If expected = "" OrElse name = "" OrElse name = expected Then Return text.Substring(0, length)
                text = text.Substring(length)
            Loop
        End If
        Dim lines = text.Split(ChrW(10))
        Dim verb = FirstToken(NormalizeCommandForHubSemantics(command.Wire))
        Dim untilReport = If(verb.StartsWith("\"), verb <> "\chk_vfo" AndAlso Not verb.StartsWith("\get_"),
                             verb.Length = 1 AndAlso Char.IsUpper(verb(0)))
        Dim wanted = If(untilReport, Integer.MaxValue, GetExpectedGetResponseLineCount(command.Wire))
        Dim replyLength = 0
        For i = 0 To lines.Length - 2
            replyLength += lines(i).Length + 1
            If lines(i).StartsWith("RPRT") OrElse i + 1 >= wanted Then Return text.Substring(0, replyLength)
        Next
        Return Nothing
    End Function

#End Region

#Region "Initialization and caps"

    Private Sub HandleInitializationReply(wire As String, reply As String)
        If wire = "\chk_vfo" Then
            Dim vfo As Boolean
            If TryParseChkVfoResponse(reply, vfo) Then
                SyncLock _sync
                    _vfoMode = vfo
                End SyncLock
            End If
        Else
            ParseDumpCaps(reply)
        End If
    End Sub

    Private Sub ParseDumpCaps(text As String)
        Dim info As New ClassDumpCapsInfo()
        Dim targetable As String = Nothing
        Dim maxRit = 0, maxXit = 0
        Dim mainName = "VFOA", subName = "VFOB"
        For Each line In text.Split(ChrW(10))
            Dim colon = line.IndexOf(":"c)
            If colon < 0 Then Continue For
            Dim key = line.Substring(0, colon).Trim()
            Dim value = line.Substring(colon + 1).Trim()
            Select Case key
                Case "Caps dump for model"
                    Integer.TryParse(value, info.ModelId)
                Case "Model name"
                    info.ModelName = value
                Case "Mfg name"
                    info.Manufacturer = value
                Case "Backend version"
                    info.BackendVersion = value
                Case "Targetable features"
                    targetable = value
                Case "Max RIT"
                    maxRit = ParseDumpCapsOffsetLimitHz(value)
                Case "Max XIT"
                    maxXit = ParseDumpCapsOffsetLimitHz(value)
                Case "VFO list"
                    If value.Split(" "c).Contains("Main") Then mainName = "Main" : subName = "Sub"
            End Select
        Next
        Dim vendor = CreateVendorExtensions().Where(Function(e) e.Matches(info)).OrderByDescending(Function(e) e.Priority).FirstOrDefault()
        SyncLock _sync
            _targetable = targetable
            _maxRitHz = maxRit
            _maxXitHz = maxXit
            _mainName = mainName
            _subName = subName
            _vendor = vendor
        End SyncLock
        If vendor IsNot Nothing Then
            LogVendorExtensionEvent(vendor.ExtensionKey, "EXT-SELECT", info.DisplayName)
            vendor.PrimeCacheAsync(Me)
        End If
    End Sub

    ''' <summary>Every maker extension the hub can pick from; the highest priority that matches wins.</summary>
    Private Shared Function CreateVendorExtensions() As IRigVendorExtension()
        Return New IRigVendorExtension() {New ClassIcomVendorExtension(), New ClassElecraftVendorExtension(),
                                          New ClassKenwoodVendorExtension(), New ClassFlexVendorExtension()}
    End Function

    Public Function GetVendorExtension() As IRigVendorExtension
        Return _vendor
    End Function

    Public Sub LogVendorExtensionEvent(extensionKey As String, eventTag As String, detail As String)
        Log?.Invoke($"{extensionKey} {eventTag}: {detail}")
    End Sub

    ''' <summary>VFO B's mode can be read with a VFO argument unless the caps dump says MODE is not targetable.</summary>
    Public Function CanReadVfoBModeDirectly() As Boolean
        Dim targetable = _targetable
        Return targetable Is Nothing OrElse targetable.Split({" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries).Contains("MODE")
    End Function

    Public Function SupportsVfoBModeReadback() As Boolean
        Return CanReadVfoBModeDirectly()
    End Function

    Public Function GetMaxRitHz() As Integer
        Return _maxRitHz
    End Function

    Public Function GetMaxXitHz() As Integer
        Return _maxXitHz
    End Function

    ''' <summary>
    ''' The limit of a " -x.ykHz/+x.ykHz" caps text in Hz. Hamlib writes the kHz and the Hz rest
    ''' as two numbers, so "1.50" is 1050 Hz. 0 when there is no limit.
    ''' </summary>
    Public Shared Function ParseDumpCapsOffsetLimitHz(text As String) As Integer
        Dim m = Regex.Match(If(text, ""), "\+(\d+)\.(\d+)\s*kHz")
        If Not m.Success Then Return 0
        Return CInt(m.Groups(1).Value) * 1000 + CInt(m.Groups(2).Value)
    End Function

#End Region

#Region "Cache"

    Public Function GetCachedVfoAFrequency() As Long
        Return _vfoAHz
    End Function

    Public Function GetCachedVfoBFrequency() As Long
        Return _vfoBHz
    End Function

    Public Sub SetCachedVfoAFrequency(hz As Long)
        _vfoAHz = hz
        RaiseEvent FrequencyChanged()
    End Sub

    Public Sub SetCachedVfoBFrequency(hz As Long)
        _vfoBHz = hz
    End Sub

    Public Function GetCachedVfoBMode() As String
        Return _vfoBMode
    End Function

    Public Function HasCachedVfoBMode() As Boolean
        Return CanReadVfoBModeDirectly() AndAlso _vfoBMode IsNot Nothing
    End Function

    Public Function GetCachedSplitState() As Integer
        Return _splitState
    End Function

    Public ReadOnly Property IsTransmitting As Boolean
        Get
            Return _ptt
        End Get
    End Property

    ''' <summary>A frequency SET waits in the queue or on the wire for rigctld's answer.</summary>
    Public Function IsFrequencySetPending() As Boolean
        SyncLock _sync
            Return _queue.Concat({_inFlight}).Any(Function(c) c IsNot Nothing AndAlso Not c.Ascii AndAlso
                                                      {"F", "I"}.Contains(HubSemantic(c.Text).Split(" "c)(0)))
        End SyncLock
    End Function

    Private Sub ArmGrace(ParamArray keys As String())
        For Each key In keys
            _graceUntil(key) = DateTime.UtcNow.AddMilliseconds(SetGraceMs)
        Next
    End Sub

    ''' <summary>A SET changes the cache at once; with grace, poll replies that left before it are dropped for a while.</summary>
    Private Sub ApplySetCommand(command As String, withGrace As Boolean)
        Dim parts = HubSemantic(command).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length < 2 Then Return
        Dim hz As Double
        Dim hasHz = Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, hz)
        Dim frequencyChanged = False
        SyncLock _sync
            Select Case parts(0)
                Case "F"
                    If hasHz Then _vfoAHz = CLng(hz) : frequencyChanged = True
                    If withGrace Then ArmGrace("FA")
                Case "I"
                    If hasHz Then _vfoBHz = CLng(hz)
                    If withGrace Then ArmGrace("FB", "S")
                Case "M"
                    _vfoAMode = parts(1)
                    If withGrace Then ArmGrace("MA")
                Case "X"
                    _vfoBMode = parts(1)
                    If withGrace Then ArmGrace("MB")
                Case "S"
                    _splitState = If(parts(1) = "0", 0, 1)
                    If withGrace Then ArmGrace("S")
                Case "T"
                    _ptt = parts(1) <> "0"
            End Select
        End SyncLock
        If frequencyChanged Then RaiseEvent FrequencyChanged()
    End Sub

    Private Sub QueueSetCacheEffects(command As String)
        ApplySetCommand(command, True)
    End Sub

    ''' <summary>Caches the value of a poll reply, unless a SET of the same value is still in its grace.</summary>
    Private Sub CachePollReply(command As String, reply As String)
        If reply.Contains("RPRT -") Then Return
        Dim verb = HubSemantic(command).Split(" "c)(0)
        Dim values = Encoding.ASCII.GetString(ConvertExtendedToNonExtended(Encoding.ASCII.GetBytes(reply))).Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        If values.Length = 0 Then Return
        Dim key = Choose(verb, "f", "FA", "i", "FB", "m", "MA", "x", "MB", "s", "S")
        If key Is Nothing Then Return
        Dim hz As Double
        Dim frequencyChanged = False
        SyncLock _sync
            Dim graceEnd As DateTime
            If _graceUntil.TryGetValue(key, graceEnd) AndAlso DateTime.UtcNow < graceEnd Then Return
            Select Case key
                Case "FA", "FB"
                    If Not Double.TryParse(values(0), NumberStyles.Float, CultureInfo.InvariantCulture, hz) Then Return
                    If key = "FA" Then
                        frequencyChanged = _vfoAHz <> CLng(hz)
                        _vfoAHz = CLng(hz)
                    Else
                        _vfoBHz = CLng(hz)
                    End If
                Case "MA"
                    _vfoAMode = values(0)
                Case "MB"
                    _vfoBMode = values(0)
                Case "S"
                    _splitState = If(values(0) = "0", 0, 1)
            End Select
        End SyncLock
        If frequencyChanged Then RaiseEvent FrequencyChanged()
    End Sub

    Private Shared Function Choose(value As String, ParamArray pairs As String()) As String
        For i = 0 To pairs.Length - 2 Step 2
            If pairs(i) = value Then Return pairs(i + 1)
        Next
        Return Nothing
    End Function

#End Region

#Region "Command forms"

    Private Shared Function FirstToken(text As String) As String
        Dim space = text.IndexOf(" "c)
        Return If(space < 0, text, text.Substring(0, space))
    End Function

    Private Function IsMainName(token As String) As Boolean
        Return token = _mainName OrElse token = "VFOA" OrElse token = "Main" OrElse token = "currVFO"
    End Function

    Private Function IsSubName(token As String) As Boolean
        Return token = _subName OrElse token = "VFOB" OrElse token = "Sub"
    End Function

    ''' <summary>
    ''' The command in the one-letter form the cache reads: no "+", no VFO argument, and a
    ''' frequency or mode command for VFO B written as its split form (F Sub x → I x).
    ''' </summary>
    Private Function HubSemantic(command As String) As String
        Dim parts = NormalizeCommandForHubSemantics(command).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        If parts.Count = 0 Then Return ""
        If parts.Count > 1 AndAlso parts(0).Length = 1 AndAlso VfoVerbs.Contains(parts(0)) Then
            If IsSubName(parts(1)) Then
                parts(0) = If(Choose(parts(0), "f", "i", "F", "I", "m", "x", "M", "X"), parts(0))
                parts.RemoveAt(1)
            ElseIf IsMainName(parts(1)) Then
                parts.RemoveAt(1)
            End If
            ' S VFOA 1 VFOB: the TX VFO is rigctld's business
            If parts(0) = "S" AndAlso parts.Count = 3 AndAlso (IsSubName(parts(2)) OrElse IsMainName(parts(2))) Then parts.RemoveAt(2)
        End If
        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' The command as a vendor extension is offered it: the hub's one-letter form, where VFO B
    ''' comes only as a split frequency set (F Sub x → I x); any other VFO B command is Nothing
    ''' and stays with rigctld.
    ''' </summary>
    Private Function VendorClaimSemantic(command As String) As String
        Dim parts = NormalizeCommandForHubSemantics(command).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length > 1 AndAlso parts(0).Length = 1 AndAlso VfoVerbs.Contains(parts(0)) AndAlso IsSubName(parts(1)) AndAlso
           Not (parts(0) = "F" AndAlso parts.Length > 2) Then Return Nothing
        Return HubSemantic(command)
    End Function

    ''' <summary>The consumer's command as rigctld takes it: with --vfo, the VFO argument is added.</summary>
    Private Function AdaptForWire(command As String) As String
        If Not _vfoMode Then Return command
        Dim prefix = If(command.StartsWith("+"), "+", "")
        Dim core = command.Substring(prefix.Length)
        Dim transformed As String = Nothing
        If core.StartsWith("\") Then
            Return If(TryMakeLongCommandVfoAware(core, prefix, _mainName, _subName, transformed), transformed, command)
        End If
        Dim parts = core.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        If parts.Count = 0 OrElse parts(0).Length <> 1 OrElse Not VfoVerbs.Contains(parts(0)) Then Return command
        If parts.Count > 1 AndAlso KnownVfoNames.Contains(parts(1)) Then Return command
        Dim split = Choose(parts(0), "i", "f", "I", "F", "x", "m", "X", "M")
        If split IsNot Nothing Then
            parts(0) = split
            parts.Insert(1, _subName)
        Else
            parts.Insert(1, _mainName)
        End If
        Return prefix & String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' Adds the VFO argument to a long command for a rigctld with --vfo: the main VFO, or the sub
    ''' VFO for the split frequency (which becomes a plain frequency command). A VFO already given
    ''' stays.
    ''' </summary>
    Public Shared Function TryMakeLongCommandVfoAware(commandCore As String, prefix As String, mainName As String,
                                                      subName As String, ByRef transformed As String) As Boolean
        If commandCore Is Nothing OrElse Not commandCore.StartsWith("\") Then Return False
        Dim parts = commandCore.Substring(1).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        If parts.Count = 0 Then Return False
        Dim vfo = mainName
        If parts(0) = "get_split_freq" OrElse parts(0) = "set_split_freq" Then
            parts(0) = parts(0).Replace("split_freq", "freq")
            vfo = subName
        End If
        Dim shortVerb = LongNames.FirstOrDefault(Function(kv) kv.Value = parts(0)).Key
        If shortVerb Is Nothing OrElse Not VfoVerbs.Contains(shortVerb) Then Return False
        If parts.Count > 1 AndAlso (parts(1) = mainName OrElse parts(1) = subName OrElse KnownVfoNames.Contains(parts(1))) Then
            vfo = parts(1)
            parts.RemoveAt(1)
        End If
        parts.Insert(1, vfo)
        transformed = prefix & "\" & String.Join(" ", parts)
        Return True
    End Function

    ''' <summary>A long command in its one-letter form, without "+"; a command with no letter stays as it is.</summary>
    Public Shared Function NormalizeCommandForHubSemantics(command As String) As String
        Dim text = If(command, "").Trim()
        If text.StartsWith("+") Then text = text.Substring(1)
        If Not text.StartsWith("\") Then Return text
        Dim name = FirstToken(text).Substring(1)
        Dim shortVerb = LongNames.FirstOrDefault(Function(kv) kv.Value = name).Key
        Return If(shortVerb Is Nothing, text, shortVerb & text.Substring(name.Length + 1))
    End Function

    ''' <summary>The number of lines a plain (not extended) get answers with.</summary>
    Public Shared Function GetExpectedGetResponseLineCount(command As String) As Integer
        Select Case FirstToken(NormalizeCommandForHubSemantics(command))
            Case "m", "x", "s"
                Return 2
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>The name an extended reply to this command starts with; "" where it is not checked.</summary>
    Public Shared Function ExpectedReplyName(command As String) As String
        If command Is Nothing OrElse Not command.StartsWith("+") Then Return ""
        Dim verb = FirstToken(command.Substring(1).Trim())
        If verb.StartsWith("\") Then Return If(LongNames.ContainsValue(verb.Substring(1)), verb.Substring(1), "")
        Dim name As String = Nothing
        Return If(LongNames.TryGetValue(verb, name), name, "")
    End Function

    ''' <summary>
    ''' The length of the first complete extended reply (up to its RPRT line), and its name; a VFO
    ''' line in front is passed over. 0 while the reply is incomplete.
    ''' </summary>
    Public Shared Function LeadingReplyLength(text As String, ByRef replyName As String) As Integer
        replyName = ""
        Dim position = 0
        Do
            Dim lineEnd = text.IndexOf(ChrW(10), position)
            If lineEnd < 0 Then
                replyName = ""
                Return 0
            End If
            Dim line = text.Substring(position, lineEnd - position)
            If line.StartsWith("RPRT") Then Return lineEnd + 1
            If replyName = "" Then
                Dim m = EchoRegex.Match(line)
                If m.Success Then replyName = m.Groups(1).Value
            End If
            position = lineEnd + 1
        Loop
    End Function

    ''' <summary>An extended reply in the plain form: the values alone, no echo and no RPRT 0.</summary>
    Public Shared Function ConvertExtendedToNonExtended(data As Byte()) As Byte()
        Dim result As New StringBuilder()
        Dim report As String = Nothing
        For Each line In Encoding.ASCII.GetString(data).Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            If EchoRegex.IsMatch(line) Then Continue For
            If line.StartsWith("RPRT") Then
                report = line
                Continue For
            End If
            Dim separator = line.IndexOf(": ")
            result.Append(If(separator >= 0, line.Substring(separator + 2), line)).Append(Lf)
        Next
        If report IsNot Nothing AndAlso (report <> "RPRT 0" OrElse result.Length = 0) Then result.Append(report).Append(Lf)
        Return Encoding.ASCII.GetBytes(result.ToString())
    End Function

    ''' <summary>"0" for VFO A / main, "1" for VFO B / sub as the reply's echo names it, else Nothing.</summary>
    Public Shared Function WireVfoIndexForProtocol(data As Byte(), mainName As String, subName As String) As String
        Dim text = Encoding.ASCII.GetString(data)
        Dim lineEnd = text.IndexOf(ChrW(10))
        Dim first = If(lineEnd < 0, text, text.Substring(0, lineEnd))
        Dim m = EchoRegex.Match(first)
        If Not m.Success Then Return Nothing
        Dim vfo = first.Substring(m.Length).Trim()
        If vfo.Contains(":") Then vfo = vfo.Substring(0, vfo.IndexOf(":"c))
        If vfo = mainName OrElse vfo = "VFOA" Then Return "0"
        If vfo = subName OrElse vfo = "VFOB" Then Return "1"
        Return Nothing
    End Function

    Public Shared Function TryParsePttSetState(command As String, ByRef pttOn As Boolean) As Boolean
        Dim parts = NormalizeCommandForHubSemantics(command).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim value As Integer
        If parts.Length < 2 OrElse parts(0) <> "T" OrElse Not Integer.TryParse(parts(parts.Length - 1), value) Then Return False
        pttOn = value <> 0
        Return True
    End Function

    ''' <summary>rigctld's chk_vfo answer ("0", "1", "CHKVFO 1"): True when it runs with --vfo.</summary>
    Public Shared Function TryParseChkVfoResponse(text As String, ByRef vfoMode As Boolean) As Boolean
        Dim line = If(text, "").Split({ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
        If line Is Nothing Then Return False
        Dim value = line.Trim().Split(" "c, ":"c).Last()
        If value <> "0" AndAlso value <> "1" Then Return False
        vfoMode = value = "1"
        Return True
    End Function

#End Region

#Region "Late dump_caps"

    Private Sub ArmLateDumpCaps(command As String, received As String)
        If command.TrimStart("+"c).Trim() <> "\dump_caps" Then Return
        If received.Split(ChrW(10)).Any(Function(l) l.StartsWith("RPRT")) Then Return
        SyncLock _sync
            _absorbPending = ""
            _absorbState = If(received.Length = 0, 1, 3)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Swallows a dump_caps reply that arrives after its command timed out, up to its RPRT line,
    ''' and returns what follows it. A reply echo ends the absorption of a caps text already begun.
    ''' </summary>
    Public Function AbsorbLateDumpCaps(chunk As Byte()) As Byte()
        SyncLock _sync
            If _absorbState = 0 Then Return chunk
            Dim text = _absorbPending & Latin1.GetString(chunk)
            _absorbPending = ""
            If _absorbState = 1 Then
                If CapsHeader.StartsWith(text) Then
                    _absorbPending = text
                    Return New Byte() {}
                End If
                If Not text.StartsWith(CapsHeader) Then Return Latin1.GetBytes(text)
                _absorbState = 2
            ElseIf StartsWithReplyEcho(text) Then
                _absorbState = 0
                Return Latin1.GetBytes(text)
            End If
            Dim position = 0
            Do
                Dim lineEnd = text.IndexOf(ChrW(10), position)
                If lineEnd < 0 Then Return New Byte() {}
                If text.Substring(position).StartsWith("RPRT") Then
                    _absorbState = 0
                    Return Latin1.GetBytes(text.Substring(lineEnd + 1))
                End If
                position = lineEnd + 1
            Loop
        End SyncLock
    End Function

    Private Shared Function StartsWithReplyEcho(text As String) As Boolean
        Dim lines = text.Split(ChrW(10))
        If EchoRegex.IsMatch(lines(0)) Then Return True
        ' A VFO line may stand in front of the echo.
        Return lines.Length > 1 AndAlso lines(0).Length > 0 AndAlso Not lines(0).Contains(":") AndAlso
               Not lines(0).StartsWith(ChrW(9)) AndAlso EchoRegex.IsMatch(lines(1))
    End Function

#End Region

#Region "Test hooks"

    Public Sub ApplySetCommandForTest(command As String)
        ApplySetCommand(command, False)
    End Sub

    Public Sub QueueSetCacheEffectsForTest(command As String)
        QueueSetCacheEffects(command)
    End Sub

    Public Sub CachePollReplyForTest(command As String, reply As String)
        CachePollReply(command, reply)
    End Sub

    Public Sub ExpireCacheGraceForTest()
        SyncLock _sync
            _graceUntil.Clear()
        End SyncLock
    End Sub

    Public Sub ParseDumpCapsForTest(text As String)
        ParseDumpCaps(text)
    End Sub

    Public Sub ArmLateDumpCapsForTest(command As String, received As String)
        ArmLateDumpCaps(command, received)
    End Sub

    Public Sub SetVfoModeForTest(vfoMode As Boolean)
        _vfoMode = vfoMode
    End Sub

    Public Function VendorClaimSemanticForTest(command As String) As String
        Return VendorClaimSemantic(command)
    End Function

#End Region

End Class
End Namespace
