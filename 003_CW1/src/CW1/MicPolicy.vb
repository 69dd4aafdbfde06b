Namespace CW1
''' <summary>When the operator's microphone goes to the station: Auto keys it with PTT only.</summary>
Public Enum MicPolicy
    Auto
    AlwaysOn
    Off
End Enum
End Namespace
