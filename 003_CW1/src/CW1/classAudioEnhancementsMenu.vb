' Adds a one-command right-click menu to device picker combo boxes that turns off Windows audio
' enhancements on the chosen endpoint. Each attach helper gives Attach a function that turns the
' picker's selection into an endpoint Id, or Nothing when there is no usable choice. The Id is
' captured when the menu opens, and the command is enabled only if one was found. Clicking runs
' the change asynchronously and reports the outcome in a message box.
Imports NAudio.CoreAudioApi

Namespace CW1
''' <summary>Attaches the "Turn off Windows audio enhancements" command to a picker as a
''' one-item right-click menu. Each picker passes in a Func answering the currently chosen
''' endpoint Id (or Nothing if no device is chosen)</summary>
Friend Module ClassAudioEnhancementsMenu
    Friend Const CommandText As String = "Turn off Windows audio enhancements"

    Friend Sub AttachRemote(picker As ComboBox)
        Attach(picker, Function()
                           Dim d = TryCast(picker.SelectedItem, ClassRemoteAudioDevice)
                           ' An offline remote device yields Nothing, so the command shows
                           ' disabled.
                           Return If(d Is Nothing OrElse d.IsOffline, Nothing, d.Id)
                       End Function)
    End Sub

    Friend Sub AttachPcOutput(picker As ComboBox)
        Attach(picker, Function()
                           Dim c = TryCast(picker.SelectedItem,
                                           ClassPCAudioOutput.PCAudioOutputChoice)
                           If c Is Nothing OrElse c.IsOffline Then Return Nothing
                           ' An empty DeviceId means the system default output, so it is resolved
                           ' to the current default console render endpoint when the menu opens.
                           Return If(c.DeviceId = "",
                                     DefaultOutputId(Role.Console), c.DeviceId)
                       End Function)
    End Sub

    ''' <summary>Id of the default audio render device for the given role</summary>
    Friend Function DefaultOutputId(role As Role) As String
        ' Any exception from the enumeration is swallowed by the Opening handler in Attach, which
        ' leaves the command disabled.
        Using devices As New MMDeviceEnumerator(), d = devices.GetDefaultAudioEndpoint(DataFlow.Render, role)
            Return d.ID
        End Using
    End Function

    Friend Sub Attach(picker As ComboBox, getSelectedId As Func(Of String))
        Dim rightClickedId As String = Nothing
        Dim offerDisable As ToolStripItem
        Dim menu As New ContextMenuStrip()
        offerDisable = menu.Items.Add(CommandText)
        AddHandler menu.Opening, Sub()
                                     ' Reset first so a failed lookup leaves Nothing rather than
                                     ' the Id from an earlier opening.
                                     rightClickedId = Nothing
                                     Try
                                         rightClickedId = getSelectedId()
                                     Catch
                                     End Try
                                     offerDisable.Enabled = Not String.IsNullOrWhiteSpace(rightClickedId)
                                 End Sub

        ' Apply the change to the device that was selected when the menu was shown, reporting any error
        AddHandler offerDisable.Click,
            Async Sub()
                Dim selectedId As String = rightClickedId
                If String.IsNullOrWhiteSpace(selectedId) Then Return
                Dim report As String
                Dim icon As MessageBoxIcon = MessageBoxIcon.Information
                Try
                    Dim result = Await ClassBoxAudioEnhancements.DisableSelectedAsync(selectedId)
                    report = result.Name & Environment.NewLine &
                        "Windows audio enhancements: " &
                        ClassBoxAudioEnhancements.DescribeState(result.Enhancements)
                    ' A non-empty ErrorText still reports the name and state, but under a warning
                    ' icon.
                    If result.ErrorText <> "" Then
                        report &= Environment.NewLine & result.ErrorText
                        icon = MessageBoxIcon.Warning
                    End If
                Catch ex As Exception
                    report = "Could not access the selected Windows audio device." &
                        Environment.NewLine & ex.Message
                    icon = MessageBoxIcon.Warning
                End Try
                ' The Await can finish after the picker's form has closed, so the disposed check
                ' guards its use as message box owner.
                If Not picker.IsDisposed Then
                    MessageBox.Show(picker.FindForm(), report, CommandText,
                                    MessageBoxButtons.OK, icon)
                End If
            End Sub
        picker.ContextMenuStrip = menu
        ' The menu is created here and has no other owner, so it is freed together with its
        ' picker.
        AddHandler picker.Disposed, Sub() menu.Dispose()
    End Sub
End Module
End Namespace
