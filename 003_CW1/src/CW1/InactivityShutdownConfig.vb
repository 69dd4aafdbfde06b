Namespace CW1
''' <summary>
''' Settings section of the inactivity shutdown; it has no options yet.
''' </summary>
Public Class InactivityShutdownConfig
End Class
End Namespace
