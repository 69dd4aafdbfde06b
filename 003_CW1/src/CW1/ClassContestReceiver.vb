Imports System.Threading
Imports NAudio.Wave

Namespace CW1
Public NotInheritable Class ContestMinuteActivity

    ''' <summary>Minute index.</summary>
    Public ReadOnly Property Number As Integer
    ''' <summary>All received QSOs in that minute.</summary>
    Public ReadOnly Property Qsos As Integer
    ''' <summary>QSOs that decoded cleanly.</summary>
    Public ReadOnly Property CleanQsos As Integer
    ''' <summary>True once the minute has fully elapsed.</summary>
    Public ReadOnly Property IsComplete As Boolean

    Public Sub New(number As Integer, qsos As Integer, cleanQsos As Integer, isComplete As Boolean)
        Me.Number = number
        Me.Qsos = qsos
        Me.CleanQsos = cleanQsos
        Me.IsComplete = isComplete
    End Sub
End Class

''' <summary>
''' The contest's single simulated receiver. Owns the receive chain settings: VFO,
''' center pitch, RIT and filter bandwidth.
''' </summary>
Public NotInheritable Class ClassContestReceiver

    Private _centerHz As Double = 600
    Private _ritHz As Integer
    Private _bandwidthHz As Integer = 500
    Private _vfoHz As Long

    Public Const VfoGlideTauSeconds As Double = 0.06

    ' Monotonic count of VFO jumps, so a display can re-sync and snap its own VFO.
    Private _vfoJumps As Integer

    ''' <summary>Where the operator tuned the VFO.</summary>
    Public Property VfoHz As Long
        Get
            Return Volatile.Read(_vfoHz)
        End Get
        Set(value As Long)
            ' A plain set moves the VFO without bumping the jump counter, so a display can keep
            ' gliding toward the new value instead of snapping.
            Volatile.Write(_vfoHz, value)
        End Set
    End Property

    ''' <summary>Instant retune: pins the VFO and bumps the jump counter.</summary>
    Public Sub JumpVfo(hz As Long)
        Volatile.Write(_vfoHz, hz)
        ' Readers detect a jump by seeing the count differ from the one they last saw.
        Interlocked.Increment(_vfoJumps)
    End Sub

    Friend ReadOnly Property VfoJumps As Integer
        Get
            Return Volatile.Read(_vfoJumps)
        End Get
    End Property

    ''' <summary>Where the receiver is tuned within the VFO, clamped to 100..3000 Hz.</summary>
    Public Property CenterHz As Double
        Get
            Return Volatile.Read(_centerHz)
        End Get
        Set(value As Double)
            ' Out-of-range values are clamped, not rejected.
            Volatile.Write(_centerHz, Math.Max(100, Math.Min(3000, value)))
        End Set
    End Property

    ''' <summary>RIT offset added on top of the center.</summary>
    Public Property RitHz As Integer
        Get
            Return Volatile.Read(_ritHz)
        End Get
        Set(value As Integer)
            Volatile.Write(_ritHz, value)
        End Set
    End Property

    Public Property BandwidthHz As Integer
        Get
            Return Volatile.Read(_bandwidthHz)
        End Get
        Set(value As Integer)
            ' Out-of-range values are clamped to 50..2000 Hz.
            Volatile.Write(_bandwidthHz, Math.Max(50, Math.Min(2000, value)))
        End Set
    End Property

    ''' <summary>Opens the receive chain onto a mono baseband source.</summary>
    Public Function CreateStage(source As ISampleProvider, Optional vfoAtStartHz As Long = 0, Optional stationOffsetHz As Integer = 0, Optional renderPitchHz As Double = 0) As ISampleProvider
        ' A null or non-mono source is handed back unfiltered, so callers get no receiver
        ' filtering in that case.
        If source Is Nothing OrElse source.WaveFormat.Channels <> 1 Then Return source
        Return New ContestReceiverSampleProvider(source, Me, vfoAtStartHz, stationOffsetHz, renderPitchHz)
    End Function

    ''' <summary>The passband gain for a baseband signal offset from the center, including RIT.</summary>
    Public Function PassbandGain(pitchOffsetHz As Double, Optional sampleRate As Integer = 44100) As Double
        ' RIT shifts the signal's offset before the gain is computed, so changing RIT moves the
        ' passband as seen by every signal.
        Return RxLowPass.Gain(pitchOffsetHz + RitHz, BandwidthHz, sampleRate)
    End Function

    ''' <summary>The frequency edge that full-band noise is measured over.</summary>
    Public Shared Function StopbandEdgeHz(bandwidthHz As Integer) As Double
        Return RxLowPass.StopbandEdgeHz(bandwidthHz)
    End Function

    ''' <summary>How much of a signal at the given baseband offset lands in the noise
    ''' measurement band: 1 inside the edge, 0 past 1.2 times the edge, and a cosine
    ''' taper in between.</summary>
    Public Shared Function StopbandShare(basebandHz As Double, bandwidthHz As Integer, Optional sampleRate As Integer = 44100) As Double
        Dim edge = RxLowPass.StopbandEdgeHz(bandwidthHz)
        Dim wheelEnd = 1.2 * edge
        ' The sign is dropped, so offsets below and above zero are treated the same.
        Dim d = Math.Abs(basebandHz)
        If d <= edge Then Return 1
        If d >= wheelEnd Then Return 0
        ' Raised-cosine taper from 1 at the edge down to 0 at 1.2 times the edge. For example, a
        ' signal at 1.1 times the edge gets 0.5 * (1 + cos(pi/2)) = 0.5.
        Return 0.5 * (1 + Math.Cos(Math.PI * (d - edge) / (wheelEnd - edge)))
    End Function

End Class
End Namespace
