Namespace CW1
''' <summary>
''' Test fixture of the DX Arena regression pieces (VHF pool): a near and a far station of the
''' fixture's engine, and their levels as the engine rolls them (the index of a roll is not used).
''' </summary>
Friend NotInheritable Class ArenaSessionDriver

    Public Fixture As ArenaFixture3
    Public NearPersona As QsoPersona
    Public FarPersona As QsoPersona

    Public Function NearLevel(index As Integer) As Double
        Return Fixture.Engine.VhfCallerLevel(NearPersona, False).Value.Item1
    End Function

    Public Function FarLevel(index As Integer) As Double
        Return Fixture.Engine.VhfCallerLevel(FarPersona, False).Value.Item1
    End Function

End Class
End Namespace
