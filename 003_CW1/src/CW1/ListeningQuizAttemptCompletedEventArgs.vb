Namespace CW1
''' <summary>
''' One completed listening QUIZ run, as delivered to the app layer. Plain transport-agnostic
''' data - the detail rows are <c>CompetitionListeningQuizAnswerDetail</c> items.
''' </summary>
Public Class ListeningQuizAttemptCompletedEventArgs
    Inherits EventArgs

    ''' <summary>Total points.</summary>
    Public Property Score As Integer = 0

    ''' <summary>Highest speed (CpM) of a fully correct answer.</summary>
    Public Property MaxCorrectCpM As Integer = 0

    ''' <summary>Per-item details.</summary>
    Public Property Details As New List(Of CompetitionListeningQuizAnswerDetail)
End Class
End Namespace
