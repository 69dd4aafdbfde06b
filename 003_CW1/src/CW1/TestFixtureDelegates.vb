Namespace CW1

' The generic delegates that the self-test modules name for their probes and closures.

Public Delegate Sub BoxKeyValueDefaultSetter(Of T1, T2, T3, T4)(a1 As T1, a2 As T2, a3 As T3, a4 As T4)
Public Delegate Sub CauseAction(Of T1)(a1 As T1)
Public Delegate Function CharFunc(Of T, TResult)(arg As T) As TResult
Public Delegate Function ExtensionFunc(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function GroupFunc(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function HzFunc(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function IdFunc(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function IterationFunc(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function KeyResolver(Of TKey, TResult)(key As TKey) As TResult
Public Delegate Function ListSelector(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function MetersConverter(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function NumberFunc(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function NumberParamFunc(Of T1, T2, TResult)(a1 As T1, a2 As T2) As TResult
Public Delegate Function OperandFunc(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function PoolOperationFunc(Of T1, T2, T3, TResult)(a1 As T1, a2 As T2, a3 As T3) As TResult
Public Delegate Function RangeCheck(Of T1, T2, T3, TResult)(a1 As T1, a2 As T2, a3 As T3) As TResult
Public Delegate Function SeedLevelFunc(Of T1, T2, TResult)(a1 As T1, a2 As T2) As TResult
Public Delegate Function StyleMapper(Of T1, TResult)(a1 As T1) As TResult
Public Delegate Function TargetNameResolver(Of T1, T2, TResult)(a As T1, b As T2) As TResult
Public Delegate Function ValueSelector(Of T1, TResult)(a1 As T1) As TResult

End Namespace
