Imports CW1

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

    ''' <summary>Piece 33's window half reads the band features, which the CW licence opens: the
    ''' test grants it for its own run only.</summary>
    <Fact>
    Public Sub Piece33()
        Dim prior = FormContestArena.BandLicenseCheck
        FormContestArena.BandLicenseCheck = Function() True
        Try
            RunPiece("33")
        Finally
            FormContestArena.BandLicenseCheck = prior
        End Try
    End Sub

End Class
