Namespace CW1
''' <summary>
''' When the handshake recovery workers replace the signaling channel: once, after the first
''' 30-second round without an answer, so the second round runs on a fresh channel.
''' </summary>
Public Module ClassRemoteHandshakeRecoveryPolicy
    Public Function ShouldRefreshAfterRound(round As Integer) As Boolean
        Return round = 0
    End Function
End Module
End Namespace
