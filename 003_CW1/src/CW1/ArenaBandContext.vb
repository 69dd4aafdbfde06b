' Gathers the delegate hooks and shared settings that band stations call through to play overs,
' check the user's keying and listening, create personas and ghosts, log, and report stations
' leaving or ghost QSOs. Any hook may be left unset; UserKeyingAt shows how two of them combine
' into a single test.
Namespace CW1
Partial Public Class ArenaBandContext

    Public Property PlayStation As Func(Of ClassArenaBandStation, String, Task(Of Boolean))

    Public Property OverTailMs As Func(Of ClassArenaBandStation, Double)

    Public Property PlayGhost As Func(Of ClassArenaBandStation, ArenaBandGhost, String, Task(Of Boolean))

    Public Property UserTransmitting As Func(Of Boolean)

    Public Property UserInEarshot As Func(Of ClassArenaBandStation, Boolean)

    ' True when the user is transmitting within the station's earshot.
    Friend Function UserKeyingAt(st As ClassArenaBandStation) As Boolean
        ' An unset UserTransmitting hook counts as the user not transmitting, so the check ends
        ' here with False.
        If UserTransmitting Is Nothing OrElse Not UserTransmitting.Invoke() Then Return False
        ' With no UserInEarshot hook, every station counts as within earshot, so the transmitting
        ' hook alone decides.
        Return UserInEarshot Is Nothing OrElse UserInEarshot.Invoke(st)
    End Function

    Public Property UserOverNow As Func(Of ClassArenaBandStation, ArenaBandUserCall)

    Public Property CreatePersona As Func(Of QsoPersona)

    Public Property CreateGhost As Func(Of ClassArenaBandStation, ArenaBandGhost)

    Public Property Contest As ClassContestDefinition

    Public Property StyleId As String = ""

    Public Property Activity As Func(Of Integer)

    Public Property Log As Action(Of String, String)

    Public Property Band As ClassArenaBand

    ''' <summary>
    ''' Rnd starts as SharedRandom; assign another Random to give this context its own sequence.
    ''' </summary>
    Public Property Rnd As Random = SharedRandom

    Public Property StationLeft As Action(Of ClassArenaBandStation)

    Public Property CqPauseMs As Func(Of Integer)

    Public Property MayCq As Func(Of ClassArenaBandStation, Boolean)

    Public Property LeavingFrequency As Func(Of ClassArenaBandStation, String)

    Public Property GhostQsoMade As Action(Of ClassArenaBandStation, ArenaBandGhost)

    Public Property UserListening As Func(Of ClassArenaBandStation, Boolean)

End Class
End Namespace
