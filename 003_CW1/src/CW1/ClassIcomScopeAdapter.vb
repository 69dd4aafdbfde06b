Imports System.Drawing

Namespace CW1
''' <summary>
''' The client's view of an Icom scope: it builds the CI-V scope commands (handed to a send
''' action, which relays them to the host), decodes the scope and frequency frames that come back,
''' and shows the sweeps the host relays while the scope is started.
''' </summary>
Public Class ClassIcomScopeAdapter
    Implements IRadioScopeAdapter, IRemoteScopeSink

    Private Const Controller As Byte = &HE0
    Private ReadOnly _model As String
    Private ReadOnly _address As Byte
    Private ReadOnly _send As Action(Of Byte())
    Private ReadOnly _parser As New ClassIcomCivParser()
    Private WithEvents _main As New ClassIcomSpectrumProcessor()
    Private WithEvents _subScope As New ClassIcomSpectrumProcessor()
    Private _running As Boolean
    Private _receiver As Byte
    Private _lastVfoHz As Long
    Private _reportRequested As Boolean

    Public Event SweepCompleted(ByVal sweep As ClassSpectrumSweep) Implements IRadioScopeAdapter.SweepCompleted
    Public Event VfoChanged(ByVal frequencyHz As Long) Implements IRadioScopeAdapter.VfoChanged
    Public Event StatusChanged(ByVal text As String, ByVal color As Color) Implements IRadioScopeAdapter.StatusChanged

    Public Sub New(modelName As String, address As Byte, send As Action(Of Byte()))
        _model = modelName
        _address = address
        _send = send
    End Sub

    Public ReadOnly Property VendorName As String Implements IRadioScopeAdapter.VendorName
        Get
            Return "Icom"
        End Get
    End Property

    Public ReadOnly Property ModelName As String Implements IRadioScopeAdapter.ModelName
        Get
            Return _model
        End Get
    End Property

    Public ReadOnly Property DataPoints As Integer Implements IRadioScopeAdapter.DataPoints
        Get
            Return 689
        End Get
    End Property

    Public ReadOnly Property MaxAmplitude As Integer Implements IRadioScopeAdapter.MaxAmplitude
        Get
            Return 200
        End Get
    End Property

    Public ReadOnly Property SupportsPowerOn As Boolean Implements IRadioScopeAdapter.SupportsPowerOn
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsBandwidthChange As Boolean Implements IRadioScopeAdapter.SupportsBandwidthChange
        Get
            Return False
        End Get
    End Property

    Private Sub Send(command As Byte, ParamArray data As Byte())
        _send(New Byte() {&HFE, &HFE, _address, Controller, command}.Concat(data).Concat({CByte(&HFD)}).ToArray())
    End Sub

    ''' <summary>Switches the scope and its data output on and shows the sweeps.</summary>
    Public Sub StartScope() Implements IRadioScopeAdapter.StartScope
        _running = True
        RaiseEvent StatusChanged($"{_model} scope on", Color.LimeGreen)
        Send(&H27, &H10, &H1)
        Send(&H27, &H11, &H1)
    End Sub

    ''' <summary>Stops showing sweeps; the scope stays on, which only the radio's own console may change.</summary>
    Public Sub StopScope() Implements IRadioScopeAdapter.StopScope
        _running = False
        RaiseEvent StatusChanged($"{_model} scope paused", Color.Gray)
    End Sub

    Public Sub PowerOn() Implements IRadioScopeAdapter.PowerOn
    End Sub

    Public Sub SetBandwidth(ByVal bandwidthHz As Integer) Implements IRadioScopeAdapter.SetBandwidth
    End Sub

    Public Sub TuneTo(ByVal frequencyHz As Long) Implements IRadioScopeAdapter.TuneTo
        Send(&H5, ClassIcomSpectrumProcessor.EncodeBcdFrequency(frequencyHz))
    End Sub

    ''' <summary>The scope mode (27 14) of the receiver of the last sweep.</summary>
    Public Sub SetScopeMode(mode As ScopeMode)
        Send(&H27, &H14, _receiver, CByte(mode))
    End Sub

    ''' <summary>The fixed-edge set 1 to 4 (27 16).</summary>
    Public Sub SelectScopeEdge(edge As Integer)
        Send(&H27, &H16, _receiver, CByte(edge))
    End Sub

    Public Sub RequestScopeEdgeRead()
        Send(&H27, &H16, _receiver)
    End Sub

    ''' <summary>Asks for the frequency; the answer is reported even when it has not changed.</summary>
    Public Sub RequestFrequencyReport()
        _reportRequested = True
        Send(&H3)
    End Sub

    ''' <summary>A sweep the host decoded and relayed.</summary>
    Public Sub PushRelayedSweep(sweep As ClassSpectrumSweep)
        If sweep Is Nothing Then Return
        _receiver = CByte(sweep.ScopeIndex)
        If _running Then RaiseEvent SweepCompleted(sweep)
    End Sub

    ''' <summary>CI-V bytes of the radio: scope data and frequency answers.</summary>
    Public Sub HandleInboundBytes(ByVal data As Byte()) Implements IRemoteScopeSink.HandleInboundBytes
        For Each frame In _parser.ProcessBytes(data)
            If frame.SourceAddress <> _address Then Continue For
            If frame.Command = &H27 AndAlso frame.SubCommand = &H0 AndAlso frame.Data.Length >= 3 Then
                If frame.Data(0) = 0 Then _main.ProcessFrame(frame) Else _subScope.ProcessFrame(frame)
            ElseIf (frame.Command = &H0 OrElse frame.Command = &H3) AndAlso frame.RawFrame.Length = 11 Then
                Dim hz = ClassIcomSpectrumProcessor.DecodeBcdFrequency(frame.RawFrame, 5)
                If hz = _lastVfoHz AndAlso Not _reportRequested Then Continue For
                _lastVfoHz = hz
                _reportRequested = False
                RaiseEvent VfoChanged(hz)
            End If
        Next
    End Sub

    Private Sub OnSweep(sweep As ClassSpectrumSweep) Handles _main.SweepCompleted, _subScope.SweepCompleted
        _receiver = CByte(sweep.ScopeIndex)
        If _running Then RaiseEvent SweepCompleted(sweep)
    End Sub
End Class
End Namespace
