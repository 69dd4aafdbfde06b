Namespace CW1
''' <summary>The delegate TestRxGroups reads a column for a state through.</summary>
Friend Delegate Function StateFunc(Of TState, TResult)(state As TState) As TResult
End Namespace
