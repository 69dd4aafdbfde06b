Namespace CW1
Partial Public Class FormChatSelection
    Inherits ClassRemoteControlV2FormBase

    Private Async Function AcceptPrivateQsoAsync(targetCallsign As String) As Task
        ' A request from a blocked user is ignored and stays in the pending list.
        If ClassChatSafety.Current.IsBlocked(targetCallsign) Then Return
        If _disconnectRequested OrElse _sessionOperation IsNot Nothing Then Return
        If Not _isLoggedIn Then
            MessageBox.Show("Please login first.")
            Return
        End If
        Dim localCallsign As String = TextBoxCallsign.Text.Trim
        If String.IsNullOrWhiteSpace(targetCallsign) OrElse String.IsNullOrWhiteSpace(localCallsign) Then Return
        Dim lobby As String = ""
        If Not _pendingPrivateQsoRequests.TryGetValue(targetCallsign, lobby) Then Return
        ' Only one session operation runs at a time. The Finally block releases it even when
        ' sending or joining throws, and the exception still reaches the caller.
        If Not BeginSessionOperation() Then Return
        Try
            _pendingPrivateQsoRequests.Remove(targetCallsign)
            HidePrivateQsoBannerIfFor(targetCallsign)
            Await _chatService.SendLobbyPrivateQsoAsync(targetCallsign, lobby, "accept")
            ' This must run before the next line, which uses _activeChat.
            EnsureActiveChat(localCallsign, lobby)
            Await _activeChat.JoinFromSelectionAsync(localCallsign, lobby, "", False, False)
        Finally
            EndSessionOperation()
        End Try
    End Function

    Private Async Function DeclinePrivateQsoAsync(targetCallsign As String) As Task
        If _disconnectRequested OrElse _sessionOperation IsNot Nothing OrElse String.IsNullOrWhiteSpace(targetCallsign) Then Return
        Dim lobby As String = ""
        If Not _pendingPrivateQsoRequests.TryGetValue(targetCallsign, lobby) Then Return
        ' The request is removed and the banner hidden before sending, so the interface clears
        ' even if the reject fails.
        _pendingPrivateQsoRequests.Remove(targetCallsign)
        HidePrivateQsoBannerIfFor(targetCallsign)
        RenderParticipantGrid()
        Try
            ' Sending the reject is best effort, and any error is ignored.
            Await _chatService.SendLobbyPrivateQsoAsync(targetCallsign, lobby, "reject")
        Catch
        End Try
    End Function


    Private Async Sub BtnRequestPrivateQso_Click(sender As Object, e As EventArgs) Handles BtnRequestPrivateQso.Click
        If Not _isLoggedIn Then
            MessageBox.Show("Please login first.")
            Return
        End If

        Dim targetCallsign As String = GetSelectedParticipantCallsign()
        If String.IsNullOrWhiteSpace(targetCallsign) Then
            MessageBox.Show("Please select a participant from the list first.")
            Return
        End If

        Try
            Await RequestPrivateQsoAsync(targetCallsign)
        Catch ex As Exception
            MessageBox.Show("Private QSO failed: " & ex.Message)
        End Try
    End Sub

    Private Async Sub BtnPrivateQsoAccept_Click(sender As Object, e As EventArgs) Handles BtnPrivateQsoAccept.Click
        Dim fromCallsign As String = _incomingPrivateQsoFrom
        If String.IsNullOrWhiteSpace(fromCallsign) Then Return
        Await AcceptPrivateQsoAsync(fromCallsign)
    End Sub

    Private Async Sub BtnPrivateQsoDecline_Click(sender As Object, e As EventArgs) Handles BtnPrivateQsoDecline.Click
        Dim fromCallsign As String = _incomingPrivateQsoFrom
        If String.IsNullOrWhiteSpace(fromCallsign) Then Return
        Await DeclinePrivateQsoAsync(fromCallsign)
    End Sub


    Private Async Sub DataGridViewParticipants_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DataGridViewParticipants.CellDoubleClick
        ' A click on the header row gives a RowIndex of -1.
        If e.RowIndex < 0 Then Return
        Dim targetCallsign As String = GetSelectedParticipantCallsign()
        If String.IsNullOrWhiteSpace(targetCallsign) Then Return
        Try
            ' If this user has a pending request, it is accepted; otherwise a new request is sent.
            If _pendingPrivateQsoRequests.ContainsKey(targetCallsign) Then
                Await AcceptPrivateQsoAsync(targetCallsign)
            Else
                Await RequestPrivateQsoAsync(targetCallsign)
            End If
        Catch ex As Exception
            MessageBox.Show("Private QSO failed: " & ex.Message)
        End Try
    End Sub


    Private Async Sub MenuItemPrivateQso_Click(sender As Object, e As EventArgs) Handles MenuItemPrivateQso.Click
        Dim targetCallsign As String = _safetyMenuUser
        If String.IsNullOrWhiteSpace(targetCallsign) Then Return
        Try
            If _pendingPrivateQsoRequests.ContainsKey(targetCallsign) Then
                Await AcceptPrivateQsoAsync(targetCallsign)
            Else
                Await RequestPrivateQsoAsync(targetCallsign)
            End If
        Catch ex As Exception
            MessageBox.Show("Private QSO failed: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
