''' <summary>The DX Arena regression pieces of QSO mode: the simulated operator's conversation
''' rules (one Fact a piece, run as <see cref="ArenaRegressionTests"/> runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece16()
        RunPiece("16")
    End Sub

    <Fact>
    Public Sub Piece19()
        RunPiece("19")
    End Sub

    <Fact>
    Public Sub Piece20()
        RunPiece("20")
    End Sub

    <Fact>
    Public Sub Piece21()
        RunPiece("21")
    End Sub

    <Fact>
    Public Sub Piece36()
        RunPiece("36")
    End Sub

End Class
