Namespace CW1

    ''' <summary>Where a caller stands in the pile: waiting to be picked, in the QSO, or gone.</summary>
    Public Enum ContestCallerState
        Waiting
        Active
        Gone
    End Enum

End Namespace
