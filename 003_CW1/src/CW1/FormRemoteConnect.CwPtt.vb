Namespace CW1
Partial Public Class FormRemoteConnect

    ''' <summary>The Box of this side, relayed over the session's Box channel: the operator's Box lines go to the station's Box, its answers come back.</summary>
    Private ReadOnly _renredexService As New ClassRemoteRENREDEXService()
    Private _hostKeyingBox As ClassSerialKeyingBox
    ''' <summary>The Audio Decoders open at the last poll; those in remote audio mode get the station's audio.</summary>
    Private _remoteAudioDecoders As FormAudioDecoder() = {}

#Region "Box relay"

    ''' <summary>Relays the given Box through the session; True when the relay runs.</summary>
    Friend Function StartBoxRelay(device As IRenredexLocalInterface, name As String) As Boolean
        RemoveHandler _renredexService.BytesOutbound, AddressOf RENREDEXService_BytesOutbound
        RemoveHandler _renredexService.StatusChanged, AddressOf AppendLog
        AddHandler _renredexService.StatusChanged, AddressOf AppendLog
        If Not _renredexService.StartClientVirtual(device, name) Then Return False
        AddHandler _renredexService.BytesOutbound, AddressOf RENREDEXService_BytesOutbound
        Return True
    End Function

    Private Sub StopBoxRelay()
        RemoveHandler _renredexService.BytesOutbound, AddressOf RENREDEXService_BytesOutbound
        _renredexService.Stop()
        _hostKeyingBox?.Dispose()
        _hostKeyingBox = Nothing
    End Sub

    ''' <summary>What the Box of this side sends goes to the other side's Box.</summary>
    Private Sub RENREDEXService_BytesOutbound(data As Byte())
        _session?.SendDl2ccData(data)
    End Sub

    ''' <summary>Host: the operator's Box lines (keying, SEND text, settings) go to the station's Box.</summary>
    Private Sub Session_DL2CCDataReceived(data As Byte())
        Dim session = _session
        If session IsNot Nothing AndAlso session.IsHost Then _renredexService.WriteToDevice(data)
    End Sub

    ''' <summary>Host without a Box: the serial keying of the settings keys the radio from the operator's Box lines.</summary>
    Private Sub StartHostSerialKeying()
        If _renredexService.IsRunning OrElse Not (_settings.HostSerialKeyingCwEnabled OrElse _settings.HostSerialKeyingPttEnabled) Then Return
        Dim lineOf = Function(enabled As Boolean, name As String) As ClassSerialKeyingBox.KeyLine
                         If Not enabled Then Return ClassSerialKeyingBox.KeyLine.None
                         Return If(String.Equals(name, "RTS", StringComparison.OrdinalIgnoreCase), ClassSerialKeyingBox.KeyLine.Rts, ClassSerialKeyingBox.KeyLine.Dtr)
                     End Function
        Dim box As New ClassSerialKeyingBox(AddressOf AppendLog)
        AddHandler box.StatusChanged, Sub(text, isError) AppendLog("Serial keying: " & text)
        If Not box.Start(_settings.HostSerialKeyingComPort,
                         lineOf(_settings.HostSerialKeyingCwEnabled, _settings.HostSerialKeyingCwLine),
                         lineOf(_settings.HostSerialKeyingPttEnabled, _settings.HostSerialKeyingPttLine), False, Nothing) Then
            box.Dispose()
            Return
        End If
        _hostKeyingBox = box
        StartBoxRelay(box, _settings.HostSerialKeyingComPort)
    End Sub

#End Region

    ''' <summary>Operator: the station's receive audio also goes to the Audio Decoders that listen to the remote audio.</summary>
    Private Sub FeedRemoteAudioDecoders(pcm16 As Byte(), validByteCount As Integer, sampleRate As Integer, channels As Integer)
        Dim listening = _remoteAudioDecoders.Where(Function(d) Not d.IsDisposed AndAlso d.IsRemoteAudioMode).ToList()
        If listening.Count = 0 Then Return
        Dim pcm = If(validByteCount = pcm16.Length, pcm16, pcm16.Take(validByteCount).ToArray())
        For Each decoder In listening
            decoder.InjectRemotePcmAudio(pcm, sampleRate, channels)
        Next
    End Sub

End Class
End Namespace
