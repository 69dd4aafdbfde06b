Imports System.Globalization

Namespace CW1
Partial Public Class FormRemoteControlV2

    ''' <summary>
    ''' One advanced noise-blanker change of the rig panel: what was asked, the slider that shows it,
    ''' and what the rig confirmed. The read-back runs through the vendor extension; the slider is
    ''' set from it on the UI thread.
    ''' </summary>
    Friend Class NoiseBlankerContext
        Public Property Form As FormRemoteControlV2
        Public Property Setting As RigExtensionNoiseBlankerSetting
        Public Property RequestedValue As Integer
        Public Property Hub As ClassRigctldCommandHub
        Public Property Vendor As IRigVendorExtension
        Public Property Slider As ClassRemoteControlV2Slider
        ''' <summary>The value the rig confirmed before this change, if one is known.</summary>
        Public Property FallbackValue As Integer?
        ''' <summary>The value the rig reported after the change, if a read succeeded.</summary>
        Public Property ReadValue As Integer?

        Public Function ReadNoiseBlankerSettingAsync() As Task(Of Integer?)
            Return Vendor.ReadNoiseBlankerSettingAsync(Setting, Hub)
        End Function

        ''' <summary>Shows the rig's value (else the one confirmed before) and gives the slider back.</summary>
        Public Sub ConfirmNoiseBlanker()
            Dim shown = If(ReadValue.HasValue, ReadValue, FallbackValue)
            If ReadValue.HasValue Then Form._confirmedNoiseBlanker(Setting) = ReadValue.Value
            If shown.HasValue Then
                Slider.Value = shown.Value
                Slider.ValueText = shown.Value.ToString(CultureInfo.InvariantCulture)
            Else
                Slider.ValueText = "—"
            End If
            Slider.Enabled = True
        End Sub
    End Class

End Class
End Namespace
