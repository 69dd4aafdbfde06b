' Holds one run's peak and starting WPM, score and per-token WPM series.
Namespace CW1
Friend Class ClassCwSummitGhostRecord

    Public Property PeakWpm As Integer
    Public Property Score As Integer

    Public Property StartWpm As Integer

    Public Property WpmSeries As List(Of Integer)

End Class
End Namespace
