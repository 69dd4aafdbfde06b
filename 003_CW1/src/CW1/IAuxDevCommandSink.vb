Namespace CW1
''' <summary>
''' Where an aux device window sends its commands, such as "AMP_2:CMD:ON".
''' </summary>
Public Interface IAuxDevCommandSink
    Function SendAuxDevAsync(payload As String) As Task
End Interface
End Namespace
