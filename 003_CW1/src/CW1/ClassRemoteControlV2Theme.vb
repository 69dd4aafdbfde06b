Imports System.IO
Imports System.Text.Json

Namespace CW1
''' <summary>
''' The colour tokens of the V2 console look. Every token starts from the palette the forms were
''' designed with and is moved by the operator's <see cref="ClassRemoteControlV2ThemeSettings"/>:
''' text towards white, muted text towards normal text, surfaces and borders away from the page,
''' the backgrounds towards a cool or warm tone. State colours (LEDs, status text, readout digits)
''' never change, so connected, warning, TX and error keep their meaning.
''' </summary>
Public NotInheritable Class ClassRemoteControlV2Theme
    Private Sub New()
    End Sub

    ''' <summary>Raised after <see cref="ApplySettings"/>; may come from any thread.</summary>
    Public Shared Event ThemeChanged()

    Private Const FileName As String = "RemoteControlV2Theme.json"

    Private Shared _settings As ClassRemoteControlV2ThemeSettings = LoadSettings()
    Private Shared _previous As ClassRemoteControlV2ThemeSettings

    Private Shared Function GetSettingsFilePath() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", FileName)
    End Function

    Private Shared Function LoadSettings() As ClassRemoteControlV2ThemeSettings
        Try
            Dim filePath = GetSettingsFilePath()
            If File.Exists(filePath) Then
                Dim loaded = JsonSerializer.Deserialize(Of ClassRemoteControlV2ThemeSettings)(File.ReadAllText(filePath))
                If loaded IsNot Nothing Then Return loaded
            End If
        Catch
            ' An unreadable profile falls back to the recommended one.
        End Try
        Return New ClassRemoteControlV2ThemeSettings()
    End Function

    ''' <summary>A copy of the profile in force, for restoring a preview later.</summary>
    Public Shared Function GetSettingsSnapshot() As ClassRemoteControlV2ThemeSettings
        Return _settings.Clone()
    End Function

    ''' <summary>
    ''' Puts <paramref name="settings"/> in force and tells every themed control. With
    ''' <paramref name="save"/> the profile is also written to disk; False comes back only when
    ''' that write failed.
    ''' </summary>
    Public Shared Function ApplySettings(settings As ClassRemoteControlV2ThemeSettings, save As Boolean) As Boolean
        If settings Is Nothing Then settings = New ClassRemoteControlV2ThemeSettings()
        _previous = _settings
        _settings = settings.Clone()
        RaiseEvent ThemeChanged()
        If Not save Then Return True
        Try
            Dim filePath = GetSettingsFilePath()
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            File.WriteAllText(filePath, JsonSerializer.Serialize(_settings))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Repaints <paramref name="c"/> after a theme change. ThemeChanged may be raised off the UI
    ''' thread; without a handle there is nothing to repaint yet.
    ''' </summary>
    Friend Shared Sub Repaint(c As Control)
        If c.IsDisposed Then Return
        If c.InvokeRequired Then
            If c.IsHandleCreated Then c.BeginInvoke(New Action(AddressOf c.Invalidate))
        Else
            c.Invalidate()
        End If
    End Sub

#Region "Token arithmetic"

    Private Shared Function Clamp(v As Double) As Integer
        Return CInt(Math.Max(0, Math.Min(255, Math.Round(v))))
    End Function

    Private Shared Function Lerp(r As Integer, g As Integer, b As Integer, target As Color, amount As Double) As Color
        Return Color.FromArgb(Clamp(r + (target.R - r) * amount), Clamp(g + (target.G - g) * amount), Clamp(b + (target.B - b) * amount))
    End Function

    ''' <summary>A background: the tone shift plus <paramref name="lift"/> grey levels.</summary>
    Private Shared Function Background(r As Integer, g As Integer, b As Integer, lift As Integer) As Color
        Dim dr = 0, dg = 0, db = 0
        Select Case _settings.Tone
            Case "Cool" : dr = -3 : dg = -1 : db = 4
            Case "Warm" : dr = 5 : dg = 1 : db = -6
        End Select
        Return Color.FromArgb(Clamp(r + dr + lift), Clamp(g + dg + lift), Clamp(b + db + lift))
    End Function

    Private Shared Function Surfaced(r As Integer, g As Integer, b As Integer) As Color
        Return Background(r, g, b, _settings.SurfaceSeparation)
    End Function

    Private Shared Function Bordered(r As Integer, g As Integer, b As Integer) As Color
        Return Background(r, g, b, CInt(_settings.BorderContrast * 0.8))
    End Function

    Private Shared Function TextTone(r As Integer, g As Integer, b As Integer) As Color
        Return Lerp(r, g, b, Color.White, _settings.TextVisibility / 100.0 * 0.6)
    End Function

    Private Shared Function MutedTone(r As Integer, g As Integer, b As Integer) As Color
        Return Lerp(r, g, b, Color.FromArgb(215, 216, 222), _settings.MutedTextVisibility / 100.0 * 0.6)
    End Function

#End Region

#Region "Backgrounds"

    Public Shared ReadOnly Property PanelBase As Color
        Get
            Return Background(28, 31, 38, 0)
        End Get
    End Property

    Public Shared ReadOnly Property Surface As Color
        Get
            Return Surfaced(33, 37, 45)
        End Get
    End Property

    Public Shared ReadOnly Property SurfaceAlternate As Color
        Get
            Return Surfaced(38, 42, 51)
        End Get
    End Property

    Public Shared ReadOnly Property CardFace As Color
        Get
            Return Surfaced(33, 37, 45)
        End Get
    End Property

    Public Shared ReadOnly Property ChromeBar As Color
        Get
            Return Background(20, 22, 28, 0)
        End Get
    End Property

    Public Shared ReadOnly Property ReadoutWell As Color
        Get
            Return Background(10, 13, 18, 0)
        End Get
    End Property

#End Region

#Region "Controls and borders"

    Public Shared ReadOnly Property SurfaceControl As Color
        Get
            Return Surfaced(46, 51, 63)
        End Get
    End Property

    Public Shared ReadOnly Property SurfaceControlHover As Color
        Get
            Return Bordered(58, 63, 76)
        End Get
    End Property

    Public Shared ReadOnly Property SurfaceControlBorder As Color
        Get
            Return Bordered(70, 76, 90)
        End Get
    End Property

    Public Shared ReadOnly Property SurfaceSelected As Color
        Get
            Return Bordered(58, 70, 92)
        End Get
    End Property

    Public Shared ReadOnly Property SurfaceDivider As Color
        Get
            Return Bordered(58, 63, 76)
        End Get
    End Property

    Public Shared ReadOnly Property SurfaceDividerStrong As Color
        Get
            Return Bordered(82, 88, 104)
        End Get
    End Property

    Public Shared ReadOnly Property CardBorder As Color
        Get
            Return Bordered(58, 63, 76)
        End Get
    End Property

    Public Shared ReadOnly Property WindowBorder As Color
        Get
            Return Bordered(70, 76, 90)
        End Get
    End Property

    Public Shared ReadOnly Property Hairline As Color
        Get
            Return Bordered(46, 51, 63)
        End Get
    End Property

    Public Shared ReadOnly Property ReadoutWellEdge As Color
        Get
            Return Bordered(40, 44, 52)
        End Get
    End Property

#End Region

#Region "Text"

    Public Shared ReadOnly Property TextStrong As Color
        Get
            Return TextTone(235, 236, 240)
        End Get
    End Property

    Public Shared ReadOnly Property TextCardTitle As Color
        Get
            Return TextTone(225, 226, 232)
        End Get
    End Property

    Public Shared ReadOnly Property TextPrimary As Color
        Get
            Return TextTone(215, 216, 222)
        End Get
    End Property

    Public Shared ReadOnly Property ButtonText As Color
        Get
            Return TextTone(215, 216, 222)
        End Get
    End Property

    Public Shared ReadOnly Property ButtonFaceText As Color
        Get
            Return TextTone(225, 226, 232)
        End Get
    End Property

    Public Shared ReadOnly Property TextSection As Color
        Get
            Return MutedTone(170, 170, 175)
        End Get
    End Property

    Public Shared ReadOnly Property EngravedLight As Color
        Get
            Return MutedTone(170, 170, 175)
        End Get
    End Property

    Public Shared ReadOnly Property EngravedDim As Color
        Get
            Return MutedTone(110, 110, 118)
        End Get
    End Property

    Public Shared ReadOnly Property WellMutedText As Color
        Get
            Return MutedTone(120, 124, 132)
        End Get
    End Property

    Public Shared ReadOnly Property TextDisabled As Color
        Get
            Return MutedTone(90, 92, 100)
        End Get
    End Property

    ''' <summary>Small caption font; the caller disposes it.</summary>
    Public Shared Function MicroFont() As Font
        Return New Font("Segoe UI", 7.0F, FontStyle.Bold, GraphicsUnit.Point)
    End Function

#End Region

#Region "Accent and fixed state colours"

    Public Shared ReadOnly Property AccentColor As Color
        Get
            Select Case _settings.Accent
                Case "Cyan" : Return Color.FromArgb(0, 210, 255)
                Case "Green" : Return Color.FromArgb(100, 245, 130)
                Case "Custom" : Return Color.FromArgb(255, Color.FromArgb(_settings.CustomAccentArgb))
                Case Else : Return Color.FromArgb(255, 178, 48)
            End Select
        End Get
    End Property

    Public Shared ReadOnly Property ButtonTextActive As Color
        Get
            Return AccentColor
        End Get
    End Property

    Public Shared ReadOnly DigitActive As Color = Color.FromArgb(255, 178, 48)
    Public Shared ReadOnly DigitActiveB As Color = Color.FromArgb(0, 210, 255)
    Public Shared ReadOnly LedGreenOn As Color = Color.FromArgb(100, 245, 130)
    Public Shared ReadOnly LedGreenCalm As Color = Color.FromArgb(70, 190, 100)
    Public Shared ReadOnly LedGreenOff As Color = Color.FromArgb(28, 58, 36)
    Public Shared ReadOnly LedRedOn As Color = Color.FromArgb(255, 90, 70)
    Public Shared ReadOnly LedRedOff As Color = Color.FromArgb(70, 28, 26)
    Public Shared ReadOnly LedAmberOn As Color = Color.FromArgb(255, 185, 50)
    Public Shared ReadOnly LedAmberOff As Color = Color.FromArgb(72, 54, 20)
    Public Shared ReadOnly StatusGreenText As Color = LedGreenOn
    Public Shared ReadOnly StatusRedText As Color = LedRedOn
    Public Shared ReadOnly StatusAmberText As Color = LedAmberOn

#End Region

    ''' <summary>
    ''' Replaces the designed palette colours on <paramref name="root"/> and all its children by
    ''' the tokens in force. Colours outside the designed palette (a white QR code, a red warning)
    ''' stay as they are.
    ''' </summary>
    Public Shared Sub ApplyRuntimePalette(root As Control)
        If root Is Nothing Then Return
        Dim current = PaletteTokens()
        Dim map As New Dictionary(Of Integer, Color)
        ' Colours a previous profile put on an open window are mapped too, so a window follows
        ' every change and not only the first.
        If _previous IsNot Nothing Then
            Dim inForce = _settings
            _settings = _previous
            Dim before = PaletteTokens()
            _settings = inForce
            For i = 0 To current.Length - 1
                map(before(i).ToArgb()) = current(i)
            Next
        End If
        For i = 0 To current.Length - 1
            map(DesignedPalette(i).ToArgb()) = current(i)
        Next
        RecolourTree(root, map)
    End Sub

    ''' <summary>The colours the Designer files were drawn with, in the order of PaletteTokens.</summary>
    Private Shared ReadOnly DesignedPalette As Color() = {
        Color.FromArgb(28, 31, 38), Color.FromArgb(33, 37, 45), Color.FromArgb(46, 51, 63),
        Color.FromArgb(58, 63, 76), Color.FromArgb(20, 22, 28), Color.FromArgb(10, 13, 18),
        Color.FromArgb(235, 236, 240), Color.FromArgb(225, 226, 232), Color.FromArgb(215, 216, 222),
        Color.FromArgb(170, 170, 175), Color.FromArgb(110, 110, 118)}

    Private Shared Function PaletteTokens() As Color()
        Return {PanelBase, Surface, SurfaceControl, SurfaceDivider, ChromeBar, ReadoutWell,
                TextStrong, TextCardTitle, TextPrimary, EngravedLight, EngravedDim}
    End Function

    Private Shared Sub RecolourTree(c As Control, map As Dictionary(Of Integer, Color))
        Dim mapped As Color
        If map.TryGetValue(c.BackColor.ToArgb(), mapped) AndAlso mapped <> c.BackColor Then c.BackColor = mapped
        If map.TryGetValue(c.ForeColor.ToArgb(), mapped) AndAlso mapped <> c.ForeColor Then c.ForeColor = mapped
        For Each child As Control In c.Controls
            RecolourTree(child, map)
        Next
    End Sub

End Class
End Namespace
