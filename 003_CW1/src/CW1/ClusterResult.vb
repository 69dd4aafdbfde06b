' Holds one cluster's mean, variance and count as settable properties, all three set by the
' constructor.
Namespace CW1
Public Class ClusterResult
    Property Mean As Double
    Property Variance As Double
    Property Count As Integer

    Public Sub New(mean As Double, variance As Double, count As Integer)
        Me.Mean = mean
        Me.Variance = variance
        Me.Count = count
    End Sub
End Class
End Namespace
