Namespace CW1
''' <summary>The voice keyer's settings as the Keyer window holds them.</summary>
Public Class ClassKeyerVoiceSettings
End Class
End Namespace
