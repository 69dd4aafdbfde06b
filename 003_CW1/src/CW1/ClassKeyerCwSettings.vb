Namespace CW1
''' <summary>The CW memory keyer's settings as the Keyer window holds them.</summary>
Public Class ClassKeyerCwSettings
End Class
End Namespace
