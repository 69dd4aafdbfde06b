Namespace CW1

''' <summary>What a line of the QSO conversation is: the operator's own transmission (typed or keyed with the paddle), a note, or hidden.</summary>
Public Enum QsoConversationKind
    OwnTx
    OwnPaddle
    Note
    Hidden
End Enum

End Namespace
