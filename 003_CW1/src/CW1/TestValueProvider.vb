Namespace CW1
''' <summary>A value computed when it is asked for (the arena's pauses and the self-tests' probes).</summary>
Public Delegate Function ValueProvider(Of T)() As T
End Namespace
