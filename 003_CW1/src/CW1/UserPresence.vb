Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' What one chat session publishes as its presence: the operator, and in the lobby where the
''' operator is (room, room_state) and who owns that room.
''' </summary>
Public Class UserPresence
    <JsonProperty("user")>
    Public Property User As String

    <JsonProperty("room", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Room As String

    ''' <summary>lobby, connecting, room or private.</summary>
    <JsonProperty("room_state", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property RoomState As String

    <JsonProperty("room_admin", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property RoomAdmin As String
End Class
End Namespace
