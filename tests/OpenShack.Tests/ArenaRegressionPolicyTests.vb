''' <summary>The DX Arena regression pieces of the station policy, QRM, propagation and the pool.</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece14()
        RunPiece("14")
    End Sub

    <Fact>
    Public Sub Piece28()
        RunPiece("28")
    End Sub

End Class
