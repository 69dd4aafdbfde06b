Namespace CW1
''' <summary>The contest generator's bounds on the random shares it draws (where runners go when
''' they leave their frequency).</summary>
Friend NotInheritable Class ClassContestGenerator

    Private Sub New()
    End Sub

    ''' <summary>The least tolerance on a drawn share: five points.</summary>
    Friend Shared Function StayOnBandFloor() As Double
        Return 0.05
    End Function

    ''' <summary>True when <paramref name="count"/> of <paramref name="total"/> draws lies within
    ''' the bounds of the expected <paramref name="share"/>: three standard deviations of the
    ''' binomial draw, at least <paramref name="floor"/>.</summary>
    Friend Shared Function IsWithinBoundedDistribution(count As Integer, total As Integer, floor As Double, share As Double) As Boolean
        If total <= 0 Then Return False
        Dim tolerance = Math.Max(floor, 3.0 * Math.Sqrt(share * (1.0 - share) / total))
        Return Math.Abs(CDbl(count) / total - share) <= tolerance
    End Function

End Class
End Namespace
