''' <summary>The rest of the DX Arena regression pieces of the engine (one Fact a piece, run as
''' <see cref="ArenaRegressionTests"/> runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece8()
        RunPiece("8")
    End Sub

    <Fact>
    Public Sub Piece11()
        RunPiece("11")
    End Sub

    <Fact>
    Public Sub Piece37()
        RunPiece("37")
    End Sub

End Class
