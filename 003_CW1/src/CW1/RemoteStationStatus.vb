Namespace CW1
''' <summary>What a host station is doing, as its presence tells.</summary>
Public Enum RemoteStationStatus
    Offline
    Online
    Busy
End Enum
End Namespace
