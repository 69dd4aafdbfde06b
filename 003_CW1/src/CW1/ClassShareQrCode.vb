Imports QRCoder

Namespace CW1
''' <summary>
''' Renders a share QR code as a WinForms-friendly <see cref="Bitmap"/>, delegating the code
''' generation to QRCoder. Pure computation — no controls — so it is safe to call from any thread.
''' </summary>
Friend NotInheritable Class ClassShareQrCode

    Private Sub New()
    End Sub

    ''' <summary>Renders <paramref name="payload"/> to a fresh square <see cref="Bitmap"/> of
    ''' exactly <paramref name="sizePx"/> × <paramref name="sizePx"/>, nearest-neighbour so the
    ''' modules stay crisp when enlarged. The caller owns the returned bitmap and must dispose it.</summary>
    Friend Shared Function Render(payload As String, sizePx As Integer) As Bitmap
        Using gen = New QRCodeGenerator()
            ' ECC level L uses the fewest modules for a given payload, so each module is larger at
            ' a fixed size. A requested version of -1 lets QRCoder pick the smallest version that
            ' fits.
            Using data = gen.CreateQrCode(payload, QRCodeGenerator.ECCLevel.L, forceUtf8:=False,
                                          utf8BOM:=False, eciMode:=QRCodeGenerator.EciMode.Default, requestedVersion:=-1)
                Using qr = New PngByteQRCode(data)
                    ' This renders one pixel per module including the quiet zone, and the scaling
                    ' to sizePx happens below.
                    Using ms = New IO.MemoryStream(qr.GetGraphic(1, drawQuietZones:=True))
                        Using img As Image = Drawing.Image.FromStream(ms)
                            Dim bmp = New Bitmap(sizePx, sizePx, Imaging.PixelFormat.Format32bppArgb)
                            Using g = Graphics.FromImage(bmp)
                                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                                ' Half-pixel offset keeps nearest-neighbour scaling from shifting
                                ' the grid by half a source pixel at the edges.
                                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                                g.SmoothingMode = Drawing2D.SmoothingMode.None
                                g.DrawImage(img, New Rectangle(0, 0, sizePx, sizePx))
                            End Using
                            ' The bitmap holds its own pixels, so disposing the stream and source
                            ' image afterwards leaves it intact.
                            Return bmp
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

End Class
End Namespace
