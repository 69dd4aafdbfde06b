Namespace CW1
''' <summary>The advanced noise-blanker settings a vendor extension writes (CI-V 1A 05).</summary>
Public Enum RigExtensionNoiseBlankerSetting
    Depth
    Width
End Enum
End Namespace
