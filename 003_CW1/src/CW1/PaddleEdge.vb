Namespace CW1
''' <summary>One edge of a paddle contact, at its virtual time in microseconds.</summary>
Public Class PaddleEdge
    Public VirtUs As Long
End Class
End Namespace
