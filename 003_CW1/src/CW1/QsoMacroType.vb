Namespace CW1

''' <summary>Function keys by what they send, as zero-based indexes into the default key set (ClassCwMessageMacros.GetDefaultKeySet).</summary>
Public Enum QsoMacroType
    mcrExchange = 1
    mcrTu = 2
    mcrHisCall = 4
    mcrRepeatExchange = 5
End Enum

End Namespace
