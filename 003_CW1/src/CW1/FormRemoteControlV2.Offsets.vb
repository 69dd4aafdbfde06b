Namespace CW1
Partial Public Class FormRemoteControlV2

    ''' <summary>Keeps a RIT/XIT offset inside the rig's limit in both directions; a limit of 0 is no limit.</summary>
    Friend Shared Function ClampOffsetHz(offsetHz As Integer, limitHz As Integer) As Integer
        If limitHz <= 0 Then Return offsetHz
        Return Math.Max(-limitHz, Math.Min(limitHz, offsetHz))
    End Function

    ''' <summary>The offset the readout shows: the one being tuned, else XIT when only XIT is on, else RIT.</summary>
    Friend Shared Function SelectOffsetReadback(tuning As String, ritOn As Boolean, xitOn As Boolean) As String
        If Not String.IsNullOrEmpty(tuning) Then Return tuning
        Return If(xitOn AndAlso Not ritOn, "XIT", "RIT")
    End Function

    ''' <summary>What the lower knob tunes: VFO B with SPLIT on, then RIT, then XIT, else the VFO ("").</summary>
    Friend Shared Function KnobLowerTarget(splitOn As Boolean, ritOn As Boolean, xitOn As Boolean) As String
        If splitOn Then Return "VFOB"
        If ritOn Then Return "RIT"
        If xitOn Then Return "XIT"
        Return ""
    End Function
End Class
End Namespace
