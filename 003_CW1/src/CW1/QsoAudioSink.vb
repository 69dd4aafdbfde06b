Namespace CW1

''' <summary>Where the own transmission sounds: the PC's sidetone or the Box.</summary>
Public Enum QsoAudioSink
    Pc
    Box
End Enum

End Namespace
