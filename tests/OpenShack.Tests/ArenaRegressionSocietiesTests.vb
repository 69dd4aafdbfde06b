''' <summary>The DX Arena pieces of the contest exchange lists and the station set (one Fact a
''' piece, run as <see cref="ArenaRegressionTests"/> runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece10()
        RunPiece("10")
    End Sub

End Class
