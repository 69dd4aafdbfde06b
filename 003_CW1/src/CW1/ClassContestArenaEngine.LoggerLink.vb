Imports System.Threading

Namespace CW1

Partial Public Class ClassContestArenaEngine

    ''' <summary>The paddle keys now (its own over, not an echo of the Box's or a logger's keying).</summary>
    Private _paddleKeyingActive As Boolean

    ''' <summary>The paddle started or stopped keying: the own transmitter follows it. An over that
    ''' begins while the Box keys the own message is the Box's echo, and one during a logger's keying
    ''' (or just after it) the logger's: neither keys the transmitter.</summary>
    Private Sub Paddle_KeyingActivityChanged(active As Boolean)
        If active Then Volatile.Write(_paddleOverIsOwnBoxEcho, _router.OwnBoxKeyingRecently)
        If Volatile.Read(_paddleOverIsOwnBoxEcho) OrElse LoggerKeyedRecently Then Return
        _paddleKeyingActive = active
        _userKeyingActive = active
        OwnTxSourceChanged()
    End Sub

End Class

End Namespace
