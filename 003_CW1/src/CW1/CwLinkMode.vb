Namespace CW1
''' <summary>Whether a CW Link scenario serves the keying (host) or uses a remote radio (client).</summary>
Public Enum CwLinkMode
    Host
    Client
    Local
End Enum
End Namespace
