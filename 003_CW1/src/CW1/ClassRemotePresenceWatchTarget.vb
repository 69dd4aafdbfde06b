Namespace CW1
''' <summary>
''' One presence channel the host's presence monitor watches: the roster row it belongs to, the
''' channel, and whether this station's own presence is tracked on it.
''' </summary>
Public Class ClassRemotePresenceWatchTarget
    Public ReadOnly Property RowId As String
    Public ReadOnly Property ChannelName As String
    Public ReadOnly Property TrackOwnPresence As Boolean

    Public Sub New(rowId As String, channelName As String, trackOwnPresence As Boolean)
        Me.RowId = If(rowId, "")
        Me.ChannelName = If(channelName, "")
        Me.TrackOwnPresence = trackOwnPresence
    End Sub
End Class
End Namespace
