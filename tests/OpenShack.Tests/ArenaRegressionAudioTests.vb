''' <summary>The DX Arena regression pieces of the band audio and its output: the band mix, the
''' player, the AGC and the per-slot band context (one Fact a piece, run as
''' <see cref="ArenaRegressionTests"/> runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece2()
        RunPiece("2")
    End Sub

    <Fact>
    Public Sub Piece18()
        RunPiece("18")
    End Sub

    <Fact>
    Public Sub Piece17()
        RunPiece("17")
    End Sub

    <Fact>
    Public Sub Piece26()
        RunPiece("26")
    End Sub

End Class
