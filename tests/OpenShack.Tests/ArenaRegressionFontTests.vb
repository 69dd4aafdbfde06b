''' <summary>The DX Arena regression pieces whose window layout rests on the default font the
''' windows were laid out for (stubs/fonts/fonts.conf; one Fact a piece, run as
''' <see cref="ArenaRegressionTests"/> runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece9()
        RunPiece("9")
    End Sub

End Class
