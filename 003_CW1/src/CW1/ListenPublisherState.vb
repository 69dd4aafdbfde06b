Namespace CW1
''' <summary>Where a listen publisher stands.</summary>
Public Enum ListenPublisherState
    Idle
    Connecting
    Connected
    Stopping
End Enum
End Namespace
