Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine

    ''' <summary>The waiting pile-up's call after a completed QSO.</summary>
    Private ReadOnly Property AfterQsoPileUp As AfterQsoPileUpCall
        Get
            Return New AfterQsoPileUpCall(Me)
        End Get
    End Property

    ''' <summary>After the QSO's end the callers still waiting call again, unless the operator
    ''' keyed a newer over or took a partner meanwhile.</summary>
    Friend NotInheritable Class AfterQsoPileUpCall
        Private ReadOnly _engine As ClassContestArenaEngine

        Friend Sub New(engine As ClassContestArenaEngine)
            _engine = engine
        End Sub

        Friend Async Function Run(stamp As DateTime, delayMs As Integer, ct As CancellationToken) As Task
            If Not Await ClassArenaQuietWait.Slept(delayMs, ct) Then Return
            Dim e = _engine
            If Not e.IsRunning OrElse ct.IsCancellationRequested OrElse e._lastOwnTxUtc <> stamp OrElse
               e.QsoHasActivePartner OrElse e.QsoUserBusy Then Return
            Dim waiting = e.QsoPileUpSnapshot()
            If waiting.Count = 0 Then Return
            Await e.RaisePileUpAsync(waiting, 0, e._cfg.MyCall, ct)
        End Function
    End Class

End Class
End Namespace
