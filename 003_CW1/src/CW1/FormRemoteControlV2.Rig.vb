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
    ''' <summary>A VOX delay slider percent on the rig's level range; the ends of the slider are the ends of the range.</summary>
    Friend Shared Function VoxDelayPercentToLevel(percent As Integer, minLevel As Integer, maxLevel As Integer) As Integer
        Dim clamped = Math.Max(0, Math.Min(100, percent))
        Return minLevel + CInt(Math.Round(clamped * (maxLevel - minLevel) / 100.0, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>The slider percent of a rig level; an empty range reads 0 %.</summary>
    Friend Shared Function VoxDelayLevelToPercent(level As Integer, minLevel As Integer, maxLevel As Integer) As Integer
        If maxLevel <= minLevel Then Return 0
        Dim percent = CInt(Math.Round((level - minLevel) * 100.0 / (maxLevel - minLevel), MidpointRounding.AwayFromZero))
        Return Math.Max(0, Math.Min(100, percent))
    End Function

    ''' <summary>The level or function name of an extended get_level / get_func header, with or without its VFO ("Main:STRENGTH").</summary>
    Friend Shared Function ExtendedHeaderKeyword(header As String) As String
        Dim text = If(header, "")
        Return text.Substring(text.LastIndexOf(":"c) + 1).Trim().ToUpperInvariant()
    End Function
End Class
End Namespace
