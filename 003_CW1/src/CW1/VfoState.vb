Namespace CW1
''' <summary>
''' State of a band station's VFO. Idle is the first value, the station calling CQ on its own
''' frequency with no QSO running.
''' </summary>
Public Enum VfoState
    Idle = 0
End Enum
End Namespace
