Namespace CW1

''' <summary>What a simulated operator plans to send next; None when nothing is planned.</summary>
Public Enum PlannedCorrespondenceKind
    None
End Enum

End Namespace
