Namespace CW1
''' <summary>Something that knows the rig's frequency and says when it changes.</summary>
Public Interface IRigFrequencySource
    Event FrequencyChanged()
End Interface
End Namespace
