Namespace CW1

''' <summary>How the operator works: calling CQ (run), answering others (search and pounce), or as the session decides.</summary>
Public Enum QsoTrainerMode
    AutoMode
    RunMode
    SearchPounce
    Run = RunMode
    S_P = SearchPounce
End Enum

End Namespace
