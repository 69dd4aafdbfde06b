Namespace CW1
''' <summary>
''' The rig state a TS-2000 CAT responder answers from: two VFOs, mode, split, PTT, RIT and XIT.
''' VFO numbers are 0 for A and 1 for B; the flags are 0 or 1.
''' </summary>
Public Interface ITs2000RigBackend
    ReadOnly Property VfoAHz As Long
    ReadOnly Property VfoBHz As Long
    ReadOnly Property ModeCode As String
    ReadOnly Property RxVfo As Integer
    ReadOnly Property TxVfo As Integer
    ReadOnly Property SplitEnabled As Integer
    ReadOnly Property Ptt As Integer
    ReadOnly Property RitOffsetHz As Integer
    ReadOnly Property RitEnabled As Integer
    ReadOnly Property XitOffsetHz As Integer
    ReadOnly Property XitEnabled As Integer
    Sub RefreshForRead(waitForFrequency As Boolean)
    Sub SetFrequency(vfo As Integer, hz As Long)
    Sub SetMode(modeCode As String)
    Sub SetRxVfo(vfo As Integer)
    Sub SetSplit(enabled As Integer)
    Sub SetRit(enabled As Integer, offsetHz As Integer)
    Sub SetXit(enabled As Integer, offsetHz As Integer)
    Sub SetPtt(enabled As Integer)
    Sub Trace(eventTag As String, detail As String)
End Interface
End Namespace
