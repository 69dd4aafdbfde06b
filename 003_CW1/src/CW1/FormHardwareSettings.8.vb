' Forwards key-remap selections and macro edits from the form's controls to the device as
' colon-separated text commands through SendCommand, always passing True as its second argument.
' Each handler builds a command from a fixed slot number plus the control's current text. Key
' handlers send nothing while _suppressUiEvents is set or no connection is open. Keys 5 and 6 and
' macro slot 3 are further gated by S3 capability flags. Exceptions are caught and written to the
' log with the slot named.
Imports System.Net.Http
Imports System.IO.Ports
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    ' =====================================================================
    ' KEY CONFIGURATION EVENT HANDLERS
    ' =====================================================================

    Private Async Sub cmbKey3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbKey3.SelectedIndexChanged
        ' Returns early when the flag is set or there is no connection, so index changes made at
        ' those times send no command.
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Try
            If cmbKey3.SelectedItem IsNot Nothing Then
                ' The slot number is fixed per handler and the item text follows it, so an item
                ' shown as ENTER yields KEY:CONFIG:3:ENTER.
                Await SendCommand($"KEY:CONFIG:3:{cmbKey3.SelectedItem.ToString()}", True)
            End If
        Catch ex As Exception
            ' Logged rather than rethrown, since an exception escaping an Async Sub handler is
            ' raised on the UI context.
            AppendLog("Key3 config error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub cmbKey4_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbKey4.SelectedIndexChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Try
            If cmbKey4.SelectedItem IsNot Nothing Then
                Await SendCommand($"KEY:CONFIG:4:{cmbKey4.SelectedItem.ToString()}", True)
            End If
        Catch ex As Exception
            AppendLog("Key4 config error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub cmbKey5_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbKey5.SelectedIndexChanged
        ' Keys 5 and 6 also need S3KeysConfigurable; when it is False, a selection changes only
        ' the combo box.
        If _suppressUiEvents OrElse Not _isConnected OrElse Not S3KeysConfigurable Then Return
        Try
            If cmbKey5.SelectedItem IsNot Nothing Then
                Await SendCommand($"KEY:CONFIG:5:{cmbKey5.SelectedItem.ToString()}", True)
            End If
        Catch ex As Exception
            AppendLog("Key5 config error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub cmbKey6_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbKey6.SelectedIndexChanged
        If _suppressUiEvents OrElse Not _isConnected OrElse Not S3KeysConfigurable Then Return
        Try
            If cmbKey6.SelectedItem IsNot Nothing Then
                Await SendCommand($"KEY:CONFIG:6:{cmbKey6.SelectedItem.ToString()}", True)
            End If
        Catch ex As Exception
            AppendLog("Key6 config error: " & ex.Message)
        End Try
    End Sub

    ' =====================================================================
    ' MACRO EVENT HANDLERS
    ' =====================================================================

    Private Async Sub btnMacro1Set_Click(sender As Object, e As EventArgs) Handles btnMacro1Set.Click
        Try
            ' Macro handlers check neither _isConnected nor _suppressUiEvents, and send the text
            ' exactly as typed, so an empty box sends MACRO:SET:1: with nothing after the last
            ' colon.
            Await SendCommand($"MACRO:SET:1:{txtMacro1.Text}", True)
        Catch ex As Exception
            AppendLog("Macro 1 set error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnMacro1Clear_Click(sender As Object, e As EventArgs) Handles btnMacro1Clear.Click
        Try
            ' Clearing sends only the slot number, with no text.
            Await SendCommand("MACRO:CLEAR:1", True)
        Catch ex As Exception
            AppendLog("Macro 1 clear error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnMacro2Set_Click(sender As Object, e As EventArgs) Handles btnMacro2Set.Click
        Try
            Await SendCommand($"MACRO:SET:2:{txtMacro2.Text}", True)
        Catch ex As Exception
            AppendLog("Macro 2 set error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnMacro2Clear_Click(sender As Object, e As EventArgs) Handles btnMacro2Clear.Click
        Try
            Await SendCommand("MACRO:CLEAR:2", True)
        Catch ex As Exception
            AppendLog("Macro 2 clear error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnMacro3Set_Click(sender As Object, e As EventArgs) Handles btnMacro3Set.Click
        ' When S3MacroSlots34Available is False, the click returns before the Try, so nothing is
        ' sent and nothing is logged.
        If Not S3MacroSlots34Available Then Return
        Try
            Await SendCommand($"MACRO:SET:3:{txtMacro3.Text}", True)
        Catch ex As Exception
            AppendLog("Macro 3 set error: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
