Namespace CW1

''' <summary>One segment of the band plan: a band, a frequency range in kHz and the mode used there.</summary>
Public Class BandPlanEntry
    Public Property Band As String = ""
    Public Property StartKHz As Double
    Public Property EndKHz As Double
    Public Property Mode As String = ""

    Public Function ContainsFreq(kHz As Double) As Boolean
        Return kHz >= StartKHz AndAlso kHz <= EndKHz
    End Function
End Class

End Namespace
