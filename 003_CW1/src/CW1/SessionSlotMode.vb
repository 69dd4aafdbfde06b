Namespace CW1

    ''' <summary>The slot of the QSO band's timing that a session's band context keys in.</summary>
    Public Enum SessionSlotMode
        ''' <summary>The transmit slot.</summary>
        Tx
    End Enum

End Namespace
