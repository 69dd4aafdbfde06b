Namespace CW1

''' <summary>The keys that open and close a run QSO, as zero-based indexes into the default key set: answer a caller with his call (F5), TU (F3).</summary>
Public Enum QsoStartActions
    Tu = 2
    AnswerCq = 4
End Enum

End Namespace
