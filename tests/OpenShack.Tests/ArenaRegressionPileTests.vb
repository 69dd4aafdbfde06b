''' <summary>The DX Arena regression pieces of the band station, the pile-up and the band plan
''' (one Fact a piece, run as <see cref="ArenaRegressionTests"/> runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece31()
        RunPiece("31")
    End Sub

    <Fact>
    Public Sub Piece34()
        RunPiece("34")
    End Sub

End Class
