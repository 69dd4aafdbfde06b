' Holds one signaling message as a set of plain properties. Every String property starts as an
' empty string rather than Nothing, so callers can read unset fields without null checks.
Namespace CW1
Public Class ClassRemoteSignalingMessage
    Public Property Kind As String = ""
    Public Property Sender As String = ""
    Public Property Sdp As String = ""
    Public Property Candidate As String = ""
    Public Property SdpMid As String = ""
    ''' <summary>
    ''' Starts at -1, so an unset value stays distinct from an explicit 0.
    ''' </summary>
    Public Property SdpMLineIndex As Integer = -1
    Public Property CatPayloadBase64 As String = ""
    Public Property Ts As String = ""
    Public Property ServiceControl As String = ""
    Public Property BeaconPayload As String = ""
    Public Property AuxDevPayload As String = ""
    Public Property WaterfallPayload As String = ""
    Public Property HandshakePayload As String = ""
    Public Property SessionToken As String = ""
    ''' <summary>
    ''' Defaults to 0, so an unset value looks the same as an explicit 0.
    ''' </summary>
    Public Property Seq As Integer = 0
    Public Property Lane As String = ""
End Class
End Namespace
