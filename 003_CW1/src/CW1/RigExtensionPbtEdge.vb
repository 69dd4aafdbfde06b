Namespace CW1
''' <summary>The two passband-tuning rings: inner (PBT_IN) and outer (PBT_OUT).</summary>
Public Enum RigExtensionPbtEdge
    Inner
    Outer
End Enum
End Namespace
