' Shows a picker dialog listing saved TX attempts from a folder's overview, newest first, and
' hands back the path of the chosen result file. The constructor stores the folder, adds the dark
' chrome bar and fills the grid, tagging each row with its report's full path. The Import button,
' a row double-click and Enter all go through AcceptSelected, which checks that the file exists
' before Accept stores the path, sets OK and closes. Open File accepts any file the user picks,
' bypassing the overview, while Cancel and Escape close with Cancel. Window size and position are
' restored on Load and saved on FormClosing.
Imports System.ComponentModel
Imports System.IO

Namespace CW1
Partial Public Class FormTxImportAttempt
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Root folder for reading the overview, building report paths and the file dialog's start
    ''' directory; a Nothing argument becomes "" so Path.Combine and Directory.Exists never receive
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _folder As String
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>The result file of the attempt picked in the <see cref="DgvAttempts">overview</see>, or an
    ''' arbitrary file opened via <see cref="BtnOpenFile"/>. <c>Nothing</c> while no file was accepted.</summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedReportPath As String

    Public Sub New(ByVal folder As String)
        InitializeComponent()

        ' In the designer the constructor stops after InitializeComponent, leaving _folder Nothing
        ' and the grid unfilled.
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        _folder = If(folder, "")
        InitializeV2Shell()
        LoadAttempts()
    End Sub

    ''' <summary>Adds the styled V2 chrome bar and applies the dark V2 palette.</summary>
    Private Sub InitializeV2Shell()
        Sizable = True

        ' The width is taken from ClientSize at construction time; the left and right anchors then
        ' stretch the bar as the form resizes.
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "IMPORT  ATTEMPT"
        }
        Controls.Add(_chromeBar)
        ' Moving the bar to the front of the z-order keeps it drawn above any designer control
        ' that overlaps the top 40 pixels.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Text

        ' The overview grid adopts the dark V2 palette instead of the stock Windows 3D grid.
        LblStatus.BackColor = System.Drawing.Color.Transparent
        LblStatus.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        StyleGridDark(DgvAttempts)
    End Sub

    ''' <summary>Paints <paramref name="grid"/> with the shared dark V2 palette.</summary>
    Private Shared Sub StyleGridDark(ByVal grid As DataGridView)
        grid.BackgroundColor = ClassRemoteControlV2Theme.PanelBase
        grid.BorderStyle = BorderStyle.None
        grid.EnableHeadersVisualStyles = False
        grid.GridColor = ClassRemoteControlV2Theme.SurfaceDivider
        grid.ColumnHeadersDefaultCellStyle.BackColor = ClassRemoteControlV2Theme.ChromeBar
        grid.ColumnHeadersDefaultCellStyle.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = ClassRemoteControlV2Theme.ChromeBar
        grid.DefaultCellStyle.BackColor = ClassRemoteControlV2Theme.Surface
        grid.DefaultCellStyle.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        grid.DefaultCellStyle.SelectionBackColor = ClassRemoteControlV2Theme.SurfaceSelected
        grid.DefaultCellStyle.SelectionForeColor = ClassRemoteControlV2Theme.TextStrong
        ' RowsDefaultCellStyle overrides DefaultCellStyle for rows, so copying the back colour
        ' keeps plain rows on Surface while alternating rows take SurfaceAlternate.
        grid.RowsDefaultCellStyle.BackColor = grid.DefaultCellStyle.BackColor
        grid.AlternatingRowsDefaultCellStyle.BackColor = ClassRemoteControlV2Theme.SurfaceAlternate
    End Sub

    Private Sub FormTxImportAttempt_Load(ByVal sender As Object, ByVal e As EventArgs) _
        Handles MyBase.Load

        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        ' Restore the size/position saved on a previous close so the window reopens where the user left it.
        If MinimumSize.IsEmpty Then
            MinimumSize = Size
        End If
        ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
    End Sub

    Private Sub FormTxImportAttempt_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) _
        Handles MyBase.FormClosing

        ClassWindowStateManager.SaveWindowState(Me, Nothing)
    End Sub

    ''' <summary>Fills the overview grid, newest attempt first, with the complete path of the report file
    ''' stored per row in the row <see cref="DataGridViewBand.Tag"/>.</summary>
    Private Sub LoadAttempts()

        Dim entries As List(Of TxOverviewEntry)
        Try
            ' Any read failure, such as a missing folder, leaves an empty list, so the grid stays
            ' empty and the status line points to Open File.
            entries = ClassTxResultOverview.ReadEntries(_folder)
        Catch ex As Exception
            entries = New List(Of TxOverviewEntry)()
        End Try

        DgvAttempts.Rows.Clear()
        For Each entry As TxOverviewEntry In entries.OrderByDescending(Function(item) item.Timestamp)
            ' IARU rules show credited marks and scored errors, other rules show the DTM score and
            ' the raw error count; a missing nullable value shows as 0, for example CreditedMarks
            ' Nothing gives "0 marks".
            Dim usesIaru As Boolean = entry.Rules.StartsWith("IARU", StringComparison.OrdinalIgnoreCase)
            Dim result As String = If(usesIaru,
                                      $"{entry.CreditedMarks.GetValueOrDefault()} marks",
                                      $"score {entry.DtmScore.GetValueOrDefault()}")
            Dim errors As Integer = If(usesIaru, entry.ScoredErrors.GetValueOrDefault(), entry.Errors)
            ' For example Rules "DTM" with KeyMode "Straight key" gives "DTM, straight"; the key
            ' mode must match exactly, case included.
            Dim rules As String = entry.Rules & If(entry.KeyMode = "Straight key", ", straight", "")
            ' The values are positional, so their order must match the grid's column order.
            Dim rowIndex As Integer = DgvAttempts.Rows.Add(
                entry.Timestamp.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture),
                entry.Timestamp.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture),
                entry.Callsign,
                entry.Attempt,
                entry.Category,
                rules,
                result,
                errors,
                If(entry.Wpm.HasValue, entry.Wpm.Value.ToString(Globalization.CultureInfo.InvariantCulture), ""),
                entry.Comment)
            ' AcceptSelected reads this absolute path back from the row Tag.
            DgvAttempts.Rows(rowIndex).Tag = Path.Combine(_folder, entry.ReportFile)
        Next

        LblStatus.Text = If(entries.Count = 0,
                            "No saved attempts in the TX overview yet. Use Open File... for a result file.",
                            $"{entries.Count} saved attempt{If(entries.Count = 1, "", "s")}, newest first.")
        ' Selecting the first row enables Import through UpdateImportButton; with no rows the
        ' button stays disabled.
        If DgvAttempts.Rows.Count > 0 Then
            DgvAttempts.Rows(0).Selected = True
        End If
        UpdateImportButton()

    End Sub

    Private Sub UpdateImportButton()
        BtnImport.Enabled = (DgvAttempts.SelectedRows.Count > 0)
    End Sub

    Private Sub DgvAttempts_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles DgvAttempts.SelectionChanged

        UpdateImportButton()
    End Sub

    Private Sub DgvAttempts_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles DgvAttempts.CellDoubleClick

        ' A RowIndex of -1 is the column header, so double-clicking the header does nothing.
        If e.RowIndex >= 0 Then
            AcceptSelected()
        End If
    End Sub

    Private Sub BtnImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnImport.Click
        AcceptSelected()
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub FormTxImportAttempt_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) _
        Handles Me.KeyDown

        ' Enter acts only while Import is enabled; SuppressKeyPress keeps the key from also
        ' reaching the focused control.
        If e.KeyCode = Keys.Enter AndAlso BtnImport.Enabled Then
            e.Handled = True
            e.SuppressKeyPress = True
            AcceptSelected()
        ElseIf e.KeyCode = Keys.Escape Then
            e.Handled = True
            DialogResult = DialogResult.Cancel
            Close()
        End If

    End Sub

    Private Sub AcceptSelected()
        If DgvAttempts.SelectedRows.Count = 0 Then
            Return
        End If

        ' Only the first selected row is used.
        Dim reportPath As String = TryCast(DgvAttempts.SelectedRows(0).Tag, String)
        ' If the report was deleted after the overview was written, the dialog stays open and
        ' names the missing file instead of returning a dead path.
        If String.IsNullOrEmpty(reportPath) OrElse Not File.Exists(reportPath) Then
            LblStatus.Text = "The result file of this attempt is missing: " & Path.GetFileName(If(reportPath, ""))
            Return
        End If

        Accept(reportPath)
    End Sub

    Private Sub BtnOpenFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOpenFile.Click

        Using dlg As New OpenFileDialog()
            dlg.Title = "Open a TX result file"
            dlg.Filter = "TX result files (*.txt)|*.txt|All files (*.*)|*.*"
            ' If the folder is gone, an empty string leaves the choice of start directory to the
            ' dialog.
            dlg.InitialDirectory = If(Directory.Exists(_folder), _folder, "")
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Accept(dlg.FileName)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' The path is stored before DialogResult is set, so a caller that sees OK can read
    ''' SelectedReportPath at once.
    ''' </summary>
    Private Sub Accept(ByVal path As String)
        SelectedReportPath = path
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
End Namespace
