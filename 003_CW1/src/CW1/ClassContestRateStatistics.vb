Namespace CW1

''' <summary>A session's QSO rates as of a moment: the time run and the rate of the last five minutes.</summary>
Public Class ClassContestRateStatistics

    Private ReadOnly _asOfUtc As DateTime
    Private ReadOnly _qsoTimes As DateTime()

    Public Sub New(startUtc As DateTime, asOfUtc As DateTime, qsoTimesUtc As DateTime(), cleanQsoTimesUtc As DateTime())
        _asOfUtc = asOfUtc
        _qsoTimes = If(qsoTimesUtc, New DateTime() {})
        CleanQsoTimesUtc = If(cleanQsoTimesUtc, New DateTime() {})
        Elapsed = If(asOfUtc > startUtc, asOfUtc - startUtc, TimeSpan.Zero)
    End Sub

    Public ReadOnly Property Elapsed As TimeSpan
    Public ReadOnly Property CleanQsoTimesUtc As DateTime()

    ''' <summary>QSOs per hour over the last five minutes (or the time run, when shorter).</summary>
    Public ReadOnly Property FiveMinuteRate As Integer
        Get
            Dim window = TimeSpan.FromMinutes(Math.Min(5.0, Math.Max(1.0, Elapsed.TotalMinutes)))
            Dim n = _qsoTimes.Count(Function(t) t <= _asOfUtc AndAlso _asOfUtc - t <= window)
            Return CInt(Math.Round(n * 60.0 / window.TotalMinutes))
        End Get
    End Property

End Class

End Namespace
