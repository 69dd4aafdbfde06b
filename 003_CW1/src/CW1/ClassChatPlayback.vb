Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' The speed a chat message plays at: the character speed and, where it is set and slower, the
''' Farnsworth speed that stretches the gaps between characters and words (ARRL spacing).
''' </summary>
Public Class ClassChatPlayback
    Private Const DefaultWpm As Integer = 20

    Public ReadOnly Property Wpm As Integer
    ''' <summary>0 when Farnsworth spacing is off.</summary>
    Public ReadOnly Property FarnsworthWpm As Integer

    Public Sub New(wpm As Integer, farnsworthWpm As Integer)
        Me.Wpm = wpm
        Me.FarnsworthWpm = If(farnsworthWpm > 0 AndAlso farnsworthWpm < wpm, farnsworthWpm, 0)
    End Sub

    ''' <summary>
    ''' The text's schedule at Wpm. With Farnsworth on, every gap of three units or more is drawn
    ''' out so that the text takes as long as at FarnsworthWpm: a unit of those gaps lasts
    ''' (60 × Wpm − 37.2 × FarnsworthWpm) / (19 × Wpm × FarnsworthWpm) seconds.
    ''' </summary>
    Public Function BuildSchedule(text As String) As ClassMorseSymbolRenderer.TextMorseSchedule
        Dim schedule = ClassMorseSymbolRenderer.BuildTextMorseSchedule(text, Wpm)
        If FarnsworthWpm = 0 Then Return schedule
        Dim gapUnitMs = (60.0 * Wpm - 37.2 * FarnsworthWpm) * 1000 / (19.0 * Wpm * FarnsworthWpm)
        Dim factor = gapUnitMs / schedule.DotMs
        Dim elements As New List(Of ClassMorseSymbolRenderer.TextMorseElement)
        Dim t As Double = 0
        For Each element In schedule.Elements
            Dim timing = element.Timing.Clone()
            If timing.TimingType = 1 AndAlso timing.TimingMicroSeconds >= schedule.DotMs * 3000 Then
                timing.TimingMicroSeconds = CLng(timing.TimingMicroSeconds * factor)
            End If
            t += timing.TimingMicroSeconds / 1000.0
            elements.Add(New ClassMorseSymbolRenderer.TextMorseElement(t, timing))
        Next
        Return New ClassMorseSymbolRenderer.TextMorseSchedule(schedule.DotMs, elements, t)
    End Function

    ''' <summary>The speeds of a room's settings; the default speed where they are missing or invalid.</summary>
    Public Shared Function FromSettings(settings As JObject) As ClassChatPlayback
        Return If(TryRead(settings), New ClassChatPlayback(DefaultWpm, 0))
    End Function

    ''' <summary>The speeds of a snapshot {wpm, farnsworth_wpm}, or Nothing when it is missing or invalid.</summary>
    Public Shared Function TryRead(snapshot As JObject) As ClassChatPlayback
        If snapshot Is Nothing Then Return Nothing
        Dim wpm As Integer, farnsworth As Integer
        If Not Integer.TryParse(CStr(snapshot("wpm")), wpm) OrElse wpm < 5 OrElse wpm > 99 Then Return Nothing
        If snapshot("farnsworth_wpm") IsNot Nothing AndAlso
            (Not Integer.TryParse(CStr(snapshot("farnsworth_wpm")), farnsworth) OrElse
             (farnsworth <> 0 AndAlso (farnsworth < 5 OrElse farnsworth >= wpm))) Then Return Nothing
        Return New ClassChatPlayback(wpm, farnsworth)
    End Function

    ''' <summary>The snapshot {wpm, farnsworth_wpm} that TryRead reads back.</summary>
    Public Function ToJson() As JObject
        Return New JObject(New JProperty("wpm", Wpm), New JProperty("farnsworth_wpm", FarnsworthWpm))
    End Function
End Class
End Namespace
