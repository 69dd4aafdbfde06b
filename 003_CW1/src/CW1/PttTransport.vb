Namespace CW1
''' <summary>
''' How the remote host keys its transmitter for audio (voice) transmissions: through rigctld's
''' CAT command, or through the OpenShack Box's PTT line. Stored by name in
''' ClassRemoteConnectSettings.HostAudioPttTransport.
''' </summary>
Public Enum PttTransport
    RigctldCat
    Box
End Enum
End Namespace
