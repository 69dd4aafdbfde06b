Namespace CW1

    ''' <summary>The operator's way of working: running a frequency or search and pounce.</summary>
    Public Enum ArenaOperatingMode
        Run
        SearchPounce
    End Enum

End Namespace
