Option Strict On
Option Explicit On

Namespace CW1
    ''' <summary>
    ''' The time keeper behind the wall-clock readout: plain UTC when nothing is seeded, or a
    ''' simulated clock seeded with an hour and/or a month that then free-runs from the moment it
    ''' was created. The underlying time function is injectable so that the arithmetic is testable
    ''' without the real clock.
    ''' </summary>
    Public NotInheritable Class ClassArenaClock
        ''' <summary>The simulated hour the clock was seeded with, or Nothing for real time.</summary>
        Public ReadOnly Property OverrideHour As Integer?
        ''' <summary>The simulated month the clock was seeded with, or Nothing for real time.</summary>
        Public ReadOnly Property OverrideMonth As Integer?

        Private ReadOnly _startedRealUtc As DateTime
        Private ReadOnly _startedSimUtc As DateTime
        Private ReadOnly _now As Func(Of DateTime)

        Public Sub New(Optional overrideHour As Integer? = Nothing,
                       Optional overrideMonth As Integer? = Nothing, Optional now As Func(Of DateTime) = Nothing)
            _now = If(now, Function() DateTime.UtcNow)
            ' The hour is clamped to 0-23, e.g. 25 becomes 23 and -3 becomes 0.
            Me.OverrideHour = If(overrideHour Is Nothing, CType(Nothing, Integer?),
                                 Math.Max(0, Math.Min(23, CInt(overrideHour))))
            ' The month is clamped to 1-12.
            Me.OverrideMonth = If(overrideMonth Is Nothing, CType(Nothing, Integer?),
                                  Math.Max(1, Math.Min(12, CInt(overrideMonth))))
            ' Both start points are taken once; after that the simulated time advances at the real
            ' rate.
            _startedRealUtc = _now()
            _startedSimUtc = StartFor(_startedRealUtc, Me.OverrideHour, Me.OverrideMonth)
        End Sub

        ''' <summary>True when either an hour or a month is seeded.</summary>
        Public ReadOnly Property IsOverridden As Boolean
            Get
                Return OverrideHour IsNot Nothing OrElse OverrideMonth IsNot Nothing
            End Get
        End Property

        ''' <summary>The current simulated UTC time, or plain UTC when nothing is seeded.</summary>
        Public ReadOnly Property UtcNow As DateTime
            Get
                ' Seeded with hour 9 at real 14:20, the clock reads 09:00, and ten real minutes
                ' later 09:10.
                Return If(Not IsOverridden, _now(), _startedSimUtc + (_now() - _startedRealUtc))
            End Get
        End Property

        ''' <summary>The clock readout, for instance "09:30Z APR".</summary>
        Public Function Readout() As String
            Return Format(UtcNow)
        End Function

        ''' <summary>Format a UTC time as the clock readout, for instance "09:30Z APR".</summary>
        Public Shared Function Format(utc As DateTime) As String
            ' The escaped colon stays a literal colon whatever the culture's time separator.
            Return $"{utc:HH\:mm}Z {MonthName(utc.Month)}"
        End Function

        ''' <summary>Three letter month name for a 1-12 month, upper cased.</summary>
        Public Shared Function MonthName(month As Integer) As String
            ' Out-of-range months are clamped rather than throwing: 0 gives JAN and 13 gives DEC.
            Return New String() {"JAN", "FEB", "MAR", "APR", "MAY", "JUN",
                                 "JUL", "AUG", "SEP", "OCT", "NOV", "DEC"}(CInt(
                                 Math.Max(1, Math.Min(12, month))) - 1)
        End Function

        ''' <summary>The UTC moment a simulation seeded with this hour and/or month begins at.</summary>
        Private Shared Function StartFor(real As DateTime, hour As Integer?, month As Integer?) As DateTime
            If hour Is Nothing AndAlso month Is Nothing Then Return real
            Dim m = If(month Is Nothing, real.Month, CInt(month))
            ' A seeded month starts on the 15th, which exists in every month; e.g. real 31 January
            ' seeded FEB gives 15 February. The year is always the real one.
            Dim d = If(month Is Nothing, Math.Min(real.Day, DateTime.DaysInMonth(real.Year, m)), 15)
            Dim h = If(hour Is Nothing, real.Hour, CInt(hour))
            ' A seeded hour starts on the full hour.
            Dim mi = If(hour Is Nothing, real.Minute, 0)
            Return New DateTime(real.Year, m, d, h, mi, 0, DateTimeKind.Utc)
        End Function
    End Class
End Namespace
