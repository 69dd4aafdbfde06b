' Checks, through reflection on ClassHardware's shared instance, that a failed serial
' authentication returns False, resets the private _bootWakeSent flag and empties
' ConnectedDeviceMAC. Any failed check throws, and the Finally block restores both original
' values.
Namespace CW1
Module TestHardwareSerialRecovery

    Public Function RunTests() As String
        Dim hardware = ClassHardware.Instance
        Dim flags = Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic
        Dim wakeField = GetType(ClassHardware).GetField("_bootWakeSent", flags)
        Dim serialMethod = GetType(ClassHardware).GetMethod("PerformAuthenticationSerial",
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim oldWake = wakeField.GetValue(Nothing)
        Dim oldIdentity = hardware.ConnectedDeviceMAC

        Try
            ' The flag is set to True first, so the later check shows whether the failed attempt
            ' rearmed it.
            wakeField.SetValue(Nothing, True)
            hardware.ConnectedDeviceMAC = "stale device identity"

            ' A name that is not a serial port makes the attempt fail without device I/O.
            If CBool(serialMethod.Invoke(hardware, {"NOT_A_SERIAL_PORT"})) Then
                Throw New InvalidOperationException("Invalid port authenticated.")
            End If
            If CBool(wakeField.GetValue(Nothing)) Then
                Throw New InvalidOperationException("A failed serial attempt suppressed the next wake.")
            End If
            If hardware.ConnectedDeviceMAC <> "" Then
                Throw New InvalidOperationException("Failed authentication retained stale identity.")
            End If

            RunTests = "3 passed, 0 failed. Serial failure rearms wake and clears stale identity without device I/O."
        Finally
            wakeField.SetValue(Nothing, oldWake)
            hardware.ConnectedDeviceMAC = oldIdentity
        End Try
    End Function

End Module
End Namespace
