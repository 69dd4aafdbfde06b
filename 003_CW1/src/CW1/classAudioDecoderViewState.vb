Namespace CW1
''' <summary>Audio Decoder's own view settings (which view to show and
''' the on-screen text size)</summary>
Public Class ClassAudioDecoderViewState
    ' Which view
    Public Property Mode As Integer = 0
    ' On-screen decoded-text size
    Public Property TextWidth As Integer = 0
    ''' <summary>
    ''' TextWidth and TextHeight together give the decoded-text size; both start at zero, as does
    ''' Mode.
    ''' </summary>
    Public Property TextHeight As Integer = 0
    ' Whether the settings column is collapsed
    Public Property SettingsCollapsed As Boolean = False
End Class
End Namespace
