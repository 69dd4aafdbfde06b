Namespace CW1
Partial Public Class ClassContestArenaEngine

    ''' <summary>True while a QSO partner is in the QSO (neither done nor gone).</summary>
    Friend ReadOnly Property HasActiveOperator As Boolean
        Get
            Return QsoHasActivePartner
        End Get
    End Property

    ''' <summary>The paddle starts or stops keying: the own transmitter is held as for a keyed over,
    ''' and under full duplex a key-down over the partner marks a double.</summary>
    Private Sub Paddle_KeyingActivityChanged(active As Boolean)
        _userKeyingActive = active
        QsoPaddleKeyingChanged(active)
        OwnTxSourceChanged()
    End Sub

End Class
End Namespace
