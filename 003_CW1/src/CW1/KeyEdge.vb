Namespace CW1
''' <summary>One edge of the key line, at its virtual time in microseconds.</summary>
Public Class KeyEdge
    Public VirtUs As Long
End Class
End Namespace
