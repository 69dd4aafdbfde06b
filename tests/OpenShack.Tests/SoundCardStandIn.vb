Imports NAudio.Wave

''' <summary>Stands in for the sound device: Play hands the player's whole output to Take at once,
''' then reports the playback stopped.</summary>
Friend MustInherit Class SoundCardStandIn
    Implements IWavePlayer

    Private _source As IWaveProvider
    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
    Public Property Volume As Single = 1 Implements IWavePlayer.Volume
    Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
    Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
        Get
            Return _source.WaveFormat
        End Get
    End Property
    Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
        _source = provider
    End Sub
    Public Sub Play() Implements IWavePlayer.Play
        Take(_source)
        RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
    End Sub
    ''' <summary>Reads all that the player gives.</summary>
    Protected MustOverride Sub Take(source As IWaveProvider)
    Public Sub [Stop]() Implements IWavePlayer.Stop
    End Sub
    Public Sub Pause() Implements IWavePlayer.Pause
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
