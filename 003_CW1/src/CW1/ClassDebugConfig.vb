' Compile-time constants, all True, that enable file logging for four debug areas.
Namespace CW1
Public Class ClassDebugConfig

    Public Const RigctldFileLogging As Boolean = True
    Public Const FormRemoteConnectFileLogging As Boolean = True
    Public Const AudioDecoderFileLogging As Boolean = True
    Public Const QsoTrainerFileLogging As Boolean = True
End Class
End Namespace
