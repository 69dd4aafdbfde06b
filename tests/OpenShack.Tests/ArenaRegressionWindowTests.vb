''' <summary>The DX Arena regression pieces of the window: its waterfall, entry line, auto-log,
''' debrief, style list and free text (one Fact a piece, run as <see cref="ArenaRegressionTests"/>
''' runs its own).</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece6()
        RunPiece("6")
    End Sub

    <Fact>
    Public Sub PieceRuntime()
        RunPiece("Runtime")
    End Sub

End Class
