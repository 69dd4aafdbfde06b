Namespace CW1
''' <summary>
''' The Koch method's lessons: the order characters are learned in (the built-in order, or the
''' profile's own), the lesson a level stands for, and when a learner may move on.
''' </summary>
Public Module ClassTrainerKochLogic

    ''' <summary>The built-in order; lesson 1 is its first two characters, each lesson adds one.</summary>
    Private Const KochOrder As String = "KMRSUAPTLOWI.NJEF0YV,G5/Q9ZH38B?427C1D6X"
    ''' <summary>Presentations each learned character needs before the lesson counts as passed.</summary>
    Private Const MinPresentations As Integer = 10

    Public Function GetAvailableOrderNames() As List(Of String)
        Return New List(Of String) From {"Koch", "Custom"}
    End Function

    ''' <summary>The stored order name as shown: the built-in order reads Standard.</summary>
    Public Function GetOrderDisplayName(orderName As String) As String
        If String.Equals(orderName, "Koch", StringComparison.OrdinalIgnoreCase) Then Return "Standard"
        Return orderName
    End Function

    ''' <summary>The characters in learning order; a custom order without characters falls back
    ''' to the built-in one.</summary>
    Public Function GetLessonOrder(settings As TrainerSettings) As String
        If settings IsNot Nothing AndAlso String.Equals(settings.LessonOrder, "Custom", StringComparison.OrdinalIgnoreCase) Then
            Dim custom = New String(If(settings.CustomLessonOrder, "").ToUpperInvariant().
                                    Where(Function(c) Not Char.IsWhiteSpace(c)).Distinct().ToArray())
            If custom.Length > 0 Then Return custom
        End If
        Return KochOrder
    End Function

    Public Function GetLessonCount(settings As TrainerSettings) As Integer
        Return GetLessonOrder(settings).Length
    End Function

    ''' <summary>The lesson a level stands for: level 1 (two characters) is lesson 1.</summary>
    Public Function GetLessonNumber(levelIndex As Integer) As Integer
        Return Math.Max(1, levelIndex)
    End Function

    ''' <summary>The character a level adds.</summary>
    Public Function GetCharacterAtLevel(settings As TrainerSettings, level As Integer) As Char
        Dim order = GetLessonOrder(settings)
        Return order(Math.Max(0, Math.Min(level, order.Length - 1)))
    End Function

    ''' <summary>The characters of the profile's lesson (its practice level where one is set).</summary>
    Public Function GetActiveCharacters(profile As ClassTrainerProfile) As String
        Dim order = GetLessonOrder(profile.Settings)
        Dim level = If(profile.PracticeLevelOverride, profile.CurrentKochLevel)
        Return order.Substring(0, Math.Max(1, Math.Min(level + 1, order.Length)))
    End Function

    Private Function IsPracticing(profile As ClassTrainerProfile) As Boolean
        Return profile.PracticeLevelOverride.HasValue AndAlso profile.PracticeLevelOverride.Value <> profile.CurrentKochLevel
    End Function

    ''' <summary>Whether every character of the lesson was asked often enough and answered well
    ''' enough; a practice level never qualifies.</summary>
    Public Function IsReadyToAdvance(profile As ClassTrainerProfile) As Boolean
        If profile Is Nothing OrElse IsPracticing(profile) Then Return False
        For Each c In GetActiveCharacters(profile)
            Dim state As SymbolState = Nothing
            If Not profile.Symbols.TryGetValue(c.ToString(), state) Then Return False
            If state.Seen < MinPresentations OrElse state.Accuracy < profile.Settings.MinAccuracyToAdvance Then Return False
        Next
        Return True
    End Function

    ''' <summary>Moves a qualified profile on by one lesson and clears the Next Lesson offer.</summary>
    Public Function TryAdvance(profile As ClassTrainerProfile) As Boolean
        If Not IsReadyToAdvance(profile) Then Return False
        If profile.CurrentKochLevel >= GetLessonOrder(profile.Settings).Length - 1 Then Return False
        profile.CurrentKochLevel += 1
        If profile.CurrentKochLevel > profile.Stats.HighestKochLevel Then profile.Stats.HighestKochLevel = profile.CurrentKochLevel
        profile.ReadyToAdvance = False
        Return True
    End Function

    ''' <summary>Each learned character with its accuracy, presentations and whether the lesson
    ''' just added it.</summary>
    Public Function GetProgressSummary(profile As ClassTrainerProfile) As List(Of Tuple(Of Char, Double, Integer, Boolean))
        Dim result As New List(Of Tuple(Of Char, Double, Integer, Boolean))
        Dim active = GetActiveCharacters(profile)
        For i = 0 To active.Length - 1
            Dim state As SymbolState = Nothing
            profile.Symbols.TryGetValue(active(i).ToString(), state)
            result.Add(Tuple.Create(active(i), If(state?.Accuracy, 0.0), If(state?.Seen, 0), i = active.Length - 1 AndAlso i > 0))
        Next
        Return result
    End Function

End Module
End Namespace
