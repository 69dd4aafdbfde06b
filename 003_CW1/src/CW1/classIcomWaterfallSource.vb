Imports System.Text.Json
Imports System.Threading.Channels

Namespace CW1

    ''' <summary>
    ''' An Icom radio as a waterfall source. The scope data of the main and sub scope come as
    ''' CI-V frames over a serial or TCP link through <see cref="ClassRemoteCatService"/>, over
    ''' the shared rigctld port through <see cref="ClassRigPortPassThrough"/>, or as JSON
    ''' datagrams of the radio's UDP stream while the commands go through rigctld. Every scope
    ''' becomes a <see cref="ClassSpectrumSweep"/> for the shared waterfall display.
    ''' </summary>
    Friend NotInheritable Class ClassIcomWaterfallSource
        Implements IDisposable

        ' the multicast group and port of the radio's waterfall UDP stream
        Friend Const MulticastGroup As String = "239.255.76.10"
        Friend Const DefaultUdpPort As Integer = 30578

        ' the conf VENDOR line that marks a radio as carrying the waterfall
        Friend Const ScopeVendor As String = "ICOM-SCOPE"

        Private ReadOnly _address As Byte
        Private ReadOnly _log As Action(Of String)
        Private ReadOnly _parser As New ClassIcomCivParser()
        Private WithEvents _main As New ClassIcomSpectrumProcessor()
        Private WithEvents _subScope As New ClassIcomSpectrumProcessor()
        Private WithEvents _serial As New ClassRemoteCatService()
        Private ReadOnly _cancel As New Threading.CancellationTokenSource()
        Private ReadOnly _commands As Channel(Of Byte()) =
            Channel.CreateBounded(Of Byte())(32)
        Private _udp As System.Net.Sockets.UdpClient
        Private _rig As ClassRemoteRigctldSession
        Private _inputTask As Task
        Private _commandTask As Task

        ''' <summary>
        ''' The shared rigctld port that delivers the CI-V traffic (<see cref="OpenShare"/>),
        ''' or nothing.
        ''' </summary>
        Private _share As ClassRigPortPassThrough

        ' the controller address the waterfall commands are sent from when the traffic is
        ' shared; the answers to it reach the parser under the usual controller address
        Friend Const ShareControllerAddress As Byte = &HE1


        ' the vfo the radio last reported: only a frequency change is passed on
        Private _lastVfo As Long

        ''' <summary>Whether the transport behind the source is presently open.</summary>
        Friend ReadOnly Property IsOpen As Boolean
            Get
                If _share IsNot Nothing Then Return _share.IsOpen
                ' In rigctld mode the source counts as open as long as the UDP receive loop is
                ' running; a reported Problem ends that loop.
                If _rig IsNot Nothing Then Return _inputTask IsNot Nothing AndAlso
                    Not _inputTask.IsCompleted
                Return _serial.IsHostComConnected OrElse _serial.IsHostTcpConnected
            End Get
        End Property

        ' one sweep of a radio scope for the waterfall
        Friend Event Sweep(s As ClassSpectrumSweep)

        ' one CI-V frame for the monitor
        Friend Event Readback(bytes As Byte())

        ' a human readable reason why the source stopped running
        Friend Event Problem(message As String)

        Friend Sub New(address As Byte, log As Action(Of String))
            _address = address
            _log = log
        End Sub

        Friend Function OpenCom(port As String, baud As Integer) As Boolean
            Return _serial.ConnectHostCom(port, baud)
        End Function

        Friend Function OpenTcp(host As String, port As Integer) As Boolean
            Return _serial.ConnectHostTcp(host, port)
        End Function

        ''' <summary>
        ''' Takes the CI-V traffic from the shared rigctld port: commands go in through the same
        ''' port under <see cref="ShareControllerAddress"/>, and the frames of the radio come
        ''' back through <see cref="OnShareFrame"/>.
        ''' </summary>
        Friend Sub OpenShare(share As ClassRigPortPassThrough)
            If share Is Nothing Then Throw New ArgumentNullException(NameOf(share))
            _share = share
            share.AttachCivTap(_address, ShareControllerAddress, AddressOf OnShareFrame)
        End Sub

        Private Sub OnShareFrame(frame As Byte())
            ' frames to the waterfall's controller address are read as frames to the usual
            ' controller address
            Dim data = DirectCast(frame.Clone(), Byte())
            ' Index 0 and 1 are preamble bytes; any further FE bytes are skipped so that i lands
            ' on the destination address.
            Dim i As Integer = 2
            Do While i < data.Length AndAlso data(i) = &HFE
                i += 1
            Loop
            If i < data.Length AndAlso data(i) = ShareControllerAddress Then data(i) = &HE0

            ' a selected-vfo answer goes to the monitor as a frequency frame
            Dim frequency = SelectedVfoAnswerAsFrequencyFrame(data, _address)
            If frequency IsNot Nothing Then
                If Not _cancel.IsCancellationRequested Then RaiseEvent Readback(frequency)
                Return
            End If

            OnSerialBytes(data)
        End Sub

        ''' <summary>
        ''' Rewrites a selected-vfo answer of the radio into a frequency frame with its five
        ''' BCD bytes; nothing for other frames.
        ''' </summary>
        Friend Shared Function SelectedVfoAnswerAsFrequencyFrame(frame As Byte(),
                radioAddress As Byte) As Byte()
            If frame Is Nothing Then Return Nothing
            Dim i As Integer = 2
            Do While i < frame.Length AndAlso frame(i) = &HFE
                i += 1
            Loop
            ' After the preamble exactly 10 bytes must remain: destination, source, 25, 00, five
            ' BCD bytes and FD. A frame with two preamble bytes is therefore 12 bytes long. Frames
            ' shorter than 2 bytes fail this length test too.
            If frame.Length - i <> 10 OrElse frame(i + 1) <> radioAddress OrElse
                    frame(i + 2) <> &H25 OrElse frame(i + 3) <> &H0 OrElse
                    frame(frame.Length - 1) <> &HFD Then Return Nothing
            ' This is the same 11-byte shape as a frequency frame that OnSerialBytes passes to the
            ' monitor.
            Dim result = New Byte() {&HFE, &HFE, &HE0, radioAddress, &H3, 0, 0, 0, 0, 0, &HFD}
            Array.Copy(frame, i + 4, result, 5, 5)
            Return result
        End Function

        Friend Sub OpenRig(host As String, port As Integer, udpPort As Integer)
            _rig = New ClassRemoteRigctldSession(host, port, False, False, "", "", _log, 30000, 9000)

            _udp = New System.Net.Sockets.UdpClient(Net.Sockets.AddressFamily.InterNetwork)
            ' ReuseAddress is set before Bind so that other listeners on this machine can bind the
            ' same multicast port.
            _udp.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, True)
            _udp.Client.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, udpPort))
            _udp.JoinMulticastGroup(System.Net.IPAddress.Parse(MulticastGroup))
            ' Both loops start only after the socket has joined the group, and both share the one
            ' cancellation token.
            _inputTask = ReceiveSpectraAsync(host, _cancel.Token)
            _commandTask = RunCommandsAsync(_cancel.Token)
        End Sub

        ''' <summary>
        ''' Whether a monitor frame is one of the commands the waterfall passes on: a CI-V
        ''' command of 6 to 11 bytes to the radio that reads or sets the frequency or sets up
        ''' the scope.
        ''' </summary>
        Friend Shared Function AllowsCommand(bytes() As Byte, address As Byte,
                guest As Boolean) As Boolean
            ' A frame is accepted only if it runs from controller E0 to this radio, is framed by
            ' FE FE and FD, and is 6 to 11 bytes long.
            If bytes Is Nothing OrElse bytes.Length < 6 OrElse bytes.Length > 11 OrElse
                bytes(0) <> &HFE OrElse bytes(1) <> &HFE OrElse bytes(2) <> address OrElse
                bytes(3) <> &HE0 OrElse bytes.Last <> &HFD Then Return False
            ' Guests are first limited to the commands the guest filter permits, and then to the
            ' same shapes as everyone else.
            If guest AndAlso Not ClassRemoteGuestAccessFilter.IsCivCommandAllowed(bytes(4)) _
                Then Return False
            Select Case bytes(4)
                Case &H3          ' read the vfo frequency
                    Return bytes.Length = 6
                Case &H5          ' set the vfo frequency to the clicked frequency
                    ' Every nibble of the five frequency bytes must be a decimal digit, so
                    ' malformed BCD never reaches the radio.
                    Return bytes.Length = 11 AndAlso
                        bytes.Skip(5).Take(5).All(Function(b) (b And &HF) <= 9 AndAlso
                        b >> 4 <= 9)
                Case &H27
                    Select Case bytes(5)
                        Case &H10, &H11  ' the scope and its data output
                            ' Only switching on (01) is passed; a console cannot switch the scope
                            ' or its output off.
                            Return bytes.Length = 8 AndAlso bytes(6) = &H1
                        Case &H14   ' the mode
                            Return bytes.Length = 9 AndAlso bytes(6) <= &H1 AndAlso
                                bytes(7) <= &H3
                        Case &H16   ' the sweep span
                            ' Either an 8-byte read or a 9-byte set with a value from 1 to 4.
                            Return (bytes.Length = 8 OrElse
                                (bytes.Length = 9 AndAlso bytes(7) >= &H1 AndAlso bytes(7) <= &H4)) AndAlso
                                bytes(6) <= &H1
                    End Select
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Sends the scope command of a remote console: over the shared port, over the serial
        ''' link, or queued for the rigctld session.
        ''' </summary>
        Friend Sub Submit(bytes() As Byte, guest As Boolean)
            ' After Dispose nothing more is sent.
            If _cancel.IsCancellationRequested OrElse
                Not AllowsCommand(bytes, _address, guest) Then Return
            If _share IsNot Nothing Then
                ' over the shared port the command goes out under the waterfall's own
                ' controller address
                Dim sharedBytes = DirectCast(bytes.Clone(), Byte())
                sharedBytes(3) = ShareControllerAddress
                If Not _share.InjectCiv(sharedBytes) Then _log(
                    "Waterfall command not sent: the shared rigctld port is closed.")
            ElseIf _rig Is Nothing Then
                _serial.WriteInboundBytes(bytes)
            ElseIf Not _commands.Writer.TryWrite(bytes) Then
                _log("Waterfall command queue full.")
            End If
        End Sub

        Private Sub OnSerialStatus(message As String) Handles _serial.CatStatusChanged
            _log(message)
        End Sub

        ''' <summary>
        ''' Parses arriving CI-V traffic of the radio: scope data frames go to the main or sub
        ''' scope, frequency frames and span answers go to the monitor.
        ''' </summary>
        Friend Sub OnSerialBytes(bytes() As Byte) Handles _serial.CatBytesOutbound
            If _cancel.IsCancellationRequested Then Return
            For Each frame In _parser.ProcessBytes(bytes)
                ' Only frames sent by this radio's address count; traffic from other devices on
                ' the bus is dropped.
                If frame.SourceAddress <> _address Then Continue For
                If frame.Command = &H27 AndAlso frame.SubCommand = &H0 Then
                    ' a scope waveform data frame: the first data byte selects main or sub scope
                    If frame.Data Is Nothing OrElse frame.Data.Length < 3 Then Continue For
                    Select Case frame.Data(0)
                        Case &H0 : _main.ProcessFrame(frame)
                        Case &H1 : _subScope.ProcessFrame(frame)
                    End Select
                ElseIf (frame.Command = &H0 OrElse frame.Command = &H3) AndAlso
                        frame.RawFrame.Length = 11 OrElse
                        (frame.Command = &H27 AndAlso frame.SubCommand = &H16 AndAlso
                        frame.RawFrame.Length = 9) Then
                    RaiseEvent Readback(frame.RawFrame)
                End If
            Next
        End Sub

        Private Sub OnSweep(s As ClassSpectrumSweep) Handles _main.SweepCompleted, _subScope.SweepCompleted
            RaiseEvent Sweep(s)
        End Sub


        ''' <summary>
        ''' Decodes one datagram of the radio's waterfall UDP stream: the spectra and the
        ''' frequency of the rx vfo. The trailing 0 bytes with which the radio pads the JSON
        ''' document are ignored.
        ''' </summary>
        Friend Shared Function DecodePacket(packet() As Byte,
                                            ByRef rxHz As Long) As List(Of ClassSpectrumSweep)
            Dim sweeps As New List(Of ClassSpectrumSweep)
            rxHz = 0

            Try
                Dim length = packet.Length
                ' JsonDocument rejects anything after the document, so the zero padding is cut off
                ' first. An all-zero datagram leaves length 0, and the resulting JsonException
                ' gives an empty list.
                Do While length > 0 AndAlso packet(length - 1) = 0
                    length -= 1
                Loop
                Using document = JsonDocument.Parse(New ReadOnlyMemory(Of Byte)(packet, 0, length))
                    Dim root = document.RootElement
                    If root.ValueKind <> JsonValueKind.Object Then Return sweeps
                    Dim item As JsonElement

                    ' the frequency of the rx vfo
                    If root.TryGetProperty("vfos", item) AndAlso item.ValueKind = JsonValueKind.Array Then
                        For Each vfo In item.EnumerateArray()
                            Dim rx As JsonElement
                            If vfo.ValueKind = JsonValueKind.Object AndAlso
                                vfo.TryGetProperty("rx", rx) AndAlso
                                rx.ValueKind = JsonValueKind.True Then
                                ' Number gives -1 when "freq" is absent, so rxHz can be -1 as well
                                ' as 0. Callers treat only positive values as a frequency. The
                                ' first vfo marked rx wins.
                                rxHz = Number(vfo, "freq")
                                Exit For
                            End If
                        Next
                    End If
                    If Not root.TryGetProperty("spectra", item) OrElse
                        item.ValueKind <> JsonValueKind.Array Then Return sweeps

                    For Each spectrum In item.EnumerateArray()
                        If spectrum.ValueKind <> JsonValueKind.Object Then Continue For
                        Dim datalength = Number(spectrum, "length")
                        Dim id = Number(spectrum, "id")
                        ' At most 16384 points are accepted, and id must be 0 or 1 for the main or
                        ' sub scope.
                        If datalength <= 0 OrElse datalength > 16384 OrElse id < 0 OrElse id > 1 Then
                            Continue For
                        End If
                        Dim hexdata As JsonElement
                        If Not spectrum.TryGetProperty("data", hexdata) OrElse
                            hexdata.ValueKind <> JsonValueKind.String Then Continue For
                        Dim text = hexdata.GetString()
                        ' Two hex characters per byte are required, so 475 points need exactly 950
                        ' characters. Non-hex characters skip the spectrum.
                        If text.Length <> 2 * datalength Then Continue For

                        If Not text.All(AddressOf Uri.IsHexDigit) Then Continue For
                        Dim data = FromHexString(text)
                        Dim modename As JsonElement
                        If Not spectrum.TryGetProperty("type", modename) OrElse
                            modename.ValueKind <> JsonValueKind.String Then Continue For
                        Dim mode As ScopeMode
                        Select Case modename.GetString()
                            Case "CENTER" : mode = ScopeMode.Center
                            Case "FIXED" : mode = ScopeMode.Fixed
                            Case "CENTER_SCROLL" : mode = ScopeMode.ScrollCenter
                            Case "FIXED_SCROLL" : mode = ScopeMode.ScrollFixed
                            Case Else : Continue For
                        End Select

                        Dim low = Number(spectrum, "lowFreq")
                        Dim high = Number(spectrum, "highFreq")
                        Dim center = Number(spectrum, "centerFreq")
                        Dim span = Number(spectrum, "span")
                        ' Without usable edges they are derived from centre and span. For example,
                        ' centre 14,100,000 and span 100,000 give 14,050,000 to 14,150,000. With
                        ' an odd span the extra hertz goes to the upper edge, so the full span is
                        ' kept.
                        If low <= 0 OrElse high <= low Then
                            If center <= 0 OrElse span <= 0 Then Continue For
                            low = center - span \ 2
                            high = low + span
                        End If
                        ' A missing centre becomes the midpoint of the edges.
                        If center <= 0 Then center = (low + high) \ 2
                        sweeps.Add(New ClassSpectrumSweep With {
                            .ScopeIndex = CInt(id),
                            .Mode = mode,
                            .CenterFrequencyHz = center,
                            .LowerEdgeHz = low,
                            .UpperEdgeHz = high,
                            .WaveformData = data,
                            .Timestamp = Date.UtcNow})
                    Next
                End Using
            Catch ex As JsonException
                ' a defective or different datagram of the stream
            End Try
            Return sweeps
        End Function

        ''' <summary>The numeric value of an object property, -1 when absent.</summary>
        Private Shared Function Number(item As JsonElement, key As String) As Long
            Dim value As JsonElement
            Dim numericValue As Double
            If item.TryGetProperty(key, value) AndAlso
                value.ValueKind = JsonValueKind.Number AndAlso value.TryGetDouble(numericValue) AndAlso
                numericValue >= 0 AndAlso numericValue < 1.0E+12 Then Return CLng(numericValue)
            Return -1
        End Function

        ''' <summary>
        ''' Whether a monitor command is a scope command that goes to the radio as raw CI-V
        ''' bytes through rigctld.
        ''' </summary>
        Friend Shared Function IsRawScopeCommand(bytes() As Byte) As Boolean
            ' Commands 27 of at least 8 bytes, apart from the data output switch (11), which
            ' BuildRigCommand turns into a SPECTRUM function call.
            Return bytes IsNot Nothing AndAlso bytes.Length >= 8 AndAlso
                bytes(4) = &H27 AndAlso bytes(5) <> &H11
        End Function

        ''' <summary>
        ''' Builds the rigctld command for a CI-V command of the monitor: frequency commands
        ''' and the scope output go as rigctld commands with the vfo argument, all other scope
        ''' commands as raw hex bytes.
        ''' </summary>
        Friend Shared Function BuildRigCommand(bytes() As Byte, vfoArg As String) As String
            If bytes(4) = &H3 Then
                Return "+\get_freq" & vfoArg
            ElseIf bytes(4) = &H5 Then
                Return "+\set_freq" & vfoArg & " " &
                    ClassIcomSpectrumProcessor.DecodeBcdFrequency(bytes, 5).
                        ToString(System.Globalization.CultureInfo.InvariantCulture)
            ElseIf bytes(5) = &H11 Then
                ' the scope data output is switched through rigctld's SPECTRUM function
                Return "+\set_func" & vfoArg & " SPECTRUM 1"
            End If
            ' A span read of 8 bytes expects a 9-byte answer and every other command a 6-byte one.
            ' The read count adds the echoed command, so a span read asks for 8 + 9 = 17 bytes and
            ' an 8-byte scope switch for 8 + 6 = 14.
            Dim sendLength = If(bytes.Length = &H8 AndAlso bytes(5) = &H16, &H9, &H6)
            Dim command = ClassRemoteRigctldSession.BuildCommand(
                "HEX: " & BitConverter.ToString(bytes).Replace("-", " "))
            Return "+W" & command.Substring(2) & " " &
                (bytes.Length + sendLength).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The radio's answer in a raw hex reply of rigctld, with the echoed command removed;
        ''' an exception when the radio echoes nothing or answers incompletely.
        ''' </summary>
        Friend Shared Function RadioAnswerFromRawReply(reply As String,
                                                       sent() As Byte) As Byte()
            Dim rigReply = Text.RegularExpressions.Regex.Match(
                If(reply, ""), "(?im)^Reply:\s*((?:\\0x[0-9a-f]{2})+)")
            Dim received = If(rigReply.Success,
                FromHexString(Text.RegularExpressions.Regex.Replace(rigReply.Groups(1).Value, "(?i)\\0x", "")),
                Array.Empty(Of Byte))
            ' With the radio's USB echo the reply starts with the sent bytes unchanged. Anything
            ' else is either no echo or a reply that cannot be matched to this command.
            If Not (received.Length >= sent.Length AndAlso
                received.Take(sent.Length).SequenceEqual(sent)) Then
                ' Without an echo the first frame is already the radio's answer, with the two
                ' addresses swapped relative to the command.
                Dim noEcho = received.Length >= 6 AndAlso
                    received(0) = &HFE AndAlso received(1) = &HFE AndAlso
                    received(2) = sent(3) AndAlso received(3) = sent(2)
                If received.Length = 0 OrElse noEcho Then Throw New IO.IOException(
                    "the radio does not echo CI-V commands. Switch on ""CI-V USB Echo Back"" " &
                    "in the radio's menu; the waterfall through rigctld needs it.")
                Throw New IO.IOException("unexpected reply to a scope command (" &
                    BitConverter.ToString(received).Replace("-", " ") & ").")
            End If
            Dim content = received.Skip(sent.Length).ToArray()
            ' After the echo a whole frame must follow, addressed from the radio back to the
            ' sender of the command and ending in FD; a shorter remainder means the read count was
            ' too small.
            If content.Length < 6 OrElse content(0) <> &HFE OrElse content(1) <> &HFE OrElse
                content(2) <> sent(3) OrElse content(3) <> sent(2) OrElse
                content(content.Length - 1) <> &HFD Then Throw New IO.IOException(
                    "incomplete answer to a scope command (" &
                    BitConverter.ToString(received).Replace("-", " ") & ").")
            Return content
        End Function

        ''' <summary>Reports a frequency to the monitor as a CI-V frequency frame.</summary>
        Private Sub EmitFrequency(hz As Long)
            ' Five BCD bytes hold ten digits, so 9,999,999,999 Hz is the highest frequency they
            ' can encode.
            If hz <= 0 OrElse hz >= 10000000000L Then Return
            Dim bytes = ClassIcomSpectrumProcessor.EncodeBcdFrequency(hz)
            RaiseEvent Readback(ClassIcomCivParser.BuildCommand(
                &HE0, _address, &H3, bytes(0), bytes.Skip(1).ToArray()))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Cancelling first makes the frame handlers and Submit drop everything that still
            ' arrives while the transports shut down.
            _cancel.Cancel()
            _commands.Writer.TryComplete()
            _share?.DetachCivTap(AddressOf OnShareFrame)
            _udp?.Dispose()
            _serial.DisconnectAll()
        End Sub

        Private Async Function ReceiveSpectraAsync(host As String, token As Threading.CancellationToken) As Task
            Try
                ' the sender of the datagrams is the host of the rigctld connection
                Dim hostAddresses = Await System.Net.Dns.GetHostAddressesAsync(
                    host).WaitAsync(token).ConfigureAwait(False)
                ' when rigctld runs on this machine, the datagrams come from one of its own
                ' addresses
                If hostAddresses.Any(AddressOf Net.IPAddress.IsLoopback) Then _
                    hostAddresses = hostAddresses.Concat(Await System.Net.Dns.GetHostAddressesAsync(
                        System.Net.Dns.GetHostName()).WaitAsync(token).ConfigureAwait(False)).ToArray()
                Do While Not token.IsCancellationRequested
                    Dim datagram = Await _udp.ReceiveAsync(token).ConfigureAwait(False)
                    ' Datagrams from any other sender in the multicast group are ignored.
                    If Not hostAddresses.Contains(datagram.RemoteEndPoint.Address) Then Continue Do
                    Dim frequency As Long = 0
                    Dim sweeps = DecodePacket(datagram.Buffer, frequency)
                    ' Only a changed frequency is reported, so an unchanged vfo does not flood the
                    ' monitor with identical frames.
                    If frequency > 0 AndAlso frequency <> _lastVfo Then
                        _lastVfo = frequency
                        EmitFrequency(frequency)
                    End If
                    For Each s In sweeps
                        RaiseEvent Sweep(s)
                    Next
                Loop
            Catch ex As Exception When token.IsCancellationRequested
                ' closing
            Catch ex As Exception
                ' Any other failure ends the loop for good, and IsOpen turns False.
                RaiseEvent Problem("Icom spectrum UDP: " & ex.Message)
            End Try
        End Function

        Private Async Function RunCommandsAsync(token As Threading.CancellationToken) As Task
            Try
                ' WaitToReadAsync returns False once Dispose completes the writer, which ends the
                ' loop.
                Do While Await _commands.Reader.WaitToReadAsync(token).ConfigureAwait(False)
                    Dim bytes() As Byte = Nothing
                    Do While _commands.Reader.TryRead(bytes)
                        ' Once cancellation is requested, commands still queued are not sent.
                        token.ThrowIfCancellationRequested()
                        Try
                            Await SendRigCommandAsync(bytes, token).ConfigureAwait(False)
                        Catch ex As Exception When Not token.IsCancellationRequested
                            ' One failed command reports a Problem, clears the remembered vfo
                            ' mode, and the loop goes on with the next command.
                            _rig.ForgetVfoMode()
                            RaiseEvent Problem("Icom rigctld: " & ex.Message)
                        End Try
                    Loop
                Loop
            Catch ex As OperationCanceledException When token.IsCancellationRequested
                ' closing
            End Try
        End Function

        ''' <summary>
        ''' Sends one monitor command through rigctld and passes the radio's answer on to the
        ''' monitor and the scopes.
        ''' </summary>
        Private Async Function SendRigCommandAsync(bytes() As Byte, token As Threading.CancellationToken) As Task
            ' The bytes have already passed AllowsCommand in Submit, which BuildRigCommand relies
            ' on for indices 4 and 5.
            Dim command = BuildRigCommand(bytes, Await _rig.VfoArgumentAsync(token).ConfigureAwait(False))
            Dim reply = Await _rig.ExchangeAsync(command, 3000, token).ConfigureAwait(False)

            ' The "+" prefix asks rigctld for the labelled reply, so the frequency is read from
            ' its "Frequency:" line. A reply without that line reports nothing.
            If bytes.Length = &H6 AndAlso bytes(4) = &H3 Then
                Dim match = System.Text.RegularExpressions.Regex.Match(
                    reply, "(?m)^Frequency:\s*(\d+)")
                Dim frequency As Long
                If match.Success AndAlso Long.TryParse(match.Groups(1).Value, frequency) Then _
                    EmitFrequency(frequency)
            ElseIf IsRawScopeCommand(bytes) Then
                Dim answer = RadioAnswerFromRawReply(reply, bytes)
                ' the span answer goes on like a frame of the serial link
                If bytes.Length = &H8 AndAlso bytes(5) = &H16 Then _
                    OnSerialBytes(answer)
            End If
        End Function

    End Class

End Namespace
