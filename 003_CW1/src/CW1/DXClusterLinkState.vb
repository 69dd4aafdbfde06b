Namespace CW1

''' <summary>Where a spot source's link stands: the cluster login runs Connecting, Authenticating, Ready.</summary>
Public Enum DXClusterLinkState
    Disconnected
    Connecting
    Authenticating
    Ready
End Enum

End Namespace
