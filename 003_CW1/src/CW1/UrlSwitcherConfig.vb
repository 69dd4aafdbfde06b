' Holds switcher settings with a named device and an entry list that starts empty; off by default.
Namespace CW1
Public Class UrlSwitcherConfig
    Public Property Enabled As Boolean = False
    Public Property DeviceName As String = "URL Switcher"
    Public Property Entries As New List(Of UrlSwitcherEntry)
End Class
End Namespace
