' Holds the settings for one QSO training session as mutable properties with defaults, so a caller
' overrides only the values it needs.
Namespace CW1
Public Class QsoSessionConfig
    Public Property MyCall As String = ""
    Public Property MyName As String = ""
    Public Property MyQth As String = ""
    Public Property Wpm As Integer = 20
    Public Property ToneHz As Double = 600.0
    Public Property DeviceNumber As Integer = -1
    Public Property Volume As Single = 0.8F
    Public Property SidetoneVolume As Single = 0.8F
    ''' <summary>
    ''' Style and Level have no initializer, so they stay Nothing until assigned.
    ''' </summary>
    Public Property Style As QsoStyleDefinition
    Public Property Level As QsoLevelPreset
    Public Property Mode As QsoTrainerMode = QsoTrainerMode.AutoMode
    Public Property AudioSource As QsoAudioSink = QsoAudioSink.Pc
    Public Property DecodingForm As FormDecoding = Nothing
    ''' <summary>
    ''' Measured in milliseconds; the default 2000 is two seconds.
    ''' </summary>
    Public Property IdleGapMs As Integer = 2000
    Public Property StraightKeyMode As Boolean = False
    Public Property MyZone As String = "14"
    Public Property MyItu As String = "28"
    Public Property MyNumber As String = "1"
    ''' <summary>
    ''' These four flags are independent and all start off.
    ''' </summary>
    Public Property QrnEnabled As Boolean = False
    Public Property QrmEnabled As Boolean = False
    Public Property QsbEnabled As Boolean = False
    Public Property FlutterEnabled As Boolean = False
End Class
End Namespace
