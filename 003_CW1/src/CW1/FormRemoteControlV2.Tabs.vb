Imports System.Globalization

Namespace CW1
''' <summary>
''' The rig panel's tabs: MAIN (VFO operations, SPLIT, TUNE, transverter, modulation input, the
''' IC-7610's antennas) and AUDIO (AF/RF/squelch, preamp, attenuator, AGC, NB/NR/ANF, passband
''' tuning). Each control sends its plain rigctld command.
''' </summary>
Partial Public Class FormRemoteControlV2

    Private ReadOnly _tabPanels As New Dictionary(Of String, Panel)()
    Private ReadOnly _tabButtons As New List(Of ClassRemoteControlV2RigButton)()
    Private ReadOnly _vfoAtoBButton As ClassRemoteControlV2RigButton = VfoOpButton("A→B")
    Private ReadOnly _vfoBtoAButton As ClassRemoteControlV2RigButton = VfoOpButton("B→A")
    Private ReadOnly _vfoSwapButton As ClassRemoteControlV2RigButton = VfoOpButton("A↔B")
    Private ReadOnly _splitButton As New ClassRemoteControlV2RigButton() With {.Caption = "SPLIT", .ShowActiveLed = True, .Size = New Size(72, 32)}
    Private ReadOnly _sliderAf As New ClassRemoteControlV2Slider() With {.Label = "AF GAIN", .Minimum = 0, .Maximum = 100, .Size = New Size(150, 48)}
    Private ReadOnly _sliderRf As New ClassRemoteControlV2Slider() With {.Label = "RF GAIN", .Minimum = 0, .Maximum = 100, .Size = New Size(150, 48)}
    Private ReadOnly _sliderSql As New ClassRemoteControlV2Slider() With {.Label = "SQUELCH", .Minimum = 0, .Maximum = 100, .Size = New Size(150, 48)}
    Private ReadOnly _btnAgcFast As ClassRemoteControlV2RigButton = StageButton("AGC", "FAST", 2)
    Private ReadOnly _btnAgcMid As ClassRemoteControlV2RigButton = StageButton("AGC", "MID", 5)
    Private ReadOnly _btnAgcSlow As ClassRemoteControlV2RigButton = StageButton("AGC", "SLOW", 3)
    Private ReadOnly _btnNb As ClassRemoteControlV2RigButton = StageButton("NB", "", 0)
    Private ReadOnly _btnNr As ClassRemoteControlV2RigButton = StageButton("NR", "", 0)
    Private ReadOnly _btnAnf As ClassRemoteControlV2RigButton = StageButton("ANF", "", 0)
    Private ReadOnly _sliderPbtIn As New ClassRemoteControlV2Slider() With {.Label = "PBT IN", .Minimum = -50, .Maximum = 50, .Size = New Size(150, 48)}
    Private ReadOnly _sliderPbtOut As New ClassRemoteControlV2Slider() With {.Label = "PBT OUT", .Minimum = -50, .Maximum = 50, .Size = New Size(150, 48)}

    ''' <summary>A VFO operation button: the arrow drawn larger than the letters.</summary>
    Private Shared Function VfoOpButton(caption As String) As ClassRemoteControlV2RigButton
        Return New ClassRemoteControlV2RigButton() With {.Caption = caption, .ArrowFontSize = 13.0F, .ShowActiveLed = False, .Size = New Size(54, 32)}
    End Function

    Private Shared Sub Place(parent As Control, child As Control, x As Integer, y As Integer)
        child.Location = New Point(x, y)
        parent.Controls.Add(child)
    End Sub

    ''' <summary>A row of stage buttons behind its caption.</summary>
    Private Shared Sub PlaceRow(parent As Control, caption As String, y As Integer, buttons As ClassRemoteControlV2RigButton())
        Place(parent, New Label() With {.Text = caption, .AutoSize = False, .Size = New Size(84, 20), .ForeColor = ClassRemoteControlV2Theme.TextSection}, 8, y + 14)
        For i = 0 To buttons.Length - 1
            Place(parent, buttons(i), 96 + i * 76, y)
        Next
    End Sub

    Private Sub ShowTab(name As String)
        For Each page In _tabPanels
            page.Value.Visible = page.Key = name
        Next
        For Each b In _tabButtons
            b.IsActive = b.Caption = name
        Next
    End Sub

    Private Sub WireVfoAndAudioControls()
        AddHandler _vfoAtoBButton.Click, Sub(s, e) SetSplitFrequency(CurrentVfoAHz())
        AddHandler _vfoBtoAButton.Click, Sub(s, e) QSY(CurrentVfoBHz())
        AddHandler _vfoSwapButton.Click, AddressOf OnVfoSwap
        AddHandler _splitButton.Click, Sub(s, e) OnToggleSplit()
        AddHandler _sliderAf.MouseUp, Sub(s, e) SendRig("L AF " & InvF2(_sliderAf.Value / 100.0))
        AddHandler _sliderRf.MouseUp, Sub(s, e) SendRig("L RF " & InvF2(_sliderRf.Value / 100.0))
        AddHandler _sliderSql.MouseUp, Sub(s, e) SendRig("L SQL " & InvF2(_sliderSql.Value / 100.0))
        For Each b In {_btnAgcFast, _btnAgcMid, _btnAgcSlow}
            AddHandler b.Click, Sub(s, e) OnSetAgc(CType(s, ClassRemoteControlV2RigButton))
        Next
        For Each b In {_btnNb, _btnNr, _btnAnf}
            AddHandler b.Click, Sub(s, e) OnToggleFunction(CType(s, ClassRemoteControlV2RigButton))
        Next
        AddHandler _sliderPbtIn.MouseUp, Sub(s, e) OnPbtInCommitted(_sliderPbtIn.Value)
        AddHandler _sliderPbtOut.MouseUp, Sub(s, e) OnPbtOutCommitted(_sliderPbtOut.Value)
    End Sub

    ''' <summary>VFO A as the hub last saw it, else as the panel last showed it.</summary>
    Private Function CurrentVfoAHz() As Long
        Dim hz = If(_hub Is Nothing, 0L, _hub.GetCachedVfoAFrequency())
        Return If(hz > 0, hz, _vfoAHz)
    End Function

    Private Function CurrentVfoBHz() As Long
        Dim hz = If(_hub Is Nothing, 0L, _hub.GetCachedVfoBFrequency())
        Return If(hz > 0, hz, _vfoBHz)
    End Function

    ''' <summary>A↔B: the rig exchanges its VFOs, and the readouts and the hub's cache follow.</summary>
    Private Sub OnVfoSwap(sender As Object, e As EventArgs)
        Dim a = CurrentVfoAHz(), b = CurrentVfoBHz()
        SendRig("G XCHG")
        _vfoAHz = b : _vfoBHz = a
        _hub?.SetCachedVfoAFrequency(b)
        _hub?.SetCachedVfoBFrequency(a)
        _vfoAReadout.DisplayText = FormatHz(b)
        _vfoBReadout.DisplayText = FormatHz(a)
    End Sub

    ''' <summary>SPLIT: receive on VFO A, transmit on VFO B.</summary>
    Private Sub OnToggleSplit()
        _splitOn = Not _splitOn
        _splitButton.IsActive = _splitOn
        SendRig(If(_splitOn, "S 1 VFOB", "S 0 VFOA"))
    End Sub

    Private Sub OnSetAgc(btn As ClassRemoteControlV2RigButton)
        For Each b In {_btnAgcFast, _btnAgcMid, _btnAgcSlow}
            b.IsActive = b Is btn
        Next
        SendRig("L AGC " & TagAsInt(btn, 0).ToString(CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>NB, NR and ANF: the rig's function of the button's caption, on or off.</summary>
    Private Sub OnToggleFunction(btn As ClassRemoteControlV2RigButton)
        btn.IsActive = Not btn.IsActive
        SendRig("U " & btn.Caption & If(btn.IsActive, " 1", " 0"))
    End Sub

End Class
End Namespace
