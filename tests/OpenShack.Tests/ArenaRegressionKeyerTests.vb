''' <summary>The DX Arena regression pieces of the own keyer and the runs it keys.</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece23()
        RunPiece("23")
    End Sub

    <Fact>
    Public Sub Piece24()
        RunPiece("24")
    End Sub

    <Fact>
    Public Sub Piece25()
        RunPiece("25")
    End Sub

End Class
