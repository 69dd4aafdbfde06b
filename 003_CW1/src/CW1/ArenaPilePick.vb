Namespace CW1

''' <summary>Which call of a pile-up collision the listener copied, and how well.</summary>
Public Class ArenaPilePick
    ''' <summary>The caller's index in the pile, -1 for none.</summary>
    Public Property Index As Integer = -1
    ''' <summary>The listener was already copying that call when the others came in.</summary>
    Public Property Committed As Boolean
    Public Property Garbled As Boolean
    ''' <summary>True when only the head of the call came through, False for a fragment, Nothing for the whole call.</summary>
    Public Property HeadOnly As Boolean?
    ''' <summary>The share of the call copied before another caller covered it.</summary>
    Public Property CopiedFraction As Double = 1.0
End Class

End Namespace
