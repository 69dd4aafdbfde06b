Namespace CW1
''' <summary>
''' The CW Link's recovery of a lost host radio connection. FormCwLink holds one while a
''' recovery runs; while it holds none, the lost-link hint is logged.
''' </summary>
Public NotInheritable Class ClassCwLinkRadioRecovery
End Class
End Namespace
