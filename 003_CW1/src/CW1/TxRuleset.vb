Namespace CW1
''' <summary>The rules a TX attempt is scored by.</summary>
Public Enum TxRuleset
    ''' <summary>The German DTM rules (the default).</summary>
    GermanDtm
    IaruHst
    ''' <summary>The same rules as GermanDtm.</summary>
    Dtm = GermanDtm
End Enum
End Namespace
