Namespace CW1
''' <summary>One result of a game or trainer for the Personal Best list, and what the online
''' leaderboard needs to publish it.</summary>
Public Class PersonalBestEntry
    Public Property EntryId As String = Guid.NewGuid().ToString("N")
    Public Property Mode As String = ""
    Public Property Category As String = ""
    Public Property Score As Double
    Public Property SecondaryValue As Double
    Public Property TertiaryValue As Double
    Public Property FarnsworthWPM As Integer
    Public Property NumberOfCharacters As Integer
    Public Property DurationSeconds As Integer
    Public Property Timestamp As Date = Date.Now
    ''' <summary>The leaderboard game this result counts for ("dxarena", "rufzxptx" ...).</summary>
    Public Property OnlineGameKey As String = ""
    Public Property OnlineEligible As Boolean
    Public Property OnlineIneligibleReason As String = ""
    ''' <summary>The settings of the run as JSON, published with the score.</summary>
    Public Property OnlineSettingsJson As String = ""
End Class
End Namespace
