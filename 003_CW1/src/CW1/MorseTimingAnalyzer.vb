Namespace CW1
''' <summary>
''' Groups measured mark or pause lengths (µs) into clusters, and holds the dot and
''' dash lengths the decoder last settled on.
''' </summary>
Public Class MorseTimingAnalyzer
    Public Property LastDotLength As Long
    Public Property LastDashLength As Long

    ''' <summary>
    ''' One-dimensional k-means: returns k clusters as (mean, standard deviation, count),
    ''' shortest mean first. The means start spread over the sorted readings; a cluster
    ''' that loses all readings keeps its mean with a count of 0.
    ''' </summary>
    Public Function KMeans1D(values As IList(Of Long), k As Integer) As List(Of (Double, Double, Integer))
        Dim result As New List(Of (Double, Double, Integer))
        If values Is Nothing OrElse values.Count = 0 OrElse k <= 0 Then Return result
        Dim sorted = values.Select(Function(v) CDbl(v)).OrderBy(Function(v) v).ToList()
        Dim n As Integer = sorted.Count
        Dim means(k - 1) As Double
        For c As Integer = 0 To k - 1
            means(c) = sorted(Math.Min(n - 1, CInt(Math.Round((c + 0.5) * n / k - 0.5))))
        Next
        Dim owner(n - 1) As Integer
        For iteration As Integer = 1 To 50
            Dim changed As Boolean = False
            For i As Integer = 0 To n - 1
                Dim best As Integer = 0
                For c As Integer = 1 To k - 1
                    If Math.Abs(sorted(i) - means(c)) < Math.Abs(sorted(i) - means(best)) Then best = c
                Next
                If owner(i) <> best Then
                    owner(i) = best
                    changed = True
                End If
            Next
            For c As Integer = 0 To k - 1
                Dim cluster As Integer = c
                Dim members = Enumerable.Range(0, n).Where(Function(i) owner(i) = cluster).Select(Function(i) sorted(i)).ToList()
                If members.Count > 0 Then means(c) = members.Average()
            Next
            If Not changed Then Exit For
        Next
        For c As Integer = 0 To k - 1
            Dim cluster As Integer = c
            Dim members = Enumerable.Range(0, n).Where(Function(i) owner(i) = cluster).Select(Function(i) sorted(i)).ToList()
            Dim mean As Double = means(c)
            Dim deviation As Double = If(members.Count > 0, Math.Sqrt(members.Average(Function(v) (v - mean) * (v - mean))), 0)
            result.Add((mean, deviation, members.Count))
        Next
        Return result.OrderBy(Function(r) r.Item1).ToList()
    End Function
End Class
End Namespace
