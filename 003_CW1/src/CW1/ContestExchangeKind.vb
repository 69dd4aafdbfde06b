Namespace CW1

    ''' <summary>The exchange a contest asks for after the call.</summary>
    Public Enum ContestExchangeKind
        SignalReport
        WpxSerial
        CqZone
        ItuZone
        CwtNameNumber
        CwOpenSerialName
        FocNameNumber
        IotaSerialRef
        DarcDok
        WagDok
        Rdxc
        ArrlDx
        VhfLocator
    End Enum

End Namespace
