Namespace CW1
''' <summary>
''' The Box emulator of CW Link: a software Box that keys on the PC and sends its keying to the
''' far end as TX: edges, a little ahead of the keying line. CW Link holds one per session.
''' </summary>
Public NotInheritable Class ClassRenredexBoxEmulatorService
End Class
End Namespace
