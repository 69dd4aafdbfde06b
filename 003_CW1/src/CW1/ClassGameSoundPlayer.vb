Imports System.Threading

Namespace CW1
''' <summary>The short feedback sounds of the games, played on the PC audio output.</summary>
Public Module ClassGameSoundPlayer

    Public Enum FeedbackSound
        Miss
    End Enum

    ''' <summary>Plays a feedback sound; a miss is a low 240 ms buzz. Cancelling stops it.</summary>
    Public Async Function PlayFeedbackAsync(sound As FeedbackSound, ct As CancellationToken) As Task
        Dim player As New ClassMorsePlayer With {.Frequency = 220, .Volume = 0.4F}
        Using ct.Register(Sub() player.StopPlayback())
            ' One dash at 15 WPM lasts 240 ms.
            Await player.PlayPatternAsync("-", 15)
        End Using
    End Function
End Module
End Namespace
