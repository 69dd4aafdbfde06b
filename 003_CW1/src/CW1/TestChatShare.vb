' Runs a self-checking pass over the share-link dialog and the QR renderer, and returns a text log
' instead of throwing. Every check goes through a local assert that counts passes and aborts the
' run on the first failure, so the summary reports at most one failure. The license context is
' switched to design-time for the run and restored in Finally. When an environment variable names
' a directory, the room loop also writes QR images, expected URLs and dialog screenshots there as
' fixtures.
Imports System.IO

Namespace CW1
Public Module TestChatShare

    Public Function RunTests() As String
        Dim passed As Integer
        Dim log As New System.Text.StringBuilder
        Dim license = System.ComponentModel.LicenseManager.CurrentContext
        ' The previous context is saved above so that Finally can restore it even when a check
        ' fails.
        System.ComponentModel.LicenseManager.CurrentContext = New System.ComponentModel.Design.DesigntimeLicenseContext()

        Dim assert As Action(Of Boolean, String) =
            Sub(ok, name)
                ' Throwing ends the whole run, and the Catch reports this as the single failure.
                If Not ok Then Throw New InvalidOperationException(name)
                passed += 1
                log.AppendLine("PASS " + name)
            End Sub

        Try
            Dim fixtureDir = Environment.GetEnvironmentVariable("BRATENIA_CHAT_QR_FIXTURES")
            If Not String.IsNullOrEmpty(fixtureDir) Then Directory.CreateDirectory(fixtureDir)

            ' The cases cover the empty lobby, spaces, non-ASCII and reserved characters, a long
            ' token, and a 32-character name.
            Dim rooms = New String() {"", "Meeting Point", "Grüße & CQ+ 50% #,| (QRS)", "PQ_TEST_PEER_1234567890", New String("A"c, 32)}

            For i = 0 To rooms.Length - 1
                Dim room = rooms(i)
                Using dlg As New FormShareUrl()
                    dlg.SetRoom(room)
                    ' For example, "Meeting Point" gives ".../cwchat/?channel=Meeting%20Point",
                    ' while the empty room gives the bare base URL.
                    Dim expected = "https://cw.morse-hub.example/cwchat/" + If(room = "", "", "?channel=" + Uri.EscapeDataString(room))
                    assert(dlg.TxtUrl.Text = expected, "Canonical URL for " + If(room = "", "lobby", room))
                    assert(dlg.Text = If(room = "", "Share link", "Share room"), "Sharing title matches destination")
                    assert(dlg.PicQr.Image IsNot Nothing AndAlso dlg.PicQr.Image.Width = 220, "QR rendered for " + i.ToString)
                    ClassRemoteControlV2Theme.ApplyRuntimePalette(dlg)
                    ' The palette is applied after the QR is rendered, so this checks that theming
                    ' leaves its background white.
                    assert(dlg.PicQr.BackColor = Color.White, "Theme preserves white QR background")
                    For Each item As Control In dlg.Controls
                        ' Every direct child control must lie fully inside the client area.
                        assert(dlg.ClientRectangle.Contains(item.Bounds), "Layout contains " + item.GetType().Name)
                    Next

                    If Not String.IsNullOrEmpty(fixtureDir) Then
                        dlg.PicQr.Image.Save(Path.Combine(fixtureDir, "qr-" + i.ToString + ".png"), System.Drawing.Imaging.ImageFormat.Png)
                        File.WriteAllText(Path.Combine(fixtureDir, "qr-" + i.ToString + ".txt"), expected)
                        ' If the private method is missing, GetMethod returns Nothing and Invoke
                        ' throws, which counts as a failure.
                        GetType(FormShareUrl).GetMethod("InitializeV2Shell", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).Invoke(dlg, Nothing)
                        dlg.StartPosition = FormStartPosition.Manual
                        ' The form is placed off-screen so it can be shown, and DoEvents lets it
                        ' paint before DrawToBitmap captures it.
                        dlg.Location = New Point(-32000, -32000)
                        dlg.ShowInTaskbar = False
                        dlg.Show()
                        Application.DoEvents()
                        Using bmp As New Bitmap(dlg.Width, dlg.Height)
                            dlg.DrawToBitmap(bmp, dlg.ClientRectangle)
                            bmp.Save(Path.Combine(fixtureDir, "dialog-" + i.ToString + ".png"), System.Drawing.Imaging.ImageFormat.Png)
                        End Using
                        dlg.Hide()
                    End If

                    ' Reusing the same dialog checks that SetRoom replaces the earlier URL and
                    ' image; the parentheses must appear encoded as %28 and %29.
                    dlg.SetRoom("Fast Channel (QRQ)")
                    assert(dlg.TxtUrl.Text.EndsWith("?channel=Fast%20Channel%20%28QRQ%29") AndAlso dlg.PicQr.Image IsNot Nothing, "Room replacement refreshes QR")
                End Using
            Next

            ' The trailing space must be dropped, and & and ? must be percent-encoded.
            assert(FormShareUrl.BuildShareUrl(" A&B? ").EndsWith("?channel=A%26B%3F"), "Query data is escaped")

            Using listenQr = ClassShareQrCode.Render("https://remote.morse-hub.example/listen/?id=test", 184)
                assert(listenQr.Width = 184, "Web-listen QR renderer still supports its card size")
            End Using

            ' This line is reached only when every assert has passed.
            log.AppendLine($"{passed} passed, 0 failed.")
        Catch ex As Exception
            log.AppendLine("FAIL " + ex.ToString)
            log.AppendLine($"{passed} passed, 1 failed.")
        Finally
            System.ComponentModel.LicenseManager.CurrentContext = license
        End Try

        Return log.ToString()
    End Function

End Module
End Namespace
