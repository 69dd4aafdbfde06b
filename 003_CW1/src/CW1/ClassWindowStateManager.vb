Imports System.IO
Imports System.Text.Json

Namespace CW1
''' <summary>
''' Remembers where each window was: position, size and maximised state, one entry per key (the
''' form's class name unless a key is given), in one JSON file. A saved place that is no longer on
''' any screen is ignored, so a window never opens out of sight; one that reaches past the screen's
''' working area, or a window centred on its owner, is moved inside that area, as Windows does.
''' </summary>
Public Module ClassWindowStateManager

    Private Const FileName As String = "WindowStates.json"

    Public Class WindowPlacement
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Maximized As Boolean
    End Class

    Private Function GetSettingsFilePath() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", FileName)
    End Function

    Private Function LoadAll() As Dictionary(Of String, WindowPlacement)
        Try
            Dim filePath = GetSettingsFilePath()
            If File.Exists(filePath) Then
                Dim all = JsonSerializer.Deserialize(Of Dictionary(Of String, WindowPlacement))(File.ReadAllText(filePath))
                If all IsNot Nothing Then Return all
            End If
        Catch
            ' An unreadable file is started afresh.
        End Try
        Return New Dictionary(Of String, WindowPlacement)()
    End Function

    Private Function KeyFor(form As Form, key As String) As String
        Return If(String.IsNullOrWhiteSpace(key), form.GetType().Name, key)
    End Function

    Public Sub SaveWindowState(form As Form, Optional key As String = Nothing)
        If form Is Nothing Then Return
        ' A minimised or maximised window is saved with its normal bounds.
        Dim bounds = If(form.WindowState = FormWindowState.Normal, form.Bounds, form.RestoreBounds)
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return
        Try
            Dim all = LoadAll()
            all(KeyFor(form, key)) = New WindowPlacement With {.Left = bounds.Left, .Top = bounds.Top, .Width = bounds.Width,
                                                               .Height = bounds.Height, .Maximized = form.WindowState = FormWindowState.Maximized}
            Dim filePath = GetSettingsFilePath()
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            File.WriteAllText(filePath, JsonSerializer.Serialize(all))
        Catch
            ' Losing a window position is not worth an error dialog.
        End Try
    End Sub

    ''' <param name="restoreSize">False keeps the designed size and restores the position only.</param>
    Public Sub RestoreWindowState(form As Form, Optional key As String = Nothing, Optional restoreSize As Boolean = True)
        If form Is Nothing Then Return
        Dim placement As WindowPlacement = Nothing
        If Not LoadAll().TryGetValue(KeyFor(form, key), placement) Then
            If form.StartPosition = FormStartPosition.CenterParent AndAlso form.Owner IsNot Nothing Then
                Dim owner = form.Owner.Bounds
                form.StartPosition = FormStartPosition.Manual
                form.Bounds = InsideWorkingArea(New Rectangle(owner.Left + (owner.Width - form.Width) \ 2, owner.Top + (owner.Height - form.Height) \ 2, form.Width, form.Height))
            End If
            Return
        End If
        Dim size = If(restoreSize, New Size(Math.Max(placement.Width, form.MinimumSize.Width), Math.Max(placement.Height, form.MinimumSize.Height)), form.Size)
        Dim bounds As New Rectangle(placement.Left, placement.Top, size.Width, size.Height)
        If Not Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(bounds)) Then Return
        form.StartPosition = FormStartPosition.Manual
        form.Bounds = InsideWorkingArea(bounds)
        If placement.Maximized AndAlso restoreSize AndAlso form.MaximizeBox Then form.WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>Moves bounds into the working area of their screen; the top left stays in it when they are larger.</summary>
    Private Function InsideWorkingArea(bounds As Rectangle) As Rectangle
        Dim area = Screen.FromRectangle(bounds).WorkingArea
        Return New Rectangle(Math.Max(area.Left, Math.Min(bounds.Left, area.Right - bounds.Width)),
                             Math.Max(area.Top, Math.Min(bounds.Top, area.Bottom - bounds.Height)), bounds.Width, bounds.Height)
    End Function

End Module
End Namespace
