' Holds two plain result records: a carrier mark covering a time span with frequency and level
' figures, and a spectral peak at one instant.
Namespace CW1
Public Class CwCarrierMark
    Public Property StartSec As Double
    Public Property EndSec As Double
    ''' <summary>
    ''' The NaN default marks a frequency that has not been assigned, unlike numeric fields that
    ''' start at zero.
    ''' </summary>
    Public Property FrequencyHz As Double = Double.NaN
    Public Property PeakDb As Double
    Public Property SpreadHz As Double = Double.NaN
    Public Property Samples As Integer
    Public Property RefinedStartSec As Double
    Public Property RefinedEndSec As Double
End Class

Public Class CwSpectralPeak
    Public Property TimeSec As Double
    Public Property FrequencyHz As Double
    Public Property LevelDb As Double
End Class


End Namespace
