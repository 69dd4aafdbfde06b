Namespace CW1
''' <summary>The profile's running totals.</summary>
Public Class TrainerStats
    Public Property TotalTrainingTimeMinutes As Double = 0
    Public Property HighestKochLevel As Integer = 1
End Class
End Namespace
