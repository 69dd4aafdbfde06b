Namespace CW1
''' <summary>Win32 scroll-bar constants for GetScrollInfo.</summary>
Friend Module NativeConstants
    Public Const SB_VERT As Integer = 1
    Public Const SIF_RANGE As Integer = &H1
    Public Const SIF_PAGE As Integer = &H2
    Public Const SIF_POS As Integer = &H4
End Module
End Namespace
