Namespace CW1

    ''' <summary>What the DX Arena welcome page chose.</summary>
    Public Enum DxArenaWelcomeChoice
        None
        PileUp
        Contest
        QsoTrainer
    End Enum

End Namespace
