Imports NAudio.Wave

Namespace CW1

Partial Friend NotInheritable Class ClassArenaBandOutput
	Implements IWavePlayer

	''' <summary>A player for one voice of the band: it plays into this output's mix (see
	''' <see cref="ClassArenaMixerVoice"/>), so a pile-up player's PlaybackFactory can hand it out.</summary>
	Friend Function CreatePlayer() As IWavePlayer
		Return New ClassArenaMixerVoice(Me)
	End Function

	' The output handed out as a player itself plays its input on a voice of its own.
	Private _ownVoice As IWavePlayer

	Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped

	Private Sub InitPlayer(provider As IWaveProvider) Implements IWavePlayer.Init
		_ownVoice?.Dispose()
		_ownVoice = CreatePlayer()
		AddHandler _ownVoice.PlaybackStopped, Sub(s, e) RaiseEvent PlaybackStopped(Me, e)
		_ownVoice.Volume = _playerVolume
		_ownVoice.Init(provider)
	End Sub

	Private Sub PlayPlayer() Implements IWavePlayer.Play
		_ownVoice?.Play()
	End Sub

	Private Sub StopPlayer() Implements IWavePlayer.Stop
		_ownVoice?.Stop()
	End Sub

	Private Sub PausePlayer() Implements IWavePlayer.Pause
	End Sub

	Private ReadOnly Property PlayerState As PlaybackState Implements IWavePlayer.PlaybackState
		Get
			Return If(_ownVoice Is Nothing, PlaybackState.Stopped, _ownVoice.PlaybackState)
		End Get
	End Property

	Private _playerVolume As Single = 1.0F
	Private Property PlayerVolume As Single Implements IWavePlayer.Volume
		Get
			Return _playerVolume
		End Get
		Set(value As Single)
			_playerVolume = value
			If _ownVoice IsNot Nothing Then _ownVoice.Volume = value
		End Set
	End Property

	Private ReadOnly Property PlayerFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
		Get
			Return WaveFormat
		End Get
	End Property

End Class
End Namespace
