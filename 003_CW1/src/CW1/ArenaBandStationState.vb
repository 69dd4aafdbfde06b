Namespace CW1

    ''' <summary>What a simulated band station is doing.</summary>
    Public Enum ArenaBandStationState
        ''' <summary>On its frequency with its CQ, free for a call.</summary>
        Cqing
        ' The same state under the names other parts read: the caller pool (Cq, and Idle right
        ' after a QSO), the QSO band's S&P (Ready) and the cluster (Tuning).
        Cq = Cqing
        Idle = Cqing
        Ready = Cqing
        Tuning = Cqing
        UserQso
        GhostQso
        Moving
    End Enum

End Namespace
