' Holds the settings for a CW scenario and for each of its stations as plain mutable properties.
' Every property starts with a value set by its initializer. A scenario owns its station list, and
' each station picks the text it sends through EffectiveText.
Namespace CW1
''' <summary>INTENT: Hold the description of a multi-station CW message used by the scenario-based CW generation pipeline</summary>
Public Class CwScenario
    Public Property Name As String = "scenario"
    Public Property SampleRate As Integer = 44100
    Public Property Seed As Integer = 1
    Public Property DurationSec As Double = 0.0
    Public Property NoiseFloorDb As Double = -60.0
    Public Property NoiseLowHz As Double = 250.0
    Public Property NoiseHighHz As Double = 3200.0
    Public Property QrnPerMinute As Double = 0.0
    Public Property QrnStrength As Double = 1.0
    Public Property TuneUpCount As Integer = 0
    Public Property SweeperCount As Integer = 0
    ''' <summary>
    ''' Starts as an empty list, not Nothing, so stations can be added at once; the getter hands out
    ''' this same list, so changes made through it show up here.
    ''' </summary>
    Public Property Stations As List(Of CwScenarioStation) = New List(Of CwScenarioStation)()
End Class

''' <summary>INTENT: Hold per-station parameters (callsign, text, frequency, speed, SNR, timing, plus keying character overrides) for CwScenario rendering</summary>
Public Class CwScenarioStation
    Public Property Callsign As String = ""
    Public Property Text As String = ""
    Public Property FrequencyHz As Double = 600.0
    Public Property Wpm As Double = 25.0
    Public Property SnrDb As Double = 20.0
    Public Property StartSec As Double = 0.0
    Public Property Repeats As Integer = 3
    Public Property RepeatGapSec As Double = 1.5
    Public Property RiseMs As Double = 4.0
    Public Property WeightPercent As Double = 100
    Public Property JitterPercent As Double = 0.0
    Public Property DahRatio As Double = 3.0
    Public Property SpacingStretch As Double = 1.0
    Public Property WordSpacingStretch As Double = 1.0
    Public Property QsbDepth As Double = 0.0
    Public Property QsbRateHz As Double = 0.3
    Public Property DriftHzPerSec As Double = 0.0
    Public Property ChirpHz As Double = 0.0
    Public Property AmplitudeOverride As Double = 0
    Public Property ActualEndSec As Double = 0.0

    ''' <summary>
    ''' Returns Text when it has visible content, otherwise Callsign, e.g. Text "   " with Callsign
    ''' "K1ABC" gives "K1ABC".
    ''' </summary>
    Public Function EffectiveText() As String
        ' Nothing, an empty string and a string of only spaces all fall through to Callsign, which
        ' may itself be empty.
        If Not String.IsNullOrWhiteSpace(Text) Then Return Text
        Return Callsign
    End Function
End Class

End Namespace
