Namespace CW1
''' <summary>
''' Root of the saved trainer state; System.Text.Json writes out each public property except
''' PracticeLevelOverride, which is kept only for the current run.
''' </summary>
Public Class ClassTrainerProfile
    Public Property SchemaVersion As Integer = 1
    Public Property Id As String = "default"
    Public Property CreatedUtc As DateTime = DateTime.UtcNow
    Public Property LastSessionUtc As DateTime? = Nothing
    Public Property Settings As New TrainerSettings
    Public Property Stats As New TrainerStats
    Public Property Symbols As New Dictionary(Of String, SymbolState)
    Public Property Confusions As New Dictionary(Of String, ConfusionEntry)
    Public Property Schedule As New List(Of ScheduleEntry)
    Public Property SessionHistory As New List(Of TrainerSessionEntry)
    Public Property CurrentKochLevel As Integer = 1
    Public Property ReadyToAdvance As Boolean = False
    ' Runtime-only override; not serialized
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property PracticeLevelOverride As Integer? = Nothing
    ''' <summary>
    ''' Keys are upper-cased with the invariant culture, so "k" and "K" share one entry. A null or
    ''' empty symbol gets a new SymbolState that is not stored in Symbols, so any change made to it
    ''' is lost.
    ''' </summary>
    Public Function GetOrCreateSymbol(symbol As String) As SymbolState
        If String.IsNullOrEmpty(symbol) Then Return New SymbolState()
        Dim key = symbol.ToUpperInvariant()
        ' Adding the entry before returning it means the caller gets the stored instance and can
        ' update it in place without writing it back.
        If Not Symbols.ContainsKey(key) Then
            Symbols(key) = New SymbolState()
        End If
        Return Symbols(key)
    End Function
    ''' <summary>
    ''' Records a mix-up between two symbols. It does nothing if either symbol is empty or if the
    ''' two match ignoring case, so a correct answer never counts as a confusion.
    ''' </summary>
    Public Sub RecordConfusion(expected As String, actual As String)
        If String.IsNullOrEmpty(expected) OrElse String.IsNullOrEmpty(actual) OrElse String.Equals(expected, actual, StringComparison.OrdinalIgnoreCase) Then Return
        ' The pair is sorted ignoring case, so the key does not depend on which symbol was sent.
        ' For example, expected "t" with actual "e" and expected "E" with actual "T" both give the
        ' key "E|T" and add to the same count.
        Dim a = If(String.Compare(expected, actual, StringComparison.OrdinalIgnoreCase) < 0, expected, actual)
        Dim b = If(String.Compare(expected, actual, StringComparison.OrdinalIgnoreCase) < 0, actual, expected)
        Dim key = a.ToUpperInvariant() & "|" & b.ToUpperInvariant()
        ' The first time a pair is seen, its entry is created here, so the increment below takes a
        ' new pair from zero to one.
        If Not Confusions.ContainsKey(key) Then Confusions(key) = New ConfusionEntry()
        Confusions(key).Count += 1
    End Sub
End Class


''' <summary>
''' Describes one finished session, and entries are added to SessionHistory.
''' </summary>
Public Class TrainerSessionEntry
    Public Property EndedUtc As DateTime = DateTime.UtcNow
    Public Property ItemsCompleted As Integer = 0
    Public Property CorrectItems As Integer = 0
    Public Property Accuracy As Double = 0
    Public Property WpmChar As Integer = 0
    Public Property WpmEffective As Integer = 0
    Public Property NumberOfCharacters As Integer = 1
    Public Property DurationMinutes As Double = 0
    Public Property TextFileName As String = ""
    Public Property IsDrill As Boolean = False
    Public Property TotalCharacters As Integer = 0
    Public Property CorrectCharacters As Integer = 0
    Public Property BestStreak As Integer = 0
    ''' <summary>
    ''' This defaults to Nothing rather than an empty dictionary, so readers must check for Nothing
    ''' before using it.
    ''' </summary>
    Public Property CharStats As Dictionary(Of String, TrainerSessionCharStat) = Nothing
    ''' <summary>
    ''' Like CharStats, this stays Nothing unless it is set, so a session may have no error list.
    ''' </summary>
    Public Property ErrorPairs As List(Of TrainerSessionErrorPair) = Nothing
End Class

Public Class TrainerSessionCharStat
    Public Property Seen As Integer = 0
    Public Property Correct As Integer = 0
    Public Property TopConfusion As String = ""
    Public Property TopConfusionCount As Integer = 0
End Class

Public Class TrainerSessionErrorPair
    Public Property Sent As String = ""
    Public Property Answer As String = ""
    Public Property Revealed As Boolean = False
End Class


''' <summary>
''' Holds the user's trainer options. The values given here are the defaults for a new profile.
''' </summary>
Public Class TrainerSettings
    Public Property Method As String = "Koch"
    Public Property WpmChar As Integer = 20
    Public Property WpmEffective As Integer = 10
    Public Property NumberOfCharacters As Integer = 1
    Public Property ToneHz As Integer = 650
    Public Property LessonOrder As String = "Koch"
    Public Property CustomLessonOrder As String = ""
    Public Property MinAccuracyToAdvance As Double = 0.9
    Public Property ItemsPerSession As Integer = 20
    Public Property AudioSource As String = "Box"
    Public Property PcVolume As Single = 1.0F
    Public Property PcDeviceNumber As Integer = -1
    Public Property KeyingEnabled As Boolean = False
    Public Property KeyingTimeoutMs As Integer = 2000
    Public Property RelaxedDecoding As Boolean = True
    Public Property FeedbackDelayMs As Integer = 1500
    Public Property AdvancedPromptSource As String = "WordFile"
    Public Property AdvancedLettersOnly As Boolean = False
    Public Property AdvancedItemsPerPrompt As Integer = 1
    Public Property AdvancedSelectedTextFile As String = ""
    Public Property AdvancedTimingAnalyticsEnabled As Boolean = True
    Public Property ReadModeEnabled As Boolean = False
End Class
End Namespace
