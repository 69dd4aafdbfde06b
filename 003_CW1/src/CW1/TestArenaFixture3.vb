Imports System.Reflection

Namespace CW1
''' <summary>
''' Test fixture of the DX Arena regression pieces (VHF pool): the robot logs a test hands in and
''' the seeded engine whose pile it draws; a call chosen for a locator, a caller drawn as the
''' engine draws the next one (the index of a draw is not used).
''' </summary>
Friend NotInheritable Class ArenaFixture3

    Public Logs As List(Of ClassVhfLocatorService.RobotLog)
    Public Engine As ClassContestArenaEngine

    ''' <summary>The call of the log the pool is taken from near myLocator.</summary>
    Public Function ChooseCall(myLocator As String) As String
        Return ClassVhfLocatorService.ChooseLog(Logs, myLocator)?.Callsign
    End Function

    ''' <summary>The call of the next caller the engine draws for its pile.</summary>
    Public Function DrawCaller(index As Integer) As String
        Dim persona = DirectCast(GetType(ClassContestArenaEngine).GetMethod("CreateCallerPersona",
            BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Engine, Nothing), QsoPersona)
        Return persona?.Callsign
    End Function

    ''' <summary>The call of the next caller the engine draws, where only stations in range are.</summary>
    Public Function DrawNearCaller(index As Integer) As String
        Return DrawCaller(index)
    End Function

End Class
End Namespace
