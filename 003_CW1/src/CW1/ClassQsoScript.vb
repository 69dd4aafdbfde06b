Namespace CW1
''' <summary>The timing of a simulated operator's script: how long it thinks before it keys.</summary>
Public Module ClassQsoScript

    Private ReadOnly ThinkRandom As New Random()

    ''' <summary>The pause before an operator keys its call or reply: 100 to 599 ms.</summary>
    Public Function OperatorThinkDelayMs() As Integer
        SyncLock ThinkRandom
            Return 100 + ThinkRandom.Next(500)
        End SyncLock
    End Function

End Module
End Namespace
