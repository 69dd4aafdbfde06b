Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.Text

Namespace CW1
''' <summary>
''' Tests for CW keying and the Mute RX during TX setting: whether the receive audio goes quiet
''' while the local operator is keying the radio, whichever PTT route keys it. The setting mutes
''' a Box PTT only when it is on, so a Box PTT with it off keeps the receiver live. Box Emulator
''' keying is not a PTT: it leaves the PTT light off and the receive audio playing. While a PTT
''' is held, the emulator's keying lines and its STOP:ALL release do not end the over; only the
''' PTT going off does. The same holds for the serial footswitch PTT, which keys through the PTT
''' authority and mutes the receive audio like the Box's own PTT.
''' </summary>
Friend Module TestCwKeyingRxMute
    ''' <summary>
    ''' Reaches the form's private instance fields and methods. A misspelled or renamed member makes
    ''' GetField or GetMethod return Nothing, and the call on it throws, which ends the run as a
    ''' single failure.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Function RunTests() As String
        Dim total As Integer = 0
        Dim failed As Integer = 0
        Dim sb As New StringBuilder

        ' Passes go to total and failures to failed, so the "passed" figure in the header counts
        ' passes only, not every check.
        Dim Assert As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then total += 1 Else failed += 1
                sb.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
            End Sub

        ' Saved so that the Finally block puts the process-wide license context back even if a
        ' check throws.
        Dim oldCtx As System.ComponentModel.LicenseContext = System.ComponentModel.LicenseManager.CurrentContext
        Try
            ' Run the form under the designer's license context so that it leaves its
            ' design time hardware alone, and with no synchronization context, so that
            ' nothing is posted back to a UI thread during the test.
            System.ComponentModel.LicenseManager.CurrentContext = New System.ComponentModel.Design.DesigntimeLicenseContext()
            System.Threading.SynchronizationContext.SetSynchronizationContext(Nothing)

            Using frm As New FormRemoteConnect()
                frm.StartPosition = FormStartPosition.Manual
                ' Shown far off screen so that the form gets a handle and its controls update
                ' without a window appearing.
                frm.Location = New Point(-20000, -20000)
                frm.ShowInTaskbar = False
                frm.Show()
                ' Processes the messages queued by Show before any field is set.
                Application.DoEvents()

                Dim frmType As Type = GetType(FormRemoteConnect)
                Dim SetField As Action(Of String, Object) =
                    Sub(name As String, value As Object)
                        frmType.GetField(name, Flags).SetValue(frm, value)
                    End Sub
                Dim GetBool As Func(Of String, Boolean) =
                    Function(name As String) CBool(frmType.GetField(name, Flags).GetValue(frm))
                Dim Invoke As Action(Of String, Object()) =
                    Sub(name As String, args As Object())
                        frmType.GetMethod(name, Flags).Invoke(frm, args)
                    End Sub
                ' Pumps messages five times with a 5 ms pause each, about 25 ms in all, so that
                ' posted UI updates land before a check reads the state.
                Dim Drain As Action =
                    Sub()
                        For i As Integer = 1 To 5
                            Application.DoEvents()
                            System.Threading.Thread.Sleep(5)
                        Next
                    End Sub

                ' Marks the form as a client with signaling, the box service and the peer all
                ' connected, so the PTT and mute handlers act as in a live session.
                SetField("_currentInstanceRole", "Client")
                SetField("_isSignalingConnectedForUi", True)
                SetField("_isDL2CCStarted", True)
                SetField("_isPeerConnected", True)
                ' Running this suite of tests writes no settings.
                Assert(GetBool("_isLoadingSettings"), "No settings are written (the form was not loaded)")
                ' No PTT keys the radio, and the receive audio plays through.
                frm.cbMuteRx.Checked = False
                ' Plain Mute RX is cleared first, so any mute seen later comes only from the
                ' during-TX setting.
                frm.cbMuteRxDuringTx.Checked = True
                Drain()
                Assert(Not GetBool("_rxMuteApplied"),
                       "Mute RX during TX on, receiving: the receive audio plays")

                ' Box Emulator CW keying: key down then key up, injected as the lines it sends.
                Invoke("NoteEmulatorKeyingActivity", New Object() {"TX:1 0 40000"})
                Invoke("NoteEmulatorKeyingActivity", New Object() {"TX:2 1 40000"})
                Drain()
                Assert(frm.lblCwTrafficLight.Text.Contains("CW Active"),
                       $"Box Emulator keying: the CW light shows it ('{frm.lblCwTrafficLight.Text}')")
                Assert(Not GetBool("_isPttAsserted"), "Box Emulator keying is not a PTT")
                Assert(Not GetBool("_rxMuteApplied"),
                       "Box Emulator keying with Mute RX during TX on: the receive audio keeps playing")

                ' The PTT light stays off, as with a Box.
                Invoke("UpdatePttTrafficLight", Nothing)
                Drain()
                Assert(frm.lblPttTrafficLight.Text.Contains("PTT OFF"),
                       $"Box Emulator keying: the PTT light stays off, as with a Box ('{frm.lblPttTrafficLight.Text}')")

                ' The emulator's release with nothing keyed changes nothing; a Box PTT on mutes.
                Invoke("NoteEmulatorKeyingActivity", New Object() {"STOP:ALL"})
                Drain()
                Assert(Not GetBool("_rxMuteApplied") AndAlso Not GetBool("_isPttAsserted"),
                       "Box Emulator STOP:ALL: nothing muted, no PTT")
                Invoke("DL2CCService_PttStateChanged", New Object() {True})
                Drain()
                Assert(GetBool("_rxMuteApplied"),
                       "Box PTT on with Mute RX during TX on: the receive audio is muted")

                ' While the Box PTT is held, the emulator's keying and its STOP:ALL release do
                ' not end the over; it ends only when the Box PTT goes off.
                Invoke("NoteEmulatorKeyingActivity", New Object() {"TX:3 0 120000"})
                Drain()
                Invoke("NoteEmulatorKeyingActivity", New Object() {"STOP:ALL"})
                Drain()
                Assert(GetBool("_isPttAsserted") AndAlso GetBool("_rxMuteApplied"),
                       "The emulator's release does not end a Box PTT: still keyed and muted")
                Invoke("DL2CCService_PttStateChanged", New Object() {False})
                Drain()
                Assert(Not GetBool("_rxMuteApplied"), "Box PTT off: the receive audio is back at once")

                ' Serial footswitch PTT, taken locally: keying through the authority mutes the
                ' receive audio in USB too. The emulator's edges and its release leave such an
                ' over keyed and muted, as they do a Box PTT.
                Dim authority = New ClassRemotePttAuthority(Function() False,
                                                            Nothing,
                                                            Function() "USB",
                                                            Function() 120,
                                                            Function() MicPolicy.Auto,
                                                            Sub(isOn As Boolean)
                                                            End Sub,
                                                            Sub(gateOn As Boolean)
                                                            End Sub,
                                                            Function() CType(True, Boolean?),
                                                            Sub(verb As String)
                                                            End Sub,
                                                            Sub(category As String, message As String)
                                                            End Sub)
                ' Forwards the authority's state changes to the form's handler. Without this,
                ' keying the authority would never reach _rxMuteApplied. It must be attached
                ' before the footswitch begins.
                AddHandler authority.AuthorityStateChanged,
                    Sub(isKeyed As Boolean, source As PttSource)
                        Invoke("PttAuthority_StateChanged", New Object() {isKeyed, source})
                    End Sub
                ' The authority is put into the form before BeginSerialFootswitchPtt, so the
                ' footswitch keys through it.
                SetField("_pttAuthority", authority)
                Invoke("BeginSerialFootswitchPtt", Nothing)
                Drain()
                Assert(authority.IsKeyed AndAlso GetBool("_rxMuteApplied"),
                       "Serial footswitch in USB: the over keys through the audio PTT and the receive audio is muted")
                Invoke("NoteEmulatorKeyingActivity", New Object() {"TX:4 0 40000"})
                Invoke("NoteEmulatorKeyingActivity", New Object() {"STOP:ALL"})
                Drain()
                Assert(authority.IsKeyed AndAlso GetBool("_rxMuteApplied"),
                       "Serial footswitch in USB: emulator edges and their release leave the over keyed and muted")
                Invoke("EndSerialFootswitchPtt", New Object() {"pedal released"})
                Drain()
                Assert(Not authority.IsKeyed AndAlso Not GetBool("_rxMuteApplied"),
                       "Serial footswitch released: unkeyed and the receive audio is back at once")
                ' Cleared so that the Box PTT checks that follow run without the authority.
                SetField("_pttAuthority", Nothing)

                ' The other half: "Mute RX during TX" off does not mute a Box PTT at all.
                frm.cbMuteRxDuringTx.Checked = False
                Invoke("DL2CCService_PttStateChanged", New Object() {True})
                Drain()
                Assert(Not GetBool("_rxMuteApplied"), "Mute RX during TX off: a Box PTT does not mute")
                ' Releases the PTT so the form is left unkeyed before it is disposed.
                Invoke("DL2CCService_PttStateChanged", New Object() {False})
                Drain()

                frm.Hide()
            End Using
        Catch ex As Exception
            ' Any exception counts as one failure, and the checks after it do not run.
            failed += 1
            sb.AppendLine("FAIL exception: " & ex.ToString())
        Finally
            System.ComponentModel.LicenseManager.CurrentContext = oldCtx
        End Try

        ' Inserted at the top only after every check has run, so the counts are final.
        sb.Insert(0, $"CW keying and Mute RX during TX: {total} passed, {failed} failed.{vbCrLf}")
        Return sb.ToString()
    End Function

End Module
End Namespace
