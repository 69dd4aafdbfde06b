' Holds the results of transmit timing measurements as plain settable properties. Each
' TxTimingStatistics carries a name, a sample count, a mean and a mean absolute deviation in
' microseconds, and derives their ratio. TxTimingMeasurements gathers such statistics in a list
' together with an availability flag and a status message.
Namespace CW1
Public Class TxTimingStatistics
    Private _Name As String
    Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _SampleCount As Integer
    Public Property SampleCount As Integer
        Get
            Return _SampleCount
        End Get
        Set(value As Integer)
            _SampleCount = value
        End Set
    End Property

    Private _MeanMicroseconds As Double
    Public Property MeanMicroseconds As Double
        Get
            Return _MeanMicroseconds
        End Get
        Set(value As Double)
            _MeanMicroseconds = value
        End Set
    End Property

    Private _MeanAbsoluteDeviationMicroseconds As Double
    Public Property MeanAbsoluteDeviationMicroseconds As Double
        Get
            Return _MeanAbsoluteDeviationMicroseconds
        End Get
        Set(value As Double)
            _MeanAbsoluteDeviationMicroseconds = value
        End Set
    End Property

    Public ReadOnly Property RelativeDeviation As Double
        Get
            ' Written as Not (> 0.0) so that a zero, negative or NaN mean all return 0.0 instead
            ' of dividing; for example, a mean of 200 with a deviation of 30 gives 0.15.
            If Not (MeanMicroseconds > 0.0) Then
                Return 0.0
            End If
            Return MeanAbsoluteDeviationMicroseconds / MeanMicroseconds
        End Get
    End Property
End Class
Public Class TxTimingMeasurements
    Private _TimingAvailable As Boolean
    Public Property TimingAvailable As Boolean
        Get
            Return _TimingAvailable
        End Get
        Set(value As Boolean)
            _TimingAvailable = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list, so callers can add to it without assigning one first.
    ''' </summary>
    Private _Statistics As New List(Of TxTimingStatistics)
    Public Property Statistics As List(Of TxTimingStatistics)
        Get
            Return _Statistics
        End Get
        Set(value As List(Of TxTimingStatistics))
            _Statistics = value
        End Set
    End Property

    ''' <summary>
    ''' Until it is set, this text stands beside a TimingAvailable that starts as False.
    ''' </summary>
    Private _TimingStatus As String = "No timing recording available."
    Public Property TimingStatus As String
        Get
            Return _TimingStatus
        End Get
        Set(value As String)
            _TimingStatus = value
        End Set
    End Property
End Class
End Namespace
