Namespace CW1
Partial Public Class FormRemoteControlV2
    Inherits ClassRemoteControlV2FormBase
    Implements IVfoKnobListener
    Implements IRemoteControlForm
    Implements IMessageFilter

End Class
End Namespace
