Imports NAudio.CoreAudioApi

Namespace CW1

Partial Friend NotInheritable Class ClassArenaBandOutput

	''' <summary>An output that plays on the device <paramref name="device"/> gives (Nothing: the
	''' default WaveOut device), reopened from it when the device stops.</summary>
	Friend Sub New(device As Func(Of MMDevice))
		Me.New()
		_reopenDevice = device
		_feed = New DeviceFeed(Output, LatencyMs)
		Try
			OpenPlayer(If(device IsNot Nothing, device(), Nothing))
		Catch ex As Exception
			_OpenProblem = ex.Message
		End Try
	End Sub

End Class
End Namespace
