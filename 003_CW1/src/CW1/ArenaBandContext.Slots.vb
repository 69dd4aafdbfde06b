Namespace CW1
''' <summary>The QSO band's slot settings of a band context, and where its stations' overs and
''' heard QSOs are posted.</summary>
Partial Public Class ArenaBandContext

    ''' <summary>The audio tone the band's signals are pitched to.</summary>
    Public Property ToneTargetHz As Integer

    ''' <summary>The audio passband the band's stations sit in.</summary>
    Public Property BandMinHz As Integer

    Public Property BandMaxHz As Integer

    ''' <summary>The audio frequency the user's receiver works on.</summary>
    Public Property WorkingRxHz As Integer

    Public Property SlotMode As SessionSlotMode

    ''' <summary>The length of one slot, the style's <see cref="QsoStyleDefinition.SlotMs"/>.</summary>
    Public Property SlotTimingMs As Integer

    Public Property SlideRounds As Integer

    Public Property MaxStations As Integer

    ''' <summary>The share of callers that send a wrong call.</summary>
    Public Property WrongCallRate As Double

    ''' <summary>Takes each line of the heard list (a band QSO the user heard).</summary>
    Public Property PostLog As Action(Of String)

    ''' <summary>Takes each over keyed on the band: the sender's call and the text.</summary>
    Public Property PostOver As Action(Of String, String)

End Class
End Namespace
