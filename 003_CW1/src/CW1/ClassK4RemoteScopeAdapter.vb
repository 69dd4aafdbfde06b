Imports System.Drawing

Namespace CW1
''' <summary>
''' Companion-side scope adapter for an Elecraft K4.
''' The host performs the spectrum processing and pushes 512-point
''' waveform sweeps to this adapter.  This adapter is therefore only a
''' passive data sink: it renders the pushed sweeps and forwards tuning
''' and bandwidth requests back to the host.  It never talks to the
''' radio directly.
''' </summary>
Public Class ClassK4RemoteScopeAdapter
    Implements IRadioScopeAdapter, IRemoteScopeSink

    ''' <summary>
    ''' NaN means no sweep has been seen yet. StartScope and StopScope leave this value alone, so a
    ''' restart continues from the previous floor.
    ''' </summary>
    Private _floorByte As Double = Double.NaN
    ' Smoothing on the slow-moving noise floor: roughly a 10-sweep
    ' time constant.
    Private Const FloorSmoothing As Double = 0.1

    ''' <summary>
    ''' While a sink is unset, TuneTo and SetBandwidth drop their requests silently.
    ''' </summary>
    Public Property TuneSink As Action(Of Long)
    Public Property BandwidthSink As Action(Of Integer)

    ''' <summary>
    ''' These events are raised synchronously on whichever thread calls StartScope, StopScope or the
    ''' Push methods.
    ''' </summary>
    Public Event SweepCompleted(ByVal sweep As ClassSpectrumSweep) Implements IRadioScopeAdapter.SweepCompleted
    Public Event VfoChanged(ByVal frequencyHz As Long) Implements IRadioScopeAdapter.VfoChanged
    Public Event StatusChanged(ByVal text As String, ByVal color As Color) Implements IRadioScopeAdapter.StatusChanged

    Public ReadOnly Property VendorName As String Implements IRadioScopeAdapter.VendorName
        Get
            Return "Elecraft"
        End Get
    End Property

    Public ReadOnly Property ModelName As String Implements IRadioScopeAdapter.ModelName
        Get
            Return "K4"
        End Get
    End Property

    Public ReadOnly Property DataPoints As Integer Implements IRadioScopeAdapter.DataPoints
        Get
            Return 512
        End Get
    End Property

    Public ReadOnly Property MaxAmplitude As Integer Implements IRadioScopeAdapter.MaxAmplitude
        Get
            Return 200
        End Get
    End Property

    ' Power-on is not available from the companion side.
    Public ReadOnly Property SupportsPowerOn As Boolean Implements IRadioScopeAdapter.SupportsPowerOn
        Get
            Return False
        End Get
    End Property

    ' Bandwidth is changed on the host; requests are only forwarded
    ' through SetBandwidth.
    Public ReadOnly Property SupportsBandwidthChange As Boolean Implements IRadioScopeAdapter.SupportsBandwidthChange
        Get
            Return False
        End Get
    End Property

    Public Sub StartScope() Implements IRadioScopeAdapter.StartScope
        RaiseEvent StatusChanged("Waiting for sweep data from host…", Color.Gray)
    End Sub

    Public Sub StopScope() Implements IRadioScopeAdapter.StopScope
        RaiseEvent StatusChanged("Stopped", Color.Gray)
    End Sub

    ''' <summary>Forward a manual tune request to the host over the data channel.</summary>
    Public Sub TuneTo(ByVal frequencyHz As Long) Implements IRadioScopeAdapter.TuneTo
        Me.TuneSink?.Invoke(frequencyHz)
    End Sub

    Public Sub PowerOn() Implements IRadioScopeAdapter.PowerOn
        ' No-op: the companion app cannot power the K4 on locally.
    End Sub

    ''' <summary>
    ''' Inbound radio bytes have no meaning on the companion side –
    ''' the host handles K4 panadapter sweeps itself.
    ''' </summary>
    Public Sub HandleInboundBytes(ByVal data As Byte()) Implements IRemoteScopeSink.HandleInboundBytes
        ' Intentionally empty.
    End Sub

    ''' <summary>Forward a bandwidth change request to the host.</summary>
    Public Sub SetBandwidth(ByVal bandwidthHz As Integer) Implements IRadioScopeAdapter.SetBandwidth
        Me.BandwidthSink?.Invoke(bandwidthHz)
    End Sub

    ''' <summary>
    ''' Called when the host pushes a sweep: the noise floor is smoothed
    ''' from the median bin and the bins are scaled for display before
    ''' the sweep is raised.
    ''' </summary>
    Public Sub PushSweep(ByVal sweep As ClassSpectrumSweep)
        ' A null or empty sweep is dropped without touching the floor or raising SweepCompleted.
        If sweep Is Nothing OrElse sweep.WaveformData Is Nothing OrElse sweep.WaveformData.Length = 0 Then Return
        Dim med As Integer = ClassK4SpectrumProcessor.MedianBinByte(sweep.WaveformData)
        ' Exponential moving average of the median bin. For example, a floor of 40 and a median of
        ' 60 give 40 + 0.1 × 20 = 42. The first sweep seeds the floor directly.
        _floorByte = If(Double.IsNaN(_floorByte), med, _floorByte + FloorSmoothing * (med - _floorByte))
        ' This replaces the array on the caller's sweep object, so the caller and subscribers see
        ' only the scaled bins afterwards.
        sweep.WaveformData = ClassK4SpectrumProcessor.ScaleBinsForDisplay(sweep.WaveformData, _floorByte)
        RaiseEvent SweepCompleted(sweep)
    End Sub

    ''' <summary>Called when the host pushes a frequency report.</summary>
    Public Sub PushVfo(ByVal frequencyHz As Long)
        RaiseEvent VfoChanged(frequencyHz)
    End Sub

    ''' <summary>Called when the host pushes a status report.</summary>
    Public Sub PushStatus(ByVal text As String, ByVal color As Color)
        RaiseEvent StatusChanged(text, color)
    End Sub

End Class
End Namespace
