Namespace CW1
''' <summary>
''' What a guest (a receive-only secret) may still send to the station: it may watch and tune the
''' receiver through the waterfall, but not key, change levels or move devices.
''' </summary>
Public Module ClassRemoteGuestAccessFilter

    ''' <summary>CI-V commands a guest may send: read (03) and set (05) the VFO frequency, and the scope (27).</summary>
    Public Function IsCivCommandAllowed(command As Byte) As Boolean
        Return command = &H3 OrElse command = &H5 OrElse command = &H27
    End Function

    ''' <summary>Aux-device commands ("ROTATOR_10:CMD:STEER=90") a guest may send: only the status request.</summary>
    Public Function IsAuxTrackingCommandAllowed(payload As String) As Boolean
        Dim parts = If(payload, "").Split(New String() {":CMD:"}, 2, StringSplitOptions.None)
        Return parts.Length = 2 AndAlso String.Equals(parts(1).Trim(), "STATUS", StringComparison.OrdinalIgnoreCase)
    End Function

End Module
End Namespace
