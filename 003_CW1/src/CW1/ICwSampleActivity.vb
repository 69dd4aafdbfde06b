Namespace CW1
''' <summary>A sample source that tells which frames of its last read were CW marks.</summary>
Friend Interface ICwSampleActivity
    Sub CopyActivity(target As Boolean(), frames As Integer)
End Interface
End Namespace
