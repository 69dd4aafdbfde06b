Namespace CW1
Partial Public Class FormAudioDecoder

    ''' <summary>The operator's Box stream that Remote Station relays (TX: key edges, keyer reports): the sent text in remote audio mode.</summary>
    Friend Sub InjectRemoteBoxBytes(bytes As Byte())
        If _isRemoteAudioMode Then _sentTxDecoder.PushEdgesRaw(bytes)
    End Sub

End Class
End Namespace
