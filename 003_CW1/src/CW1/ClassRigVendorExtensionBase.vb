Namespace CW1
''' <summary>
''' The do-nothing vendor extension: it matches no rig, claims no command and handles no control,
''' so every call falls back to Hamlib. The makers' extensions override what they do themselves.
''' </summary>
Public MustInherit Class ClassRigVendorExtensionBase
    Implements IRigVendorExtension

    Private Shared ReadOnly NoNames As String() = {}

    Public Overridable ReadOnly Property ExtensionKey As String Implements IRigVendorExtension.ExtensionKey
        Get
            Return Me.GetType().Name
        End Get
    End Property

    Public Overridable ReadOnly Property Priority As Integer Implements IRigVendorExtension.Priority
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property HandledFunctions As IReadOnlyCollection(Of String) Implements IRigVendorExtension.HandledFunctions
        Get
            Return NoNames
        End Get
    End Property

    Public Overridable ReadOnly Property HandledLevels As IReadOnlyCollection(Of String) Implements IRigVendorExtension.HandledLevels
        Get
            Return NoNames
        End Get
    End Property

    Public Overridable ReadOnly Property SupportsTuneCarrier As Boolean Implements IRigVendorExtension.SupportsTuneCarrier
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property SupportsNoiseBlankerShape As Boolean Implements IRigVendorExtension.SupportsNoiseBlankerShape
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property SupportsModInput As Boolean Implements IRigVendorExtension.SupportsModInput
        Get
            Return False
        End Get
    End Property

    Public Overridable Function Matches(dumpCaps As ClassDumpCapsInfo) As Boolean Implements IRigVendorExtension.Matches
        Return False
    End Function

    Public Overridable Function ClaimsHubCommand(semanticCommand As String) As Boolean Implements IRigVendorExtension.ClaimsHubCommand
        Return False
    End Function

    Public Overridable Function GetExtendedFiltersForMode(modeKey As String) As IReadOnlyList(Of Integer) Implements IRigVendorExtension.GetExtendedFiltersForMode
        Return Nothing
    End Function

    Public Overridable Function PrimeCacheAsync(hub As ClassRigctldCommandHub) As Task Implements IRigVendorExtension.PrimeCacheAsync
        Return Task.CompletedTask
    End Function

    Public Overridable Function HandleHubCommandAsync(semanticCommand As String, extended As Boolean, hub As ClassRigctldCommandHub) As Task(Of String) Implements IRigVendorExtension.HandleHubCommandAsync
        Return Task.FromResult(Of String)(Nothing)
    End Function

    Public Overridable Function TrySetTuneCarrierAsync(enabled As Boolean, hub As ClassRigctldCommandHub) As Task(Of Boolean) Implements IRigVendorExtension.TrySetTuneCarrierAsync
        Return Task.FromResult(False)
    End Function

    Public Overridable Function TrySetNoiseBlankerSettingAsync(setting As RigExtensionNoiseBlankerSetting, value As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean) Implements IRigVendorExtension.TrySetNoiseBlankerSettingAsync
        Return Task.FromResult(False)
    End Function

    Public Overridable Function ReadNoiseBlankerSettingAsync(setting As RigExtensionNoiseBlankerSetting, hub As ClassRigctldCommandHub) As Task(Of Integer?) Implements IRigVendorExtension.ReadNoiseBlankerSettingAsync
        Return Task.FromResult(Of Integer?)(Nothing)
    End Function

    Public Overridable Function TrySetPbtAsync(modeKey As String, edge As RigExtensionPbtEdge, sliderValue As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean?) Implements IRigVendorExtension.TrySetPbtAsync
        Return Task.FromResult(Of Boolean?)(Nothing)
    End Function

    Public Overridable Function TrySetPreampAsync(stage As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean?) Implements IRigVendorExtension.TrySetPreampAsync
        Return Task.FromResult(Of Boolean?)(Nothing)
    End Function

    Public Overridable Function TrySetAttenuatorAsync(stage As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean?) Implements IRigVendorExtension.TrySetAttenuatorAsync
        Return Task.FromResult(Of Boolean?)(Nothing)
    End Function

    Public Overridable Function TrySetTransverterEnabledAsync(enabled As Boolean, hub As ClassRigctldCommandHub) As Task(Of Boolean) Implements IRigVendorExtension.TrySetTransverterEnabledAsync
        Return Task.FromResult(False)
    End Function

    Public Overridable Function TrySetModInputSourceAsync(source As Integer, hub As ClassRigctldCommandHub) As Task(Of Boolean) Implements IRigVendorExtension.TrySetModInputSourceAsync
        Return Task.FromResult(False)
    End Function

    ''' <summary>The maker name of the caps dump, compared without case.</summary>
    Protected Shared Function MatchManufacturer(dumpCaps As ClassDumpCapsInfo, manufacturer As String) As Boolean
        Return dumpCaps IsNot Nothing AndAlso String.Equals((If(dumpCaps.Manufacturer, "")).Trim(), manufacturer, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Shared Function MatchModelIds(dumpCaps As ClassDumpCapsInfo, modelIds As Integer()) As Boolean
        Return dumpCaps IsNot Nothing AndAlso modelIds.Contains(dumpCaps.ModelId)
    End Function
End Class
End Namespace
