Imports System.Text

Namespace CW1
''' <summary>
''' Checks the tooltips on the Remote Control V2 panel and the waterfall form.
''' Every button, slider, field, list, readout, badge and the knob should have
''' one, it should say what the thing does, and it should stay short: at most
''' three lines of 100 characters so it fits the screen.
'''
''' Every check comes back as a name and true or false, and an unexpected
''' exception is reported as a failed check. Nothing here opens a radio.
''' </summary>
Module TestRemoteControlTooltips

    Private Const MaxLines As Integer = 3            ' at most this many lines on one tooltip
    Private Const MaxLineLength As Integer = 100     ' and so many characters at most on one line

    Private ReadOnly Flags As Reflection.BindingFlags =
        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic

    Public Function RunTests() As String
        Dim built As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        Dim check As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then passed += 1 Else failed += 1
                ' Each check adds one line, in the order the checks run.
                built.AppendLine(If(ok, "PASS ", "FAIL ") & name)
            End Sub

        ' The form constructors create the VFO knobs, which work with the knob
        ' hotkeys; keep hotkey capture suppressed for the run and restore it after.
        Dim previouslySuppressed As Boolean = ClassVfoKnobHotkeys.CaptureSuppressed
        ' Set this before any form is built, because the constructors create the VFO knobs. The
        ' Finally block restores the earlier value even when a group throws.
        ClassVfoKnobHotkeys.CaptureSuppressed = True
        Try
            RunPanelCoverageTests(check)
            RunPanelStateTests(check)
            RunWaterfallTests(check)
        Catch ex As Exception
            ' An exception here ends the remaining groups. It still counts as one failed check, so
            ' the header never shows a clean run.
            check(False, "unexpected exception: " & ex.ToString())
        Finally
            ClassVfoKnobHotkeys.CaptureSuppressed = previouslySuppressed
        End Try

        ' The totals are known only after every group has run, so the header goes in at the front.
        built.Insert(0, $"Remote Control tooltips: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return built.ToString()
    End Function

    ''' <summary>
    ''' Reads a private member of the panel or the waterfall - buttons, fields,
    ''' timers and so on - so the test can take the same route the operator does.
    ''' </summary>
    Private Function Field(Of T)(owner As Object, name As String) As T
        Dim fieldInfo = owner.GetType().GetField(name, Flags)
        If fieldInfo IsNot Nothing Then
            Return CType(fieldInfo.GetValue(owner), T)
        End If
        ' If the name is neither a non-public field nor a property, GetProperty returns Nothing
        ' and this call throws. RunTests reports that as a failure.
        Return CType(owner.GetType().GetProperty(name, Flags Or Reflection.BindingFlags.Public).GetValue(owner), T)
    End Function

    ''' <summary>
    ''' Sets a private field of the panel, for the instance-state work such as
    ''' RX FOCUS on or off.
    ''' </summary>
    Private Sub SetField(owner As Object, name As String, value As Object)
        ' Only non-public fields are found here. Unlike Field, this has no property fallback.
        owner.GetType().GetField(name, Flags).SetValue(owner, value)
    End Sub

    ''' <summary>
    ''' Runs a private member function of the panel - the RX focus refresh, the
    ''' filter rebuild, the reapplies - so the test can drive the same routes the
    ''' operator does.
    ''' </summary>
    Private Function Invoke(owner As Object, name As String, ParamArray args As Object()) As Object
        ' Flags has no Public, so only non-public methods are found. The name must not be
        ' overloaded, or GetMethod throws AmbiguousMatchException.
        Dim method = owner.GetType().GetMethod(name, Flags)
        Return method.Invoke(owner, args)
    End Function

    ''' <summary>
    ''' The control a tool tip is anchored to, read from the non-public
    ''' TopLevelControl property of the provider.
    ''' </summary>
    Private Function AnchorOf(tip As ToolTip) As Object
        Return GetType(ToolTip).GetProperty("TopLevelControl",
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(tip)
    End Function

    ''' <summary>The controls the operator works with.</summary>
    Private Function IsOperatorControl(c As Control) As Boolean
        ' Plain labels and panels are not operator controls and need no tip.
        Return TypeOf c Is ClassRemoteControlV2RigButton OrElse
               TypeOf c Is ClassRemoteControlV2Slider OrElse
               TypeOf c Is TextBox OrElse
               TypeOf c Is ListBox OrElse
               TypeOf c Is ComboBox OrElse
               TypeOf c Is ClassRemoteControlV2SegmentDisplay OrElse
               TypeOf c Is ClassRemoteControlV2RxTxBadge OrElse
               TypeOf c Is ClassRemoteControlV2VfoKnob
    End Function

    ''' <summary>
    ''' Names a control for the fail message - the caption of a button, the label
    ''' of a slider - so a missing tooltip can be found in the window.
    ''' </summary>
    Private Function Describe(c As Control) As String
        Dim button = TryCast(c, ClassRemoteControlV2RigButton)
        If button IsNot Nothing Then Return $"button '{button.Caption}'"
        Dim slider = TryCast(c, ClassRemoteControlV2Slider)
        If slider IsNot Nothing Then Return $"slider '{slider.Label}'"
        ' Location is relative to the parent control, not to the form.
        Return $"{c.GetType().Name} at {c.Location}"
    End Function

    ''' <summary>
    ''' Whether a tooltip keeps to the limits: at most three lines and no line
    ''' longer than a hundred characters.
    ''' </summary>
    Private Function IsShort(text As String) As Boolean
        ' The text is split on Environment.NewLine only, so a bare line feed does not start a new
        ' line. An empty tip gives one part of length 0 and passes; missing tips are caught by
        ' their own check.
        Dim parts = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        ' Three lines of 100 characters pass. A fourth line, or a line of 101 characters, fails.
        Return parts.Length <= MaxLines AndAlso parts.All(Function(l) l.Length <= MaxLineLength)
    End Function

    Private Sub RunPanelCoverageTests(check As Action(Of Boolean, String))
        Using form As New FormRemoteControlV2(Nothing)
            Dim tip As ToolTip = Field(Of ToolTip)(form, "_panelToolTip")
            check(AnchorOf(tip) Is form, "the panel's tooltip provider is anchored to the panel form")

            ' The tab and chrome strips are left out of the panel controls.
            ' Everything else should have its tooltip, the knob and the readouts
            ' and badges included.
            Dim exempt As New HashSet(Of Control)
            ' The strips and everything inside them are exempt. Only operator controls elsewhere
            ' must carry a tip.
            For Each strip As Panel In {Field(Of Panel)(form, "_tabBar"), Field(Of Panel)(form, "_chromeBar")}
                exempt.Add(strip)
                For Each c As Control In Descendants(strip)
                    exempt.Add(c)
                Next
            Next

            Dim operators = Descendants(form).
                Where(Function(c) IsOperatorControl(c) AndAlso Not exempt.Contains(c)).ToList()
            ' GetToolTip returns an empty string for a control without a tip, so length 0 means
            ' missing.
            Dim missing = operators.Where(Function(c) tip.GetToolTip(c).Length = 0).Select(AddressOf Describe).ToList()
            ' This floor keeps the coverage check from passing vacuously when the walk finds too
            ' few controls.
            check(operators.Count >= 120, $"the panel has the expected controls to cover ({operators.Count})")
            check(missing.Count = 0, "every button, slider, field, list, readout, badge and the knob has a tooltip" &
                If(missing.Count = 0, "", " - missing: " & String.Join(", ", missing)))

            ' Short: at most three lines and no line longer than a hundred
            ' characters, so the tip fits on the screen.
            Dim overlong = operators.
                Where(Function(c) Not IsShort(tip.GetToolTip(c))).
                Select(Function(c) $"{Describe(c)}: '{tip.GetToolTip(c)}'").ToList()
            check(overlong.Count = 0, $"every tooltip is at most {MaxLines} lines of {MaxLineLength} characters" &
                If(overlong.Count = 0, "", " - too long: " & String.Join(" / ", overlong)))

            ' No tooltip names a key chord.
            check(operators.All(Function(c) Not tip.GetToolTip(c).Contains("Ctrl+")), "no panel tooltip names a key chord")

            ' The RX badge under VFO B says what it means.
            Dim rxBadgeB As ClassRemoteControlV2RxTxBadge = Field(Of ClassRemoteControlV2RxTxBadge)(form, "_rxBadgeB")
            check(tip.GetToolTip(rxBadgeB) = "Lit: you receive on VFO B.", "the new RX badge under VFO B says what it means")

            ' The step buttons hold round amounts.
            Dim stepButtons = Field(Of ClassRemoteControlV2RigButton())(form, "_stepButtons")
            ' The first and last entries are taken as the smallest and largest steps.
            check(tip.GetToolTip(stepButtons(0)) = "Tune in 10 Hz steps.", $"step button text ({tip.GetToolTip(stepButtons(0))})")
            Dim kHzStep As ClassRemoteControlV2RigButton = stepButtons.Last()
            check(tip.GetToolTip(kHzStep) = "Tune in 5 kHz steps.", $"5k step button text ({tip.GetToolTip(kHzStep)})")
        End Using
    End Sub

    ''' <summary>
    ''' The tips that change with the radio's state: focus, push-to-talk, the
    ''' filter of the mode, the attenuator and preamp steps.
    ''' </summary>
    Private Sub RunPanelStateTests(check As Action(Of Boolean, String))
        Using form As New FormRemoteControlV2(Nothing)
            Dim tip As ToolTip = Field(Of ToolTip)(form, "_panelToolTip")
            Dim vfoAButton As ClassRemoteControlV2RigButton = Field(Of ClassRemoteControlV2RigButton)(form, "_vfoAButton")
            Dim vfoBButton As ClassRemoteControlV2RigButton = Field(Of ClassRemoteControlV2RigButton)(form, "_vfoBButton")

            ' RX FOCUS changes the meaning of the VFO buttons.
            SetField(form, "_vfoBButtonMovesRx", True)
            ' Setting the field does not change any tooltip by itself; the refresh has to run
            ' after it.
            Invoke(form, "RefreshRxFocusUi")
            check(tip.GetToolTip(vfoBButton).Contains("Receive and transmit on VFO B") AndAlso
                  tip.GetToolTip(vfoAButton).StartsWith("Receive"),
                  $"RX FOCUS on: B moves RX and TX, A receives ({tip.GetToolTip(vfoBButton)})")

            SetField(form, "_vfoBButtonMovesRx", False)
            Invoke(form, "RefreshRxFocusUi")
            check(tip.GetToolTip(vfoBButton).Contains("keep receiving on VFO A") AndAlso
                  tip.GetToolTip(vfoAButton) = "Tune VFO A.",
                  $"RX FOCUS off: B only tunes, you keep receiving on A ({tip.GetToolTip(vfoBButton)})")

            ' PTT changes its tooltip when it becomes a toggle ...
            Dim pttButton As ClassRemoteControlV2RigButton = Field(Of ClassRemoteControlV2RigButton)(form, "_pttButton")
            check(tip.GetToolTip(pttButton).StartsWith("Transmit while held"), $"PTT in HOLD ({tip.GetToolTip(pttButton)})")
            Invoke(form, "OnTogglePttMode")
            check(tip.GetToolTip(pttButton).StartsWith("Click to transmit"), $"PTT in TOGGLE ({tip.GetToolTip(pttButton)})")
            ' ... and a second stroke puts it back.
            Invoke(form, "OnTogglePttMode")
            ' Two toggles bring the button back to HOLD, so the form ends in the state it started
            ' with.
            check(tip.GetToolTip(pttButton).StartsWith("Transmit while held"), "PTT back in HOLD")

            ' A new filter map throws the buttons away; the new ones name their
            ' width, and the old ones lose their tooltip.
            Dim filterButtons As List(Of ClassRemoteControlV2RigButton) = Field(Of List(Of ClassRemoteControlV2RigButton))(form, "_filterButtons")
            ' This copies the old buttons before the rebuild replaces them. filterButtons is the
            ' list read before the rebuild, so the next check sees the new buttons only if the
            ' rebuild refills that same list.
            Dim thrownAway As List(Of ClassRemoteControlV2RigButton) = filterButtons.ToList()
            Invoke(form, "RebuildFilterButtonsForMode", "CW")
            check(filterButtons.Count > 0 AndAlso filterButtons.All(Function(f) tip.GetToolTip(f).StartsWith("Receive filter ") AndAlso tip.GetToolTip(f).EndsWith(" wide.")),
                  "rebuilt filter buttons: 'Receive filter ... wide.' on each - " & String.Join(", ", filterButtons.Select(Function(f) tip.GetToolTip(f))))
            ' Count > 0 requires the constructor to have built filter buttons already. Otherwise
            ' this check would pass with nothing to test.
            check(thrownAway.Count > 0 AndAlso thrownAway.All(Function(f) tip.GetToolTip(f).Length = 0),
                  $"the {thrownAway.Count} thrown-away filter buttons are off the provider")

            ' The attenuator and preamp steps are as many as the radio says it has.
            Invoke(form, "ApplyAttenuatorLevels", New List(Of Integer)() From {6, 12, 18})
            ' The three levels go to Att1 through Att3 in order: 6 gives "Attenuator 6 dB." on
            ' Att1 and 18 gives "Attenuator 18 dB." on Att3.
            check(tip.GetToolTip(Field(Of ClassRemoteControlV2RigButton)(form, "_btnAtt1")) = "Attenuator 6 dB." AndAlso
                  tip.GetToolTip(Field(Of ClassRemoteControlV2RigButton)(form, "_btnAtt3")) = "Attenuator 18 dB.",
                  "attenuator steps follow the radio's dB values")
            Invoke(form, "ApplyPreampLevels", New List(Of Integer)() From {1, 2})
            check(tip.GetToolTip(Field(Of ClassRemoteControlV2RigButton)(form, "_btnPreamp2")) = "Preamp stage 2.",
                  "two preamp stages")
            ' This runs after the two-stage case, so Preamp1 has to change its wording from a
            ' stage number to "Preamp on.".
            Invoke(form, "ApplyPreampLevels", New List(Of Integer)() From {1})
            check(tip.GetToolTip(Field(Of ClassRemoteControlV2RigButton)(form, "_btnPreamp1")) = "Preamp on.",
                  "single-stage preamp: 'Preamp on.'")
        End Using
    End Sub

    Private Sub RunWaterfallTests(check As Action(Of Boolean, String))
        ' This form is not in a Using block; the Finally block disposes it.
        Dim waterfall As New FormWaterfall(Nothing)
        Try
            ' The tips are set up here before any of them is read.
            Invoke(waterfall, "SetupTooltips")
            Dim tip As ToolTip = Field(Of ToolTip)(waterfall, "_helpToolTip")
            ' This checks which form the help provider is anchored to.
            check(AnchorOf(tip) Is waterfall, "the waterfall's help provider is anchored to the waterfall form")

            Dim toolbar = {"btnStartStop", "btnSpotFilter", "lblFrequency", "lblVfoB", "lblStep",
                "lblBandwidth", "cmbBandwidth", "lblMode", "cmbMode", "lblEdge", "cmbEdge", "picWaterfall"}
            Dim tips = toolbar.
                Select(Function(n) (Name:=n, Text:=tip.GetToolTip(Field(Of Control)(waterfall, n)))).ToList()
            Dim missing = tips.
                Where(Function(t) t.Text.Length = 0).
                Select(Function(t) t.Name).ToList()
            check(missing.Count = 0, "every toolbar control and the waterfall have a tooltip" &
                If(missing.Count = 0, "", " - missing: " & String.Join(", ", missing)))

            Dim overlong = tips.
                Where(Function(t) Not IsShort(t.Text)).
                Select(Function(t) $"{t.Name}: '{t.Text}'").ToList()
            check(overlong.Count = 0, $"every waterfall tooltip is at most {MaxLines} lines of {MaxLineLength} characters" &
                If(overlong.Count = 0, "", " - too long: " & String.Join(" / ", overlong)))

            ' The waterfall help tip says the clicks tune VFO B. The spectrum
            ' has no help text of its own; its tooltip belongs to the spot labels.
            Dim waterfallTip As String = tip.GetToolTip(Field(Of Control)(waterfall, "picWaterfall"))
            check(waterfallTip.Contains("VFO B while RX is on VFO B") AndAlso
                  waterfallTip.Contains("Right-click: set VFO B here"),
                  $"waterfall: clicks tune VFO B while RX is on it, right-click places VFO B ({waterfallTip.Replace(Environment.NewLine, " / ")})")
            check(tip.GetToolTip(Field(Of Control)(waterfall, "picSpectrum")).Length = 0,
                  "the spectrum has no help text of its own (its tooltip belongs to the spot labels)")

            ' The spot tooltip ends with the click lines.
            Dim probe As New DXSpot With {.DXCall = "DL1ABC", .Spotter = "DL2CC", .FrequencyKHz = 14025, .Comment = "CQ"}
            ' The target is Nothing, so this works only while BuildSpotTooltip is Shared.
            Dim spotTip As String = CType(GetType(FormWaterfall).GetMethod("BuildSpotTooltip", Flags).Invoke(Nothing, New Object() {probe}), String)
            ' A trailing newline on the tip would make the last part empty and fail the check.
            Dim lastLine As String = spotTip.Split(New String() {Environment.NewLine}, StringSplitOptions.None).Last()
            check(lastLine = "Click: tune to the spot. Right-click: set VFO B to the spot.",
                  $"the spot tooltip ends with the clicks ({lastLine})")
        Finally
            If waterfall IsNot Nothing Then waterfall.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' This walks the tree depth-first, with each parent yielded before its children. Nested panels
    ''' and their contents are all reached.
    ''' </summary>
    Private Iterator Function Descendants(root As Control) As IEnumerable(Of Control)
        For Each child As Control In root.Controls
            Yield child
            For Each grandChild As Control In Descendants(child)
                Yield grandChild
            Next
        Next
    End Function

End Module
End Namespace
