Namespace CW1

''' <summary>A session's QSO rates as of a moment: the time run, the rates of the last five minutes
''' and the last minute, the run's averages and its QSOs, all and clean (no dupes).</summary>
Public Class ClassContestRateStatistics

    Private ReadOnly _asOfUtc As DateTime
    Private ReadOnly _qsoTimes As DateTime()

    Public Sub New(startUtc As DateTime, asOfUtc As DateTime, qsoTimesUtc As DateTime(), cleanQsoTimesUtc As DateTime())
        _asOfUtc = asOfUtc
        _qsoTimes = If(qsoTimesUtc, New DateTime() {})
        Me.CleanQsoTimesUtc = If(cleanQsoTimesUtc, New DateTime() {})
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

    ''' <summary>QSOs per hour over the last minute.</summary>
    Public ReadOnly Property OneMinuteRate As Integer
        Get
            Return 60 * _qsoTimes.Count(Function(t) t <= _asOfUtc AndAlso _asOfUtc - t <= TimeSpan.FromMinutes(1))
        End Get
    End Property

    Public ReadOnly Property QsoCount As Integer
        Get
            Return _qsoTimes.Length
        End Get
    End Property

    Public ReadOnly Property CleanQsoCount As Integer
        Get
            Return CleanQsoTimesUtc.Length
        End Get
    End Property

    ''' <summary>QSOs per hour over the time run (at least a minute), all or the clean ones.</summary>
    Public Function AverageRate(clean As Boolean) As Integer
        Return CInt(If(clean, CleanQsoCount, QsoCount) / Math.Max(1.0 / 60.0, Elapsed.TotalHours))
    End Function

End Class

End Namespace
