' A dialog that either collects a room key to join a room (entry-only mode) or lets an admin view,
' copy and replace the room's admin and student keys and toggle whether a key is required. Every
' change goes through ChangeAsync, which sends an action name ("join", "claim", "settings" or
' "rotate") with a small JSON payload to the service's room authority, stores the returned state
' in Result and redraws through RenderState. _busy blocks overlapping requests and disables the
' controls while one is pending. _updating stops RenderState's own checkbox write from starting a
' settings request. PromptAsync shows the entry-only dialog on the owner's UI thread and yields
' the joined state, or Nothing on cancel or a disposed owner.
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq

Namespace CW1
Public Class FormChatRoomAccess
    Inherits ClassRemoteControlV2FormBase

    Private _service As ChatService

    Private _room As String

    Private _callsign As String

    ''' <summary>
    ''' In join mode the admin controls stay hidden whatever the role, and a successful request
    ''' closes the dialog with OK.
    ''' </summary>
    Private _entryOnly As Boolean

    ''' <summary>
    ''' True only while RenderState writes controls, so RequireKey_Changed ignores those
    ''' programmatic changes.
    ''' </summary>
    Private _updating As Boolean

    Private _busy As Boolean

    ''' <summary>
    ''' Last state returned by the authority, or the state passed in; role, keys and require_key are
    ''' read from it.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Result As JObject

    Public Sub New()

        ' Initialize designer-placed controls before custom window setup.
        InitializeComponent()

        If Not ClassDesignerHelper.IsInDesignerHost Then

            Sizable = False
            Maximizable = False
            ClassChatSafetyUi.StyleDialog(Me)

        End If

    End Sub

    Public Sub New(service As ChatService,
                   room As String,
                   callsign As String,
                   state As JObject,
                   Optional entryOnly As Boolean = False)

        Me.New()
        ' In the designer, return before any service state is assigned.
        If ClassDesignerHelper.IsInDesignerHost Then Return

        _service = service
        _room = room
        _callsign = callsign
        _entryOnly = entryOnly
        Result = state
        RoomLabel.Text = room

        If entryOnly Then
            Text = "Room key"
            EntryLabel.Text = "Student or admin key"
            UnlockButton.Caption = "Join room"
            CloseButton.Caption = "Cancel"
        End If

        RenderState()

    End Sub

    Private Sub RenderState()

        _updating = True
        ' A null Result or a missing role yields the non-admin layout.
        Dim isAdmin = Not _entryOnly AndAlso CStr(Result?("role")) = "admin"

        For Each item In New Control() {
                AdminLabel, AdminKey, CopyAdmin, NewAdmin,
                StudentLabel, StudentKey, CopyStudent, NewStudent, RequireKey}

            item.Visible = isAdmin
            item.Enabled = Not _busy

        Next

        For Each item In New Control() {EntryLabel, KeyEntry, UnlockButton}

            item.Visible = Not isAdmin
            item.Enabled = Not _busy

        Next

        ' Keys are blanked for non-admins so values from an earlier state don't stay on screen.
        AdminKey.Text = If(isAdmin, CStr(Result?("admin_key")), "")
        StudentKey.Text = If(isAdmin, CStr(Result?("student_key")), "")
        ' A missing require_key shows as unchecked.
        RequireKey.Checked = Result?("require_key") IsNot Nothing AndAlso CBool(Result("require_key"))
        NoteLabel.Visible = isAdmin
        _updating = False

    End Sub

    Private Sub Copy_Click(sender As Object, e As EventArgs) Handles CopyAdmin.Click,
        CopyStudent.Click

        Dim value = If(sender Is CopyAdmin, AdminKey.Text, StudentKey.Text)
        If value.Length = 0 Then Return

        Try

            ' Clipboard access can throw, for example when another process holds the clipboard, so
            ' fall back to asking the user to copy by hand.
            Clipboard.SetText(value)
            StatusLabel.Text = "Key copied."

        Catch

            StatusLabel.Text = "Select and copy the key."

        End Try

    End Sub

    Private Sub Close_Click(sender As Object, e As EventArgs) Handles CloseButton.Click

        Close()

    End Sub

    Public Shared Function PromptAsync(owner As Control,
                                       service As ChatService,
                                       room As String,
                                       callsign As String) As Task(Of JObject)

        ' Awaiting code resumes separately instead of running inline inside the Using block while
        ' the dialog is still alive.
        Dim completion As New TaskCompletionSource(Of JObject)(
            TaskCreationOptions.RunContinuationsAsynchronously)

        Dim prompt =
            Sub()

                If owner.IsDisposed Then
                    completion.TrySetResult(Nothing)
                    Return
                End If

                Using dialog As New FormChatRoomAccess(service, room, callsign, Nothing, True)

                    completion.TrySetResult(
                        If(ClassChatSafetyUi.ShowModal(dialog, owner) = DialogResult.OK,
                           dialog.Result, Nothing))

                End Using

            End Sub

        ' Off the UI thread the prompt is queued, and the task completes only when the dialog
        ' closes.
        If owner.InvokeRequired Then owner.BeginInvoke(prompt) Else prompt()
        Return completion.Task

    End Function

    Private Async Function ChangeAsync(action As String, extra As JObject) As Task

        ' A second request while one is pending is dropped, not queued.
        If _busy Then Return
        _busy = True
        RenderState()
        StatusLabel.Text = ""

        Try

            Dim state = Await _service.RoomAuthority.RequestAsync(
                _room, _callsign, action, extra)

            ' If the dialog closed during the await, skip UI writes; Finally still clears _busy.
            If IsDisposed Then Return
            Result = state
            KeyEntry.Clear()

            If _entryOnly Then

                DialogResult = DialogResult.OK
                Close()

            Else

                ' Only admin mode pushes the new state into the service; join mode hands it back
                ' through Result instead.
                Await _service.ApplyRoomAccessChangeAsync(state)

                StatusLabel.Text = If(action = "claim",
                                      "Admin controls unlocked.",
                                      "Room settings saved.")

            End If

        Catch exError As ClassChatRoomAccess.AccessException

            ' With RetryAfter = 30 the label ends with " Try again in 30 seconds."; zero adds
            ' nothing.
            StatusLabel.Text = exError.Message +
                               If(exError.RetryAfter > 0,
                                  $" Try again in {exError.RetryAfter} seconds.", "")

        Catch

            StatusLabel.Text =
                "Room access is temporarily unavailable. Please try again."

        Finally

            _busy = False
            ' Re-rendering re-enables the controls after success or failure.
            If Not IsDisposed Then RenderState()

        End Try

    End Function

    Private Async Sub Unlock_Click(sender As Object, e As EventArgs) Handles UnlockButton.Click

        Await ChangeAsync(If(_entryOnly, "join", "claim"),
                          New JObject(New JProperty("key", KeyEntry.Text)))

    End Sub

    Private Async Sub Entry_KeyDown(sender As Object, e As KeyEventArgs) Handles KeyEntry.KeyDown

        If e.KeyCode <> Keys.Enter Then Return
        ' Suppressing the key press keeps Enter from reaching the text box.
        e.SuppressKeyPress = True
        Await ChangeAsync(If(_entryOnly, "join", "claim"),
                          New JObject(New JProperty("key", KeyEntry.Text)))

    End Sub

    Private Async Sub RequireKey_Changed(sender As Object, e As EventArgs) Handles RequireKey.CheckedChanged

        If _updating Then Return
        ' Read the checkbox first: RenderState resets it from Result, so it shows the saved value
        ' until the server returns new state.
        Dim required = RequireKey.Checked
        RenderState()
        Await ChangeAsync("settings",
                          New JObject(New JProperty("require_key", required)))

    End Sub

    Private Async Sub Rotate_Click(sender As Object, e As EventArgs) Handles NewAdmin.Click,
        NewStudent.Click

        Dim which = If(sender Is NewAdmin, "admin", "student")

        ' Cancelling sends nothing, so both keys stay valid.
        If MessageBox.Show(Me,
                           $"Generate a new {which} key? The old key and its other saved permissions will stop working.",
                           "New room key", MessageBoxButtons.OKCancel) <> DialogResult.OK Then Return

        Await ChangeAsync("rotate", New JObject(New JProperty("which", which)))

    End Sub

End Class
End Namespace
