Namespace CW1
Partial Public Class FormDecoding
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>The standalone TX Decoder window that is open now (the Keyer relays CW through its Box).</summary>
    Private Shared _activeStandalone As FormDecoding

    Private _winkeyProxy As ClassWinkeyProxyService

    Public Event WinkeyProxyStateChanged As WinkeyProxyStateChangedEventHandler
    ''' <summary>The raw bytes a logger wrote to the WinKeyer port, for a listener such as the
    ''' DX Arena's logger link.</summary>
    Public Event WinkeyLoggerBytes As WinkeyLoggerBytesEventHandler

    Public Shared ReadOnly Property ActiveStandaloneInstance As FormDecoding
        Get
            Dim form = _activeStandalone
            Return If(form Is Nothing OrElse form.IsDisposed, Nothing, form)
        End Get
    End Property

    Private Sub FormDecoding_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If ShowStandaloneControls Then _activeStandalone = Me
        BtnWinkey.Visible = WinkeyProxyAllowed
        LedWinkey.Visible = WinkeyProxyAllowed
        LabelWinkeyStatus.Visible = WinkeyProxyAllowed
    End Sub

    Private Async Sub FormDecoding_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If ReferenceEquals(_activeStandalone, Me) Then _activeStandalone = Nothing
        Await StopWinkeyProxyAsync()
    End Sub

    ''' <summary>The Winkey button starts or stops the proxy on the port from the settings.</summary>
    Private Async Sub BtnWinkey_Click(sender As Object, e As EventArgs) Handles BtnWinkey.Click
        If _winkeyProxy IsNot Nothing AndAlso _winkeyProxy.IsRunning Then
            Await StopWinkeyProxyAsync()
        Else
            Await ApplyWinkeyProxySettingsAsync(True, ClassGeneralSettingsStore.CwWinkeyProxyComPort)
        End If
    End Sub

    Private Sub WinkeyProxy_StateChanged(state As ClassWinkeyProxyService.WinkeyProxyState)
        UpdateWinkeyStatusUi(state)
        RaiseEvent WinkeyProxyStateChanged(state)
    End Sub

    Private Sub WinkeyProxy_StatusChanged(message As String)
        Debug.WriteLine("[Winkey Proxy] " & message)
    End Sub

    Private Sub WinkeyProxy_LoggerBytes(bytes As Byte())
        RaiseEvent WinkeyLoggerBytes(bytes)
    End Sub

    Private Sub UpdateWinkeyStatusUi(state As ClassWinkeyProxyService.WinkeyProxyState)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() UpdateWinkeyStatusUi(state))
            Return
        End If
        LedWinkey.IsOn = state = ClassWinkeyProxyService.WinkeyProxyState.Listening
        Select Case state
            Case ClassWinkeyProxyService.WinkeyProxyState.Listening
                LabelWinkeyStatus.Text = "Winkey on " & ClassGeneralSettingsStore.CwWinkeyProxyComPort
            Case ClassWinkeyProxyService.WinkeyProxyState.Faulted
                LabelWinkeyStatus.Text = "Winkey port not available"
            Case Else
                LabelWinkeyStatus.Text = "Winkey off"
        End Select
    End Sub

End Class
End Namespace
