Namespace CW1
''' <summary>
''' A rig maker's own commands beside Hamlib: the command hub picks the extension whose Matches
''' accepts the rig's dump_caps, offers it every command (ClaimsHubCommand) and lets it answer the
''' ones it claims. The Try* calls return Nothing where the extension does not handle the control,
''' so the caller falls back to plain rigctld commands.
''' </summary>
Public Interface IRigVendorExtension
    ReadOnly Property ExtensionKey As String
    ReadOnly Property Priority As Integer
    ReadOnly Property HandledFunctions As IReadOnlyCollection(Of String)
    ReadOnly Property HandledLevels As IReadOnlyCollection(Of String)
    ReadOnly Property SupportsTuneCarrier As Boolean
    ReadOnly Property SupportsNoiseBlankerShape As Boolean
    ReadOnly Property SupportsModInput As Boolean
    Function Matches(dumpCaps As ClassDumpCapsInfo) As Boolean
    Function ClaimsHubCommand(semanticCommand As String) As Boolean
    Function GetExtendedFiltersForMode(modeKey As String) As IReadOnlyList(Of Integer)
    Function PrimeCacheAsync(hub As ClassRigctldCommandHub) As Task
    Function HandleHubCommandAsync(semanticCommand As String, extended As Boolean, hub As ClassRigctldCommandHub) As Task(Of String)
    Function TrySetTuneCarrierAsync(enabled As Boolean, hub As ClassRigctldCommandHub) As Task(Of Boolean)
    Function TrySetNoiseBlankerSettingAsync(setting As RigExtensionNoiseBlankerSetting, value As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean)
    Function ReadNoiseBlankerSettingAsync(setting As RigExtensionNoiseBlankerSetting, hub As ClassRigctldCommandHub) As Task(Of Integer?)
    Function TrySetPbtAsync(modeKey As String, edge As RigExtensionPbtEdge, sliderValue As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean?)
    Function TrySetPreampAsync(stage As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean?)
    Function TrySetAttenuatorAsync(stage As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean?)
    Function TrySetTransverterEnabledAsync(enabled As Boolean, hub As ClassRigctldCommandHub) As Task(Of Boolean)
    Function TrySetModInputSourceAsync(source As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean)
End Interface
End Namespace
