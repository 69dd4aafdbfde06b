Namespace CW1
''' <summary>What the trainer knows about one character: how often it was asked, answered right,
''' the current run of right answers, the latest results and response times.</summary>
Public Class SymbolState
    Private Const RecentWindow As Integer = 20

    Public Property Seen As Integer = 0
    Public Property Correct As Integer = 0
    Public Property Streak As Integer = 0
    ''' <summary>The latest results, oldest first; the accuracy reads these once there are any.</summary>
    Public Property RecentResults As New List(Of Boolean)
    Public Property RecentResponseTimesMs As New List(Of Double)

    ''' <summary>Right answers over the recent results, or over all answers before there are any.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property Accuracy As Double
        Get
            If RecentResults.Count > 0 Then Return RecentResults.Where(Function(r) r).Count() / CDbl(RecentResults.Count)
            If Seen = 0 Then Return 0.0
            Return Correct / CDbl(Seen)
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property AvgResponseTimeMs As Double
        Get
            If RecentResponseTimesMs.Count = 0 Then Return 0.0
            Return RecentResponseTimesMs.Average()
        End Get
    End Property

    ''' <summary>Counts one answer to this character.</summary>
    Public Sub Record(isCorrect As Boolean, responseTimeMs As Double)
        Seen += 1
        If isCorrect Then
            Correct += 1
            Streak += 1
        Else
            Streak = 0
        End If
        RecentResults.Add(isCorrect)
        If RecentResults.Count > RecentWindow Then RecentResults.RemoveAt(0)
        If responseTimeMs >= 0 Then
            RecentResponseTimesMs.Add(responseTimeMs)
            If RecentResponseTimesMs.Count > RecentWindow Then RecentResponseTimesMs.RemoveAt(0)
        End If
    End Sub
End Class
End Namespace
