Namespace CW1
''' <summary>How often two characters were taken for each other.</summary>
Public Class ConfusionEntry
    Public Property Count As Integer = 0
End Class
End Namespace
