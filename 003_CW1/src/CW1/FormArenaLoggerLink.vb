' A modal dialog where the user picks two port ends from a list of pairs and a local cluster TCP
' port, then closes it with OK or Cancel; the caller reads the choices through the three read-only
' properties. The constructor loads the pair list, fills both combos, clamps the port and builds
' the setup text before styling the form. Each later combo selection reruns UpdateSetupText, which
' rewrites the instructions from each end's partner and enables Connect only when both ends are
' chosen.
Namespace CW1
Public Class FormArenaLoggerLink
    Inherits ClassRemoteControlV2FormBase

    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private ReadOnly _toolTip As New ToolTip()
    ''' <summary>
    ''' Source of the listed ends and of partner lookups. It is set in the constructor before
    ''' FillPorts and UpdateSetupText, which both dereference it.
    ''' </summary>
    Private _pairs As ClassCom0comPairs

    ''' <summary>
    ''' Trimmed and upper-cased, so the value matches the normalized form FillPorts searches for. It
    ''' is empty when nothing is selected.
    ''' </summary>
    Public ReadOnly Property [CatPort] As String
        Get
            Return CmbCatPort.Text.Trim.ToUpperInvariant
        End Get
    End Property

    Public ReadOnly Property [WinkeyPort] As String
        Get
            Return CmbWinkeyPort.Text.Trim.ToUpperInvariant
        End Get
    End Property

    Public ReadOnly Property [ClusterPort] As Integer
        Get
            ' The NumericUpDown was already clamped in the constructor, so this conversion stays
            ' within its range.
            Return Convert.ToInt32(NudClusterPort.Value)
        End Get
    End Property

    Public Sub New(ByVal [catPort] As String, ByVal [winkeyPort] As String, ByVal [clusterPort] As Integer, ByVal [defaultCat] As String, ByVal [defaultWinkey] As String, ByVal [pairs] As ClassCom0comPairs, ByVal [problems] As IEnumerable(Of String), ByVal [status] As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If ClassDesignerHelper.IsInDesignerHost() Then
            ' In the designer _pairs stays Nothing, which is why the selection handler also checks
            ' it.
            Return
        End If

        Me._pairs = If([pairs], ClassCom0comPairs.Load())
        ' Each combo selects the saved port first and the default second.
        Me.FillPorts(Me.CmbCatPort, [catPort], [defaultCat])
        Me.FillPorts(Me.CmbWinkeyPort, [winkeyPort], [defaultWinkey])
        ' The Value setter throws outside Minimum..Maximum, so out-of-range input is clamped
        ' first: a value below Minimum becomes Minimum and a value above Maximum becomes Maximum.
        Me.NudClusterPort.Value = Math.Max(Me.NudClusterPort.Minimum, Math.Min(Me.NudClusterPort.Maximum, CDec([clusterPort])))
        ' Runs even when no SelectedIndexChanged fired, for example when both combos stay at -1,
        ' so the label and the Connect state are always set.
        Me.UpdateSetupText()

        ' A null sequence counts as empty and blank entries are dropped. The rest are joined with
        ' line feeds, so no problems gives an empty label.
        Dim Probs As List(Of String) = If([problems], Enumerable.Empty(Of String)()).Where(Function(p) Not String.IsNullOrWhiteSpace(p)).ToList()
        Me.LblProblems.Text = If(Probs.Count = 0, "", String.Join(vbLf, Probs))
        Me.LblLinkStatus.Text = If([status], "")
        ' Styling walks every control, including the chrome bar added here, so it runs after all
        ' labels are filled.
        Me.InitializeV2Shell()
        Me.ConfigureDarkComboBox(Me.CmbCatPort)
        Me.ConfigureDarkComboBox(Me.CmbWinkeyPort)
        Me._toolTip.SetToolTip(Me.CmbCatPort, "DX Arena's end of a virtual COM port pair (COM21 from the installer). Only pairs are listed.")
        Me._toolTip.SetToolTip(Me.CmbWinkeyPort, "DX Arena's end of a second pair (COM23 from the installer). Only pairs are listed.")
        Me._toolTip.SetToolTip(Me.NudClusterPort, "Telnet port of DX Arena's cluster on 127.0.0.1 (7373 by default).")
        Me._toolTip.SetToolTip(Me.BtnConnect, "Open both ports and the cluster with these settings.")

    End Sub

    Private Sub UpdateSetupText()
        Dim Cat As String = Me._pairs.PartnerOf(Me.CatPort)
        Dim Winkey As String = Me._pairs.PartnerOf(Me.WinkeyPort)
        ' An empty partner string makes the text fall back to a descriptive phrase instead of a
        ' port name.
        Me.LblSetup.Text = String.Format("In your logger (N1MM+, DXLog.net, Win-Test): radio TS-2000 on {0}.", If(Cat.Length > 0, Cat, "the other end of DX Arena's CAT pair")) & vbLf & String.Format("WinKeyer on {0}.", If(Winkey.Length > 0, Winkey, "the other end of DX Arena's WinKey pair")) & vbLf & String.Format("DX cluster (telnet): 127.0.0.1, port {0}. MY CALL here = the logger's call.", Me.ClusterPort)
        ' Connect needs both ends. Either combo left at -1 yields an empty port and disables it.
        Me.BtnConnect.Enabled = Me.CatPort.Length > 0 AndAlso Me.WinkeyPort.Length > 0
    End Sub

    Private Sub Ports_SelectedIndexChanged(ByVal [sender] As Object, ByVal [e] As EventArgs) Handles CmbCatPort.SelectedIndexChanged, CmbWinkeyPort.SelectedIndexChanged

        ' SelectedIndexChanged can fire before _pairs is assigned, so the handler returns early
        ' until the pair list exists.
        If ClassDesignerHelper.IsInDesignerHost() OrElse Me._pairs Is Nothing Then
            Return
        End If
        Me.UpdateSetupText()

    End Sub

    Private Sub InitializeV2Shell()

        ' A 40-pixel bar across the full client width, anchored so it stretches when the width
        ' changes.
        Me._chromeBar = New ClassRemoteControlV2ChromeBar() With {.Location = New Point(0, 0), .Size = New Size(Me.ClientSize.Width, 40), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "LOGGER  LINK", .StatusText = Me.Text}
        Me.Controls.Add(Me._chromeBar)
        Me._chromeBar.BringToFront()
        Me.Sizable = False
        Me.Maximizable = False
        Me.StyleControlsRecursive(Me)

    End Sub

    Private Sub StyleControlsRecursive(ByVal [parent] As Control)

        For Each Ctrl As Control In [parent].Controls
            ' Only the first matching Case applies to a control. Recursion below runs for every
            ' control, so labels inside panels are reached too.
            Select Case True
                Case TypeOf Ctrl Is Panel
                    Ctrl.BackColor = ClassRemoteControlV2Theme.CardFace
                Case TypeOf Ctrl Is ComboBox OrElse TypeOf Ctrl Is NumericUpDown
                    Ctrl.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    Ctrl.ForeColor = ClassRemoteControlV2Theme.TextStrong
                    If TypeOf Ctrl Is ComboBox Then
                        CType(Ctrl, ComboBox).FlatStyle = FlatStyle.Flat
                    End If
                Case TypeOf Ctrl Is Label
                    Dim Lbl As Label = CType(Ctrl, Label)
                    Lbl.BackColor = Color.Transparent
                    ' Reference comparisons give specific labels their own colours; every other
                    ' label gets the dim colour.
                    If Lbl Is Me.LblKicker Then
                        Lbl.ForeColor = ClassRemoteControlV2Theme.StatusGreenText
                    ElseIf Lbl Is Me.LblHeadline OrElse Lbl Is Me.LblSetup Then
                        Lbl.ForeColor = ClassRemoteControlV2Theme.TextStrong
                    ElseIf Lbl Is Me.LblProblems Then
                        Lbl.ForeColor = ClassRemoteControlV2Theme.StatusRedText
                    Else
                        Lbl.ForeColor = ClassRemoteControlV2Theme.EngravedDim
                    End If
            End Select
            If Ctrl.HasChildren Then
                Me.StyleControlsRecursive(Ctrl)
            End If
        Next Ctrl

    End Sub

    Private Sub ConfigureDarkComboBox(ByVal [combo] As ComboBox)

        ' Every row is painted by DrawDarkComboBoxItem at a fixed height of 19 pixels.
        combo.DrawMode = DrawMode.OwnerDrawFixed
        combo.ItemHeight = 19
        AddHandler combo.DrawItem, AddressOf Me.DrawDarkComboBoxItem

    End Sub

    Private Sub DrawDarkComboBoxItem(ByVal [sender] As Object, ByVal [e] As DrawItemEventArgs)

        Dim Combo As ComboBox = TryCast([sender], ComboBox)
        If Combo Is Nothing Then
            Return
        End If
        Dim Selected As Boolean = (([e].State And DrawItemState.Selected) = DrawItemState.Selected)
        Using Background As SolidBrush = New SolidBrush(If(Selected, ClassRemoteControlV2Theme.SurfaceSelected, ClassRemoteControlV2Theme.ReadoutWell))
            [e].Graphics.FillRectangle(Background, [e].Bounds)
        End Using
        ' Index -1 is drawn for the edit area when nothing is selected, so the combo's own text is
        ' used then.
        Dim Text As String = If([e].Index >= 0 AndAlso [e].Index < Combo.Items.Count, Convert.ToString(Combo.Items([e].Index)), Combo.Text)
        ' Shrinking the bounds by 4 pixels gives the text horizontal padding, and EndEllipsis
        ' trims long names.
        TextRenderer.DrawText([e].Graphics, Text, Combo.Font, Rectangle.Inflate([e].Bounds, -4, 0), If(Selected, ClassRemoteControlV2Theme.ButtonTextActive, ClassRemoteControlV2Theme.TextStrong), TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
        If ([e].State And DrawItemState.Focus) = DrawItemState.Focus Then
            Using BorderPen As Pen = New Pen(ClassRemoteControlV2Theme.WindowBorder)
                ' The focus cue is a border drawn one pixel inside the row.
                [e].Graphics.DrawRectangle(BorderPen, Rectangle.Inflate([e].Bounds, -1, -1))
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the items from _pairs.Ends, then selects the first candidate that exactly equals an
    ''' item after trimming and upper-casing. For example, " com21 " becomes "COM21"; if that is
    ''' absent the fallback is tried, and if neither matches nothing is selected.
    ''' </summary>
    Private Sub FillPorts(ByVal [combo] As ComboBox, ByVal [current] As String, ByVal [fallback] As String)

        combo.Items.Clear()
        For Each Port As String In Me._pairs.Ends
            combo.Items.Add(Port)
        Next Port
        For Each Candidate As String In New String() {[current], [fallback]}
            Dim Wanted As String = If(Candidate, "").Trim.ToUpperInvariant
            Dim FoundAt As Integer = combo.Items.IndexOf(Wanted)
            If FoundAt >= 0 Then
                combo.SelectedIndex = FoundAt
                Return
            End If
        Next Candidate
        combo.SelectedIndex = -1

    End Sub

    Private Sub FormArenaLoggerLink_Load(ByVal [sender] As Object, ByVal [e] As EventArgs) Handles Me.Load

        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        ' Initial focus goes to Connect.
        Me.BtnConnect.Focus()

    End Sub

    Private Sub BtnConnect_Click(ByVal [sender] As Object, ByVal [e] As EventArgs) Handles BtnConnect.Click

        ' The caller checks OK and then reads CatPort, WinkeyPort and ClusterPort.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub BtnCancel_Click(ByVal [sender] As Object, ByVal [e] As EventArgs) Handles BtnCancel.Click

        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub FormArenaLoggerLink_KeyDown(ByVal [sender] As Object, ByVal [e] As KeyEventArgs) Handles Me.KeyDown

        If [e].KeyCode = Keys.Escape Then
            ' Handled stops further processing of Escape, which is then treated the same as
            ' Cancel.
            [e].Handled = True
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If

    End Sub

End Class
End Namespace
