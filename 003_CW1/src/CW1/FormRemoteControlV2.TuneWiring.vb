Namespace CW1
''' <summary>The TUNE button and the noise-blanker sliders, joined to their handlers in FormRemoteControlV2.vb.</summary>
Partial Public Class FormRemoteControlV2

    Private Sub WireTuneAndNoiseBlanker()
        AddHandler _tuneButton.Click,
            Sub(s, e)
                Dim ext = _hub?.GetVendorExtension()
                If _tuneActive Then
                    EndNativeTuneIfCurrent(_tuneGeneration, "stopped by the operator")
                ElseIf ext IsNot Nothing AndAlso ext.SupportsTuneCarrier Then
                    StartNativeTuneAsync(ext)
                End If
            End Sub
        AddHandler _sliderNbDepth.MouseUp, Sub(s, e) OnNoiseBlankerSettingCommitted(RigExtensionNoiseBlankerSetting.Depth, _sliderNbDepth.Value)
        AddHandler _sliderNbWidth.MouseUp, Sub(s, e) OnNoiseBlankerSettingCommitted(RigExtensionNoiseBlankerSetting.Width, _sliderNbWidth.Value)
    End Sub

End Class
End Namespace
