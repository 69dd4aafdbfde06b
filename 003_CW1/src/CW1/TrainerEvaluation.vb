Namespace CW1
''' <summary>One scored answer of a trainer session.</summary>
Public Class TrainerEvaluation
    Public Property ExpectedText As String = ""
    Public Property ActualText As String = ""
    Public Property IsCorrect As Boolean
    Public Property WasRevealed As Boolean
    ''' <summary>"Typing" or "Keying".</summary>
    Public Property InputMethod As String = "Typing"
    Public Property DiffColumns As List(Of ClassTrainerCopyDiff.CopyDiffColumn)
    Public Property KeyedCharacters As List(Of ClassTrainerKeyingAnalysis.KeyedCharacter)
End Class
End Namespace
