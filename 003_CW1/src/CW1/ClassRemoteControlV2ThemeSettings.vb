Namespace CW1
''' <summary>
''' The operator's theme profile as the Theme tab of the settings window edits it: a preset name,
''' four visibility levels, the background tone and the interface accent. Level 0 everywhere is
''' the console palette the forms were designed with.
''' </summary>
Public Class ClassRemoteControlV2ThemeSettings

    ''' <summary>One of the preset names listed in the Theme tab, e.g. "Clear" or "Custom".</summary>
    Public Property Preset As String = "Clear"

    ''' <summary>0 to 100: how far normal text moves towards white.</summary>
    Public Property TextVisibility As Integer = 45

    ''' <summary>0 to 100: how far muted and engraved text moves towards normal text.</summary>
    Public Property MutedTextVisibility As Integer = 30

    ''' <summary>0 to 20: how much lighter cards and surfaces are than the page.</summary>
    Public Property SurfaceSeparation As Integer = 4

    ''' <summary>0 to 50: how much borders and control faces stand out.</summary>
    Public Property BorderContrast As Integer = 10

    ''' <summary>"Neutral", "Cool" or "Warm".</summary>
    Public Property Tone As String = "Neutral"

    ''' <summary>"Amber", "Cyan", "Green" or "Custom".</summary>
    Public Property Accent As String = "Amber"

    ''' <summary>ARGB of the accent when <see cref="Accent"/> is "Custom".</summary>
    Public Property CustomAccentArgb As Integer = Color.FromArgb(255, 178, 48).ToArgb()

    Public Function Clone() As ClassRemoteControlV2ThemeSettings
        Return DirectCast(MemberwiseClone(), ClassRemoteControlV2ThemeSettings)
    End Function

End Class
End Namespace
