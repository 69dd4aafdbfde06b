Namespace CW1

''' <summary>A DX cluster node (telnet host and port), or the OpenShack spot feed when it has a feed URL.</summary>
Public Class DXClusterServer
    Public Property Name As String = ""
    Public Property Host As String = ""
    Public Property Port As Integer = 7300
    ''' <summary>The receive-only OpenShack spot feed's address; empty for a telnet node.</summary>
    Public Property FeedUrl As String = ""

    Public ReadOnly Property IsOpenShackFeed As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(FeedUrl)
        End Get
    End Property

    ''' <summary>The server combo shows the name.</summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

End Namespace
