Namespace CW1
''' <summary>
''' Fixture members of the DX Arena regression pieces of the engine that the pieces use and no
''' piece declares.
''' </summary>
Partial Module TestDxArenaRegression

    Partial Friend NotInheritable Class PcOutputProbe
        Public Players As New List(Of ControlledWavePlayer)
    End Class

End Module
End Namespace
