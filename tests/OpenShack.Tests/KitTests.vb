Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports CW1

''' <summary>The RemoteControlV2 kit: theme, controls and window helpers, driven as the forms drive them.</summary>
Public Class KitTests

    Private Shared Sub CallProtected(target As Object, name As String, ParamArray args As Object())
        target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
                                   args.Select(Function(a) a.GetType()).ToArray(), Nothing).Invoke(target, args)
    End Sub

    <Fact>
    Public Sub ThemeProfileRecoloursDesignedColoursAndFollowsEveryChange()
        Dim saved = ClassRemoteControlV2Theme.GetSettingsSnapshot()
        Try
            Dim designedText = Color.FromArgb(215, 216, 222)
            Dim classic As New ClassRemoteControlV2ThemeSettings With {.TextVisibility = 0, .MutedTextVisibility = 0, .SurfaceSeparation = 0, .BorderContrast = 0}
            Assert.True(ClassRemoteControlV2Theme.ApplySettings(classic, False))
            Using form As New Form() With {.BackColor = Color.FromArgb(28, 31, 38)}
                Dim label As New Label() With {.ForeColor = designedText}
                Dim qr As New PictureBox() With {.BackColor = Color.White}
                form.Controls.AddRange({label, qr})

                ClassRemoteControlV2Theme.ApplySettings(New ClassRemoteControlV2ThemeSettings With {.TextVisibility = 100, .Tone = "Warm"}, False)
                ClassRemoteControlV2Theme.ApplyRuntimePalette(form)
                Assert.Equal(ClassRemoteControlV2Theme.TextPrimary, label.ForeColor)
                Assert.True(label.ForeColor.R > designedText.R, "text moves towards white")
                Assert.Equal(ClassRemoteControlV2Theme.PanelBase, form.BackColor)
                Assert.True(form.BackColor.R > form.BackColor.B, "warm tone")
                Assert.Equal(Color.White.ToArgb(), qr.BackColor.ToArgb())

                ' A second change reaches the window that already took the first.
                ClassRemoteControlV2Theme.ApplySettings(classic, False)
                ClassRemoteControlV2Theme.ApplyRuntimePalette(form)
                Assert.Equal(designedText.ToArgb(), label.ForeColor.ToArgb())
                Assert.Equal(Color.FromArgb(28, 31, 38).ToArgb(), form.BackColor.ToArgb())
            End Using
        Finally
            ClassRemoteControlV2Theme.ApplySettings(saved, False)
        End Try
    End Sub

    <Fact>
    Public Sub SliderMovesByKeyWithinBoundsAndItsReadoutFollows()
        Using slider As New ClassRemoteControlV2Slider() With {.Maximum = 10, .Value = 3, .ValueText = "3 min"}
            Dim reported As New List(Of Integer)
            AddHandler slider.ValueChanged, Sub(s, e) reported.Add(slider.Value)
            CallProtected(slider, "OnKeyDown", New KeyEventArgs(Keys.Right))
            Assert.Equal(4, slider.Value)
            Assert.Equal("4 min", slider.ValueText)
            slider.Value = 10
            CallProtected(slider, "OnKeyDown", New KeyEventArgs(Keys.Right))
            Assert.Equal({4}, reported)
        End Using
    End Sub

    <Fact>
    Public Sub MeterNeedleRisesFastAndFallsToRestInItsReleaseTime()
        Using meter As New ClassRemoteControlV2AnalogMeter()
            meter.EnableSlowRelease(0.8, 0.5)
            Dim tick = Sub() meter.GetType().GetMethod("OnAnimTick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(meter, {Nothing, EventArgs.Empty})
            Dim needle = Function() CDbl(meter.GetType().GetField("_displayValue", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(meter))
            meter.SetValue(1.0)
            tick() : tick()
            Assert.Equal(0.75, needle(), 3)
            For i = 1 To 20 : tick() : Next
            meter.SetValue(0.0)
            ' 0.8 s of 33 ms frames is 24.2 frames: not yet at rest after 24, at rest after 25.
            For i = 1 To 24 : tick() : Next
            Assert.True(needle() > 0)
            tick()
            Assert.Equal(0.0, needle())
        End Using
    End Sub

    <Fact>
    Public Sub MessageBoxButtonsGiveTheirResultsAndEscapeTheSafeOne()
        Using box As New FormThemedMessageBox(Nothing, "Continue?", "Test", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
                                              MessageBoxDefaultButton.Button2, Nothing, "LATER", Nothing)
            Dim buttons = box.Controls.OfType(Of ClassRemoteControlV2RigButton)().OrderBy(Function(b) b.Left).ToList()
            Assert.Equal({DialogResult.Yes, DialogResult.No, DialogResult.Cancel}, buttons.Select(Function(b) b.DialogResult).ToArray())
            Assert.Equal("LATER", buttons(1).Caption)
            Assert.Same(buttons(1), box.AcceptButton)
            Assert.Same(buttons(2), box.CancelButton)
        End Using
        Using box As New FormThemedMessageBox(Nothing, "Done.", "Test", MessageBoxButtons.OK, MessageBoxIcon.None,
                                              MessageBoxDefaultButton.Button1, Nothing, Nothing, Nothing)
            Assert.Equal(DialogResult.OK, DirectCast(box.CancelButton, Button).DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub WindowPlaceIsRestoredUnlessItIsOffEveryScreen()
        Dim key = "KitTests-" & Guid.NewGuid().ToString("N")
        Dim area = Screen.PrimaryScreen.WorkingArea
        Using form As New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(area.X + 40, area.Y + 30, 320, 240)}
            ClassWindowStateManager.SaveWindowState(form, key)
        End Using
        Using form As New Form() With {.Size = New Size(500, 400)}
            ClassWindowStateManager.RestoreWindowState(form, key, False)
            Assert.Equal(New Point(area.X + 40, area.Y + 30), form.Location)
            Assert.Equal(New Size(500, 400), form.Size)
        End Using
        Using form As New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(-30000, -30000, 320, 240)}
            ClassWindowStateManager.SaveWindowState(form, key)
        End Using
        Using form As New Form() With {.Location = New Point(5, 5)}
            ClassWindowStateManager.RestoreWindowState(form, key, True)
            Assert.NotEqual(-30000, form.Left)
        End Using
    End Sub

    ''' <summary>A saved place reaching past the working area, and a window centred on a smaller owner, are moved inside the area.</summary>
    <Fact>
    Public Sub WindowIsKeptInsideTheWorkingArea()
        Dim key = "KitTests-" & Guid.NewGuid().ToString("N")
        Dim area = Screen.PrimaryScreen.WorkingArea
        Using form As New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(area.X - 110, area.Y - 93, 1164, 756)}
            ClassWindowStateManager.SaveWindowState(form, key)
        End Using
        Using form As New Form() With {.Size = New Size(1164, 756)}
            ClassWindowStateManager.RestoreWindowState(form, key, False)
            Assert.Equal(area.Location, form.Location)
        End Using
        Using owner As New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(area.X, area.Y + 20, 900, 500)},
              form As New Form() With {.StartPosition = FormStartPosition.CenterParent, .Size = New Size(1164, 756), .Owner = owner}
            ClassWindowStateManager.RestoreWindowState(form, key & "-new", False)
            Assert.Equal(area.Location, form.Location)
        End Using
    End Sub

    <Fact>
    Public Sub TabStripSelectsThePageUnderAClick()
        Using tabs As New TabControl(), strip As New ClassRemoteControlV2TabStrip() With {.Size = New Size(600, 30), .BaseTabControl = tabs}
            tabs.TabPages.Add("General")
            tabs.TabPages.Add("Audio")
            Dim firstWidth = TextRenderer.MeasureText("General", strip.Font).Width + 28
            CallProtected(strip, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, firstWidth + 5, 10, 0))
            Assert.Equal(1, tabs.SelectedIndex)
            CallProtected(strip, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 10, 0))
            Assert.Equal(0, tabs.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub SwitchIsAsWideAsItsTextAndIndicatorAndCyclesThroughHeavy()
        Using switch As New ClassRemoteControlV2CheckBox() With {.Text = "Key out", .AutoSize = True, .ThreeState = True, .ThirdStateIsHeavy = True}
            Assert.Equal(TextRenderer.MeasureText("Key out", switch.Font).Width + 24, switch.GetPreferredSize(Size.Empty).Width)
            Dim states As New List(Of CheckState)
            For i = 1 To 3
                CallProtected(switch, "OnClick", EventArgs.Empty)
                states.Add(switch.CheckState)
            Next
            Assert.Equal({CheckState.Checked, CheckState.Indeterminate, CheckState.Unchecked}, states.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ChromeBarClosesItsWindowAndRaisesItsAction()
        Using form As New ClassRemoteControlV2FormBase() With {.ClientSize = New Size(400, 200)}
            Dim bar As New ClassRemoteControlV2ChromeBar() With {.Size = New Size(400, 40), .ShowActionButton = True}
            form.Controls.Add(bar)
            Dim actions = 0
            AddHandler bar.ActionButtonClicked, Sub() actions += 1
            Dim closed = False
            AddHandler form.FormClosed, Sub(s, e) closed = True
            form.Show()
            ' From the right: close, minimise, then the action, 44 px each.
            CallProtected(bar, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 400 - 44 * 2 - 20, 20, 0))
            Assert.Equal(1, actions)
            Assert.False(closed)
            CallProtected(bar, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 400 - 20, 20, 0))
            Assert.True(closed)
        End Using
    End Sub

    <Fact>
    Public Sub SplashEscapeSkipsTheLongStepOnce()
        Dim skips = 0
        FormSplash.SetMessage("Finishing startup", "Updating the callsign database")
        FormSplash.SetSkipAction("Esc: skip the callsign list update", Sub() skips += 1)
        FormSplash.ShowSplash(False)
        Try
            Dim splash = DirectCast(GetType(FormSplash).GetField("_instance", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), FormSplash)
            Assert.Contains(splash.Controls.OfType(Of Label)(), Function(l) l.Text = "Updating the callsign database")
            CallProtected(splash, "OnKeyDown", New KeyEventArgs(Keys.Escape))
            CallProtected(splash, "OnKeyDown", New KeyEventArgs(Keys.Escape))
            Assert.Equal(1, skips)
            Assert.DoesNotContain(splash.Controls.OfType(Of Label)(), Function(l) l.Text.StartsWith("Esc"))
        Finally
            FormSplash.CloseSplash()
        End Try
    End Sub

End Class
