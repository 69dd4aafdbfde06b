Namespace CW1
''' <summary>
''' Event data emitted when a callsign attempt ends. Contains the attempt number,
''' the score and the best WPM value of the attempt.
''' </summary>
Public Class RufzXPAttemptCompletedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' All three values stay 0 unless the raiser sets them.
    ''' </summary>
    Public Property Attempt As Integer = 0

    Public Property Score As Integer = 0

    Public Property BestWPM As Integer = 0
End Class
End Namespace
