' Sends passband, preamp, attenuator and antenna requests from the remote-control form through the
' hub's vendor extension when one exists. Preamp and attenuator fall back to text rig commands and
' a readback query when the extension gives no answer. Their buttons then stay pending until the
' rig reports. Antenna handling reads the IC-7610 main antenna state, may change it, then reads it
' again. Two in-progress flags stop overlapping reads and changes from interleaving, and after
' each await the code checks that the form and hub are still current before touching controls.
Imports System.Globalization

Namespace CW1
Partial Public Class FormRemoteControlV2
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Returns True whenever the extension gives any answer, even False, so True means the vendor
    ''' path handled the request, not that it succeeded. No extension, an exception or a Nothing
    ''' reply all return False.
    ''' </summary>
    Private Async Function TryVendorPbtAsync(edge As RigExtensionPbtEdge, sliderValue As Integer) As Task(Of Boolean)
        Dim ext As IRigVendorExtension = _hub?.GetVendorExtension()
        If ext Is Nothing Then Return False
        ' The mode is copied before the await so the extension gets the mode in effect when the
        ' slider moved.
        Dim modeSnapshot As String = _currentMode
        Dim sent? As Boolean = Nothing
        Try
            sent = Await ext.TrySetPbtAsync(modeSnapshot, edge, sliderValue, _hub).ConfigureAwait(False)
        Catch ex As Exception
            sent = Nothing
        End Try
        Return sent.HasValue
    End Function

    Private Async Sub OnSetPreampFrom(btn As ClassRemoteControlV2RigButton)
        Dim stage As Integer = TagAsInt(btn, 0)
        Dim icom As IRigVendorExtension = _hub?.GetVendorExtension()
        If icom IsNot Nothing Then
            Dim result? As Boolean = Nothing
            Try
                ' ConfigureAwait(True) resumes on the UI thread, which the button updates below
                ' need. A thrown exception leaves result as Nothing, the same as an unsupported
                ' request.
                result = Await icom.TrySetPreampAsync(stage, _hub).ConfigureAwait(True)
            Catch ex As Exception
            End Try
            ' Any answer ends here. On False the stage is not stored, and only Nothing falls
            ' through to the text-command path.
            If result.HasValue Then
                If result.Value Then
                    _preampStage = stage
                    RefreshPreampButtons()
                End If
                RaiseDebug($"PREAMP stage {stage} via vendor extension: {If(result.Value, "sent", "send failed")}")
                Return
            End If
        End If
        RaiseDebug($"PREAMP stage {stage} requested; buttons follow the rig's readback")
        ' Without a vendor answer, the buttons are marked pending and settle only when the
        ' readback query's reply arrives.
        MarkStagePending(btn, {_btnPreampOff, _btnPreamp1, _btnPreamp2}, "PREAMP")
        SendRig("L PREAMP " & stage.ToString(CultureInfo.InvariantCulture))
        SendSupportedQueries("l PREAMP")
    End Sub

    Private Async Sub OnSetAttFrom(btn As ClassRemoteControlV2RigButton)
        Dim stage As Integer = TagAsInt(btn, 0)
        Dim icom As IRigVendorExtension = _hub?.GetVendorExtension()
        If icom IsNot Nothing Then
            Dim result? As Boolean = Nothing
            Try
                ' Same vendor-first, text-fallback flow as the preamp handler.
                result = Await icom.TrySetAttenuatorAsync(stage, _hub).ConfigureAwait(True)
            Catch ex As Exception
            End Try
            If result.HasValue Then
                If result.Value Then
                    _attStage = stage
                    RefreshAttButtons()
                End If
                RaiseDebug($"ATT {stage} dB via vendor extension: {If(result.Value, "sent", "send failed")}")
                Return
            End If
        End If
        RaiseDebug($"ATT {stage} dB requested; buttons follow the rig's readback")
        MarkStagePending(btn, {_btnAttOff, _btnAtt1, _btnAtt2, _btnAtt3}, "ATT")
        SendRig("L ATT " & stage.ToString(CultureInfo.InvariantCulture))
        SendSupportedQueries("l ATT")
    End Sub

    ''' <summary>
    ''' selectedAntenna 0 keeps the current antenna and toggleRx flips the RX state. With neither
    ''' set, the call is a plain refresh.
    ''' </summary>
    Private Async Sub UpdateIcomAntennaAsync(Optional selectedAntenna As Integer = 0, Optional toggleRx As Boolean = False)
        If Not IsIcom7610() OrElse _changingAntenna Then Return
        Dim rxRequested As Boolean = selectedAntenna <> 0 OrElse toggleRx
        ' A plain read yields to any running read or change. A change still runs during a read,
        ' and that read then drops its result.
        If Not rxRequested AndAlso _readingAntenna Then Return
        Dim hub = _hub
        Dim extension = TryCast(hub.GetVendorExtension(), ClassIcomVendorExtension)
        If extension Is Nothing Then Return
        If rxRequested Then
            _changingAntenna = True
        Else
            _readingAntenna = True
        End If
        Try
            Dim rxState? = Await extension.ReadMainAntennaAsync(hub)
            ' Any await may outlast the form or a hub swap, so stale results are dropped.
            If Me.IsDisposed OrElse Me.Disposing OrElse Not ReferenceEquals(_hub, hub) OrElse Not IsIcom7610() Then Return
            If Not rxRequested AndAlso _changingAntenna Then Return
            If rxRequested AndAlso rxState.HasValue Then
                ' Example: readback (2, False), selectedAntenna 0 and toggleRx True give target
                ' (2, True). That differs from the readback, so it is written and read back.
                Dim targetAntenna As Integer = If(selectedAntenna = 0, rxState.Value.Item1, selectedAntenna)
                Dim targetRxState As Boolean = If(toggleRx, Not rxState.Value.Item2, rxState.Value.Item2)
                If targetAntenna <> rxState.Value.Item1 OrElse targetRxState <> rxState.Value.Item2 Then
                    Await extension.SetMainAntennaAsync(hub, targetAntenna, targetRxState)
                    rxState = Await extension.ReadMainAntennaAsync(hub)
                    If Me.IsDisposed OrElse Me.Disposing OrElse Not ReferenceEquals(_hub, hub) OrElse Not IsIcom7610() Then Return
                    ' Warns only on a toggle that the rig's readback did not confirm.
                    If rxState.HasValue AndAlso rxState.Value.Item2 <> targetRxState AndAlso toggleRx Then
                        ClassThemedMessageBox.Show(Me, "The IC-7610 did not confirm the RX change. Check that Antenna Type is set to RX-ANT on the radio.", "RX antenna")
                    End If
                End If
            End If
            ' A missing readback shows antenna 0 and hides the RX LED.
            Dim antenna = If(rxState.HasValue, rxState.Value.Item1, 0)
            _activeAntenna = antenna
            _btnRxAnt.ShowActiveLed = rxState.HasValue
            _btnRxAnt.IsActive = rxState.HasValue AndAlso rxState.Value.Item2
            _btnRxAnt.SubCaption = If(rxState.HasValue, If(_btnRxAnt.IsActive, "ON", "OFF"), "")
            RefreshAntennaButtons()
        Catch ex As Exception
            RaiseDebug("IC-7610 antenna command failed: " & ex.Message)
            If Not Me.IsDisposed AndAlso Not Me.Disposing AndAlso ReferenceEquals(_hub, hub) Then
                _activeAntenna = 0
                _btnRxAnt.ShowActiveLed = False
                _btnRxAnt.IsActive = False
                _btnRxAnt.SubCaption = ""
                RefreshAntennaButtons()
            End If
        Finally
            ' Clears only the flag this call set, so a concurrent operation keeps its own guard.
            If rxRequested Then
                _changingAntenna = False
            Else
                _readingAntenna = False
            End If
        End Try
    End Sub

End Class
End Namespace
