Namespace CW1
''' <summary>
''' The start-up window: the product name, what the program is doing now (a title and a detail
''' line) and, while a long step can be skipped, the key that skips it. One splash at a time,
''' driven through the shared members; messages may come from any thread and are kept until the
''' splash shows.
''' </summary>
Public Class FormSplash
    Inherits ClassRemoteControlV2FormBase

    Private Shared _instance As FormSplash
    Private Shared _title As String = "Starting"
    Private Shared _detail As String = ""
    Private Shared _skipText As String = ""
    Private Shared _skipAction As Action

    Private ReadOnly _lblTitle As New Label()
    Private ReadOnly _lblDetail As New Label()
    Private ReadOnly _lblSkip As New Label()

    Public Sub New()
        Sizable = False
        Maximizable = False
        ShowInTaskbar = False
        KeyPreview = True
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(460, 220)
        Dim brand As New Label() With {.Text = "OpenShack", .AutoSize = True, .Location = New Point(28, 28), .BackColor = Color.Transparent,
                                       .ForeColor = ClassRemoteControlV2Theme.TextStrong, .Font = New Font("Segoe UI", 24.0F, FontStyle.Bold)}
        _lblTitle.SetBounds(30, 96, 400, 24)
        _lblTitle.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        _lblTitle.ForeColor = ClassRemoteControlV2Theme.DigitActive
        _lblDetail.SetBounds(30, 122, 400, 54)
        _lblDetail.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        _lblSkip.SetBounds(30, 184, 400, 20)
        _lblSkip.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        For Each lbl In {_lblTitle, _lblDetail, _lblSkip}
            lbl.BackColor = Color.Transparent
        Next
        Controls.AddRange({brand, _lblTitle, _lblDetail, _lblSkip})
        ShowState()
    End Sub

    Private Sub ShowState()
        _lblTitle.Text = _title
        _lblDetail.Text = _detail
        _lblSkip.Text = _skipText
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape AndAlso _skipAction IsNot Nothing Then
            Dim skip = _skipAction
            ClearSkipAction()
            skip.Invoke()
            e.Handled = True
        End If
    End Sub

    ''' <summary>Runs <paramref name="work"/> on the splash's thread, or at once when there is no splash.</summary>
    Private Shared Sub OnSplash(work As Action)
        Dim splash = _instance
        If splash Is Nothing OrElse splash.IsDisposed Then Return
        If splash.InvokeRequired Then
            If splash.IsHandleCreated Then splash.BeginInvoke(work)
        Else
            work.Invoke()
        End If
    End Sub

    ''' <summary>Shows the splash, or brings it back; <paramref name="topMost"/> keeps it above the main window.</summary>
    Public Shared Sub ShowSplash(topMost As Boolean)
        If _instance Is Nothing OrElse _instance.IsDisposed Then _instance = New FormSplash()
        _instance.TopMost = topMost
        _instance.ShowState()
        If Not _instance.Visible Then _instance.Show()
        _instance.Refresh()
    End Sub

    Public Shared Sub SetMessage(title As String, detail As String)
        _title = If(title, "")
        _detail = If(detail, "")
        OnSplash(Sub() _instance.ShowState())
    End Sub

    ''' <summary>Esc runs <paramref name="action"/> once while <paramref name="hint"/> is shown.</summary>
    Public Shared Sub SetSkipAction(hint As String, action As Action)
        _skipText = If(hint, "")
        _skipAction = action
        OnSplash(Sub() _instance.ShowState())
    End Sub

    Public Shared Sub ClearSkipAction()
        _skipText = ""
        _skipAction = Nothing
        OnSplash(Sub() _instance.ShowState())
    End Sub

    Public Shared Sub CloseSplash()
        Dim splash = _instance
        _instance = Nothing
        If splash Is Nothing OrElse splash.IsDisposed Then Return
        If splash.InvokeRequired Then
            If splash.IsHandleCreated Then splash.BeginInvoke(New Action(AddressOf splash.Close))
        Else
            splash.Close()
        End If
    End Sub

End Class
End Namespace
