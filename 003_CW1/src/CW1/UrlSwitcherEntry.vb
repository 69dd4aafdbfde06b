Namespace CW1
''' <summary>One URL of the URL switcher; AutoOn entries are called when the host station starts.</summary>
Public Class UrlSwitcherEntry
    Public Property Url As String = ""
    Public Property AutoOn As Boolean
End Class
End Namespace
