Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
''' <summary>
''' A PC sidetone that keeps its output open while it runs and plays the key segments queued on
''' it in real time: a tone at FrequencyHz while the key is down, silence while it is up, with
''' 5 ms ramps at the edges. The output is the device named by OutputDeviceId / OutputDeviceName,
''' else the PC audio output.
''' </summary>
Friend Class ClassPcSidetoneOutput
    Private Const SampleRate As Integer = 44100
    Private Const RampFrames As Integer = 220

    Public Event StatusChanged(message As String)

    Private ReadOnly _name As String
    Private ReadOnly _sync As New Object
    Private ReadOnly _segments As New Queue(Of (KeyDown As Boolean, Frames As Long))
    Private _keyDown As Boolean
    Private _remaining As Long
    Private _envelope As Double
    Private _phase As Double
    Private _output As IWavePlayer

    Public Property FrequencyHz As Double = 600.0
    Public Property Volume As Single = 0.5F
    Public Property OutputDeviceId As String = ""
    Public Property OutputDeviceName As String = ""

    Public Sub New(name As String)
        _name = name
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _output IsNot Nothing
        End Get
    End Property

    Public Sub Start()
        Dim output As IWavePlayer = Nothing
        SyncLock _sync
            If _output IsNot Nothing Then Return
            Try
                Dim device = New ClassRemoteAudioDeviceService().ResolveDevice(DataFlow.Render, OutputDeviceId, OutputDeviceName)
                If device Is Nothing Then device = ClassPCAudioOutput.GetRenderDevice()
                output = If(device IsNot Nothing, New WasapiOut(device, AudioClientShareMode.Shared, True, 30),
                            CType(New WaveOutEvent With {.DesiredLatency = 60, .NumberOfBuffers = 3}, IWavePlayer))
                AddHandler output.PlaybackStopped, AddressOf Output_PlaybackStopped
                output.Init(New SampleToWaveProvider(New ToneSource(Me)))
                output.Play()
                _output = output
            Catch ex As Exception
                output?.Dispose()
                RaiseEvent StatusChanged($"{_name}: no audio output ({ex.Message}).")
                Return
            End Try
        End SyncLock
        RaiseEvent StatusChanged($"{_name}: playing on {If(String.IsNullOrEmpty(OutputDeviceName), "the PC audio output", OutputDeviceName)}.")
    End Sub

    Public Sub [Stop]()
        Dim output As IWavePlayer
        SyncLock _sync
            output = _output
            _output = Nothing
        End SyncLock
        Reset()
        If output Is Nothing Then Return
        RemoveHandler output.PlaybackStopped, AddressOf Output_PlaybackStopped
        output.Stop()
        output.Dispose()
    End Sub

    ''' <summary>Drops the queued segments and lets the key up.</summary>
    Public Sub Reset()
        SyncLock _segments
            _segments.Clear()
            _keyDown = False
            _remaining = 0
        End SyncLock
    End Sub

    Public Sub EnqueueSegment(keyDown As Boolean, durationMs As Double)
        If durationMs <= 0 Then Return
        SyncLock _segments
            _segments.Enqueue((keyDown, CLng(durationMs * SampleRate / 1000.0)))
        End SyncLock
    End Sub

    Private Sub Output_PlaybackStopped(sender As Object, e As StoppedEventArgs)
        SyncLock _sync
            If _output IsNot sender Then Return
            _output = Nothing
        End SyncLock
        DirectCast(sender, IWavePlayer).Dispose()
        RaiseEvent StatusChanged($"{_name}: audio output stopped{If(e.Exception Is Nothing, "", " (" & e.Exception.Message & ")")}.")
    End Sub

    ''' <summary>The tone of the queued segments, as the output reads it.</summary>
    Private NotInheritable Class ToneSource
        Implements ISampleProvider
        Private ReadOnly _owner As ClassPcSidetoneOutput

        Friend Sub New(owner As ClassPcSidetoneOutput)
            _owner = owner
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(SampleRate, 1) Implements ISampleProvider.WaveFormat

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim o = _owner
            Dim stepPhase = 2 * Math.PI * o.FrequencyHz / SampleRate
            Dim volume = Clamp(o.Volume, 0F, 1.0F)
            SyncLock o._segments
                For i = 0 To count - 1
                    If o._remaining <= 0 Then
                        If o._segments.Count > 0 Then
                            Dim segment = o._segments.Dequeue()
                            o._keyDown = segment.KeyDown
                            o._remaining = segment.Frames
                        Else
                            o._keyDown = False
                        End If
                    End If
                    o._remaining -= 1
                    o._envelope = If(o._keyDown, Math.Min(1.0, o._envelope + 1.0 / RampFrames), Math.Max(0.0, o._envelope - 1.0 / RampFrames))
                    o._phase = (o._phase + stepPhase) Mod (2 * Math.PI)
                    buffer(offset + i) = CSng(Math.Sin(o._phase) * o._envelope * volume)
                Next
            End SyncLock
            Return count
        End Function
    End Class
End Class
End Namespace
