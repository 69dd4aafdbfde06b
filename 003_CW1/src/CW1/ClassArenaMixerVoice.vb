' Makes an NAudio IWavePlayer that, instead of owning a device, adds its wrapped sample input as a
' voice on a shared ClassArenaBandOutput. Init or InitSample must run before Play, because Play
' does nothing without an input. Play adds the voice and Stop removes it, and the output's
' InputEnded event marks it stopped once that voice finishes. Pause does nothing.
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
Friend NotInheritable Class ClassArenaMixerVoice
    Implements IWavePlayer

    Private ReadOnly _output As ClassArenaBandOutput
    Private _input As ISampleProvider
    Private _state As PlaybackState = PlaybackState.Stopped
    Private _stoppedRaised As Integer
    Private _volume As Single = 1
    Private _volumeProvider As VolumeSampleProvider

    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped

    Friend Sub New(output As ClassArenaBandOutput)
        _output = output
        ' Dispose removes this handler, so a disposed voice no longer reacts to the output's
        ' events.
        AddHandler _output.InputEnded, AddressOf OnInputEnded
    End Sub

    Friend Sub InitSample(provider As ISampleProvider)
        ' Applies the stored volume, so a Volume set before Init still takes effect.
        _volumeProvider = New VolumeSampleProvider(provider) With {.Volume = _volume}
        _input = _volumeProvider
    End Sub

    Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
        _volumeProvider = New VolumeSampleProvider(WaveExtensionMethods.ToSampleProvider(provider)) With {.Volume = _volume}
        _input = _volumeProvider
    End Sub

    Public Sub Play() Implements IWavePlayer.Play
        ' Not yet playing therefore add to output
        If _input Is Nothing OrElse _state = PlaybackState.Playing Then Return
        _state = PlaybackState.Playing
        ' If the output refuses the voice, state returns to Stopped and listeners hear at once
        ' that playback ended.
        If Not _output.AddVoice(_input) Then
            _state = PlaybackState.Stopped
            RaiseStoppedOnce()
        End If
    End Sub

    Public Sub Pause() Implements IWavePlayer.Pause
    End Sub

    Public Sub [Stop]() Implements IWavePlayer.Stop
        If _state <> PlaybackState.Playing Then Return
        _state = PlaybackState.Stopped
        _output.RemoveVoice(_input)
        RaiseStoppedOnce()
    End Sub

    ' Only Finish a voice we actually hold
    Private Sub OnInputEnded(input As ISampleProvider)
        ' The output raises InputEnded for every input, so this reference check ignores the ones
        ' this voice does not hold.
        If Not Object.ReferenceEquals(input, _input) Then Return
        _state = PlaybackState.Stopped
        RaiseStoppedOnce()
    End Sub

    Private Sub RaiseStoppedOnce()
        ' The flag is never cleared, so the event fires at most once per instance, for whichever
        ' of a stop, a refused Play or an ended input comes first.
        If Interlocked.Exchange(_stoppedRaised, 1) = 0 Then
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(Nothing))
        End If
    End Sub

    Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
        Get
            Return _state
        End Get
    End Property

    Public Property Volume As Single Implements IWavePlayer.Volume
        Get
            Return _volume
        End Get
        Set(value As Single)
            _volume = value
            ' Updates the live provider, so volume changes apply during playback.
            If _volumeProvider IsNot Nothing Then _volumeProvider.Volume = value
        End Set
    End Property

    Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
        Get
            Return _output.WaveFormat
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler _output.InputEnded, AddressOf OnInputEnded
        ' Removes a still-playing voice without raising PlaybackStopped.
        If _state = PlaybackState.Playing Then
            _state = PlaybackState.Stopped
            _output.RemoveVoice(_input)
        End If
    End Sub

End Class
End Namespace
