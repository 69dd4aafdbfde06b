''' <summary>The DX Arena regression pieces of the engine: bands, callers, pile-ups, scoring,
''' contests (one Fact a piece, run as <see cref="ArenaRegressionTests"/> runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece3()
        RunPiece("3")
    End Sub

    <Fact>
    Public Sub Piece4()
        RunPiece("4")
    End Sub

    <Fact>
    Public Sub Piece7()
        RunPiece("7")
    End Sub

    <Fact>
    Public Sub Piece12()
        RunPiece("12")
    End Sub

    <Fact>
    Public Sub Piece15()
        RunPiece("15")
    End Sub

End Class
