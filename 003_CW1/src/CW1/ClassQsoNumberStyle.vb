Namespace CW1
''' <summary>The cut-number styles of QsoPersona.CutNumberStyle (0 plain digits, 1 with T and N,
''' 2 with A as well).</summary>
Public Module ClassQsoNumberStyle
    ''' <summary>The usual contest cut: 0 as T and 9 as N.</summary>
    Public Const CwContest As Integer = 1
End Module
End Namespace
