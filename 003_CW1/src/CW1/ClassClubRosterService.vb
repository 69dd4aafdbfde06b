Namespace CW1
''' <summary>
''' A CW club's member roster as a contest's exchange uses it: the club's name, how many members
''' are loaded, the member number of a call, and a refresh. The CWops roster is loaded by
''' ClassCwopsRosterService.
''' </summary>
Public Class ClassClubRosterService

    Public Shared ReadOnly Cwops As New ClassClubRosterService("CWops")

    Public ReadOnly Property ClubName As String

    Private Sub New(clubName As String)
        Me.ClubName = clubName
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return ClassCwopsRosterService.Count
        End Get
    End Property

    ''' <summary>True when the call is a member; rosterCall is the call as the roster holds it.</summary>
    Public Function TryGet(callsign As String, ByRef rosterCall As String, ByRef number As Integer) As Boolean
        Dim name As String = ""
        rosterCall = ""
        If Not ClassCwopsRosterService.TryGet(callsign, name, number) Then Return False
        rosterCall = callsign.Trim().ToUpperInvariant()
        Return True
    End Function

    Public Function EnsureFreshAsync() As Task
        Return ClassCwopsRosterService.EnsureFreshAsync()
    End Function

End Class
End Namespace
