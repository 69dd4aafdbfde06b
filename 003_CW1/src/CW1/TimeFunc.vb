Namespace CW1

    ''' <summary>A time-dependent value: the result for a moment (or a time span) passed in.</summary>
    Public Delegate Function TimeFunc(Of T1, TResult)(a1 As T1) As TResult

End Namespace
