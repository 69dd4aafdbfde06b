Imports System.Globalization

Namespace CW1
''' <summary>
''' TUNE through the rig's own tune command, and the advanced noise blanker (depth, width) of the
''' rigs whose vendor extension writes it: the state the panel keeps for both.
''' </summary>
Partial Public Class FormRemoteControlV2

    ''' <summary>TUNE ends by itself after this long, whatever the rig reports.</summary>
    Private Const TuneSafetyMs As Integer = 15000
    Private Const NoiseBlankerReadbackRetryDelayMs As Integer = 300

    Private _tuneGeneration As Integer
    Private _tuneActive As Boolean
    Private _tuneNative As Boolean
    Private _tuneSawTx As Boolean
    Private _tuneCarrierSent As Boolean
    Private _pttOn As Boolean
    Private ReadOnly _tuneButton As ClassRemoteControlV2RigButton = StageButton("TUNE", "", 0)
    Private ReadOnly _ledTune As New ClassRemoteControlV2Led() With {.Size = New Size(14, 14), .OnColor = Color.OrangeRed}
    Private ReadOnly _sliderNbDepth As New ClassRemoteControlV2Slider() With {.Label = "NB DEPTH", .Minimum = 1, .Maximum = 10, .Size = New Size(150, 48)}
    Private ReadOnly _sliderNbWidth As New ClassRemoteControlV2Slider() With {.Label = "NB WIDTH", .Minimum = 1, .Maximum = 100, .Size = New Size(150, 48)}
    Private ReadOnly _confirmedNoiseBlanker As New Dictionary(Of RigExtensionNoiseBlankerSetting, Integer)()

    ''' <summary>The TUNE and noise-blanker controls' handlers (in the panel's TUNE/NB part).</summary>
    Partial Private Sub WireTuneAndNoiseBlanker()
    End Sub

    Private Sub AddTuneControls(panel As Panel, x As Integer, y As Integer)
        Place(panel, _tuneButton, x, y)
        Place(panel, _ledTune, x + 80, y + 17)
    End Sub

    Private Sub AddNoiseBlankerControls(panel As Panel, x As Integer, y As Integer)
        Place(panel, _sliderNbDepth, x, y)
        Place(panel, _sliderNbWidth, x + 158, y)
        _sliderNbDepth.Visible = False
        _sliderNbWidth.Visible = False
    End Sub

    Private Sub SendQuery(query As String)
        SendSupportedQueries(query)
    End Sub

    Private Sub RunOnUi(action As Action)
        If IsDisposed Then Return
        If InvokeRequired Then BeginInvoke(action) Else action()
    End Sub

    Private Shared Function InvF2(value As Double) As String
        Return value.ToString("F2", CultureInfo.InvariantCulture)
    End Function

    Private Function NoiseBlankerSlider(setting As RigExtensionNoiseBlankerSetting) As ClassRemoteControlV2Slider
        Return If(setting = RigExtensionNoiseBlankerSetting.Depth, _sliderNbDepth, _sliderNbWidth)
    End Function

    Private Function ConfirmedNoiseBlankerValue(setting As RigExtensionNoiseBlankerSetting) As Integer?
        Dim value As Integer
        Return If(_confirmedNoiseBlanker.TryGetValue(setting, value), value, CType(Nothing, Integer?))
    End Function

    ''' <summary>A TUNE that runs on is ended after TuneSafetyMs, so a lost stop never leaves the carrier on.</summary>
    Private Async Sub StartTuneSafety()
        Dim generation = _tuneGeneration
        Await Task.Delay(TuneSafetyMs)
        If generation = _tuneGeneration AndAlso _tuneActive Then EndNativeTuneIfCurrent(generation, "the safety time ran out")
    End Sub

    ''' <summary>The rig's PTT answer ("t") during a native TUNE shows it went to TX.</summary>
    Private Sub ObserveNativeTuneTx()
        If _tuneActive AndAlso _tuneNative AndAlso _pttOn Then _tuneSawTx = True
    End Sub

    Private Async Sub EndNativeTuneIfCurrent(generation As Integer, reason As String)
        If generation <> _tuneGeneration OrElse Not _tuneActive Then Return
        _tuneGeneration += 1
        _tuneActive = False
        _tuneSawTx = False
        _tuneButton.IsActive = False
        _ledTune.IsOn = False
        RaiseDebug("TUNE ended: " & reason)
        Dim ext = _hub?.GetVendorExtension()
        If _tuneNative AndAlso _tuneCarrierSent AndAlso ext IsNot Nothing Then
            Try
                Await ext.TrySetTuneCarrierAsync(False, _hub)
            Catch ex As Exception
                RaiseDebug("TUNE stop failed: " & ex.Message)
            End Try
        End If
        _tuneNative = False
        _tuneCarrierSent = False
    End Sub

End Class
End Namespace
