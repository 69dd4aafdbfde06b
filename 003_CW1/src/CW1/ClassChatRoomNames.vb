Namespace CW1
''' <summary>
''' Chat room names: the preset rooms, the plain name behind a "room:" topic, the wire topic, and
''' the comparison under which spellings that differ only in case name one room.
''' </summary>
Public NotInheritable Class ClassChatRoomNames

    ''' <summary>One entry of the room list: the exact room name and the text shown for it.</summary>
    Public Class RoomOption
        Public ReadOnly Property Channel As String
        Public ReadOnly Property Label As String

        Public Sub New(channel As String, Optional label As String = Nothing)
            Me.Channel = channel
            Me.Label = If(label, channel)
        End Sub

        Public Overrides Function ToString() As String
            Return Label
        End Function
    End Class

    Private NotInheritable Class RoomComparer
        Implements IEqualityComparer(Of String)

        Public Overloads Function Equals(x As String, y As String) As Boolean Implements IEqualityComparer(Of String).Equals
            Return SameRoom(x, y)
        End Function

        Public Overloads Function GetHashCode(obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
            Return ClassChatRoomCase.Key(Normalize(obj)).GetHashCode()
        End Function
    End Class

    Public Shared ReadOnly Property Comparer As IEqualityComparer(Of String) = New RoomComparer()

    ''' <summary>The shared preset rooms, as the lobby lists them.</summary>
    Public Shared ReadOnly Property Samples As IReadOnlyList(Of RoomOption) = New List(Of RoomOption) From {
        New RoomOption("Beginner"), New RoomOption("Fast Channel (QRQ)"), New RoomOption("Meeting Point"),
        New RoomOption("Ragchew"), New RoomOption("Slow Channel (QRS)")}

    ''' <summary>The preset room a lobby selects when nothing else is.</summary>
    Public Const DefaultRoom As String = "Meeting Point"

    ''' <summary>The plain room name: no "room:" prefix, no outer blanks.</summary>
    Public Shared Function Normalize(room As String) As String
        Dim name = If(room, "").Trim()
        If name.StartsWith("room:", StringComparison.Ordinal) Then name = name.Substring(5).Trim()
        Return name
    End Function

    Public Shared Function DisplayName(room As String) As String
        Return Normalize(room)
    End Function

    Public Shared Function NameFromChannel(channel As String) As String
        Return Normalize(channel)
    End Function

    Public Shared Function SameRoom(a As String, b As String) As Boolean
        Return ClassChatRoomCase.Key(Normalize(a)) = ClassChatRoomCase.Key(Normalize(b))
    End Function

    ''' <summary>The wire topic of a room, the same for every spelling of its name.</summary>
    Public Shared Function Topic(room As String) As String
        Return "room:" & ClassChatRoomCase.Key(Normalize(room))
    End Function

End Class
End Namespace
