Namespace CW1
''' <summary>The rig state the Wavelog gateway reports: frequency, mode and, in split, the receive frequency.</summary>
Public Class WavelogRigState
    Public Property FreqHz As Long
    Public Property Mode As String = ""
    Public Property RxFreqHz As Long
End Class
End Namespace
