Imports NAudio.Wave

Namespace CW1

Partial Friend NotInheritable Class ClassArenaBandOutput

	''' <summary>A player for one voice of the band: it plays into this output's mix (see
	''' <see cref="ClassArenaMixerVoice"/>), so a pile-up player's PlaybackFactory can hand it out.</summary>
	Friend Function CreatePlayer() As IWavePlayer
		Return New ClassArenaMixerVoice(Me)
	End Function

End Class
End Namespace
