Namespace CW1

''' <summary>A station's fading between its overs: the QSB and flutter state an over ended in and
''' their rates, so the next over of the same station goes on from there.</summary>
Public Class PileUpFadeMemory
    Public Property QsbRe As Double
    Public Property QsbIm As Double
    Public Property QsbRateHz As Double
    Public Property FlutterRe As Double
    Public Property FlutterIm As Double
    Public Property FlutterRateHz As Double
    ''' <summary>When the state was saved; Date.MinValue before the first over.</summary>
    Public Property SavedUtc As Date = Date.MinValue

    Public ReadOnly Property HasQsb As Boolean
        Get
            Return QsbRateHz > 0
        End Get
    End Property

    Public ReadOnly Property HasFlutter As Boolean
        Get
            Return FlutterRateHz > 0
        End Get
    End Property
End Class

End Namespace
