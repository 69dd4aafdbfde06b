Imports NAudio.Wave

Namespace CW1

Partial Friend NotInheritable Class ClassArenaBandOutput

	Partial Private NotInheritable Class DeviceFeed

		''' <summary>Pulls the mix for the device. The first pull on a (new) render thread asks for the
		''' "Pro Audio" thread priority once; a pull that comes later than the device buffer counts as
		''' late, with the longest gap and the slowest mix kept for <see cref="TakeReport"/>.</summary>
		Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
			If Not _priorityTried Then
				_priorityTried = True
				Dim text As String
				Try
					Dim taskIndex As UInteger = 0
					text = If(AvSetMmThreadCharacteristics("Pro Audio", taskIndex) <> IntPtr.Zero,
							  "AUDIO THREAD PRIORITY PRO AUDIO", "AUDIO THREAD PRIORITY NOT SET")
				Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
					text = "AUDIO THREAD PRIORITY NOT AVAILABLE"
				End Try
				SyncLock _lock
					_priorityText = text
				End SyncLock
			End If
			Dim startTicks = _clock.ElapsedTicks
			Dim got = _source.Read(buffer, offset, count)
			Dim endTicks = _clock.ElapsedTicks
			Dim mixMs = (endTicks - startTicks) * 1000.0 / Stopwatch.Frequency
			SyncLock _lock
				If _lastReadTicks >= 0 Then
					Dim gapMs = (startTicks - _lastReadTicks) * 1000.0 / Stopwatch.Frequency
					If gapMs > _bufferMs Then
						_lateCount += 1
						_longestGapMs = Math.Max(_longestGapMs, gapMs)
					End If
				End If
				_slowestMixMs = Math.Max(_slowestMixMs, mixMs)
				_lastReadTicks = startTicks
			End SyncLock
			Return got
		End Function

	End Class

End Class

End Namespace
