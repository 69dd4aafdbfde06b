Imports System.Threading.Tasks

Namespace CW1

''' <summary>net48 has only the generic TaskCompletionSource: the plain one (.NET 5+) stands for a
''' Task that carries no result.</summary>
Friend NotInheritable Class TaskCompletionSource
    Inherits TaskCompletionSource(Of Object)
End Class

End Namespace
