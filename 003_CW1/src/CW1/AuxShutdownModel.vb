Namespace CW1
''' <summary>
''' Status of the host PC shutdown: Pending while the countdown of RemainingSeconds runs.
''' </summary>
Public Class AuxShutdownModel

    Public Property ModelId As String = ""
    Public Property DeviceName As String = ""
    Public Property Pending As Boolean = False
    Public Property RemainingSeconds As Integer = 0

End Class
End Namespace
