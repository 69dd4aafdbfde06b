Namespace CW1

''' <summary>How one pile-up voice sounds: speed, tone, level, fist and the signal's path effects
''' (fading, flutter, QSB, chirp, clicks, hum, noise) and the receiver filter it is heard through.</summary>
Public Class ClassPileUpParameter
    Public Property Wpm As Integer = 25
    ''' <summary>The tone in Hz.</summary>
    Public Property Frequency As Double = 600.0
    Public Property Amplitude As Double = 0.5
    ''' <summary>Delay before the voice starts, in ms.</summary>
    Public Property WaitTimeMs As Integer
    ''' <summary>Fist wander of the element lengths (%).</summary>
    Public Property VariationPercent As Double
    ''' <summary>Dah to dit length ratio (3 = ideal).</summary>
    Public Property DotDashRatio As Double = 3.0
    Public Property ChirpShiftHz As Double
    Public Property ChirpDurationPercent As Double
    Public Property KeyClickPercent As Double
    Public Property HumPercent As Double
    Public Property HumMainsHz As Integer = 50
    ''' <summary>Hum as amplitude modulation of the tone rather than an added tone.</summary>
    Public Property HumAsModulation As Boolean = True
    Public Property AddNoisePercent As Double
    Public Property FadingPercent As Double
    Public Property FadingFrequencyHz As Double
    Public Property FadeDuration As Double
    Public Property Qsb2Percent As Double
    Public Property Flutter2Percent As Double
    Public Property RxFilterBandwidthHz As Integer = 500
    ''' <summary>Where the station's fading carries on from over to over; Nothing rolls it anew.</summary>
    Public Property FadeMemory As PileUpFadeMemory
End Class

End Namespace
