' Declares the designer-managed side of the QSO trainer window: the function-key and send keycap
' buttons, the keyboard-send, conversation, log and status panels, and the status LEDs, plus the
' form's private state. One event handler records which entry field most recently gained focus, so
' the keyboard send can hand focus back to it. Dispose releases the designer component container
' before deferring to the base form.
Imports System.ComponentModel

Namespace CW1
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormQsoTrainer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds designer-created components. It stays Nothing if none were added, which is why Dispose
    ''' checks it before use.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers elsewhere in the class bind to these buttons with Handles clauses.
    ''' </summary>
    Friend WithEvents BtnF1 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF2 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF3 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF4 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF5 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF6 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF7 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF8 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF9 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF10 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF11 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF12 As ClassTrainerConsoleKeycapButton
    Friend WithEvents PanelKeyboard As System.Windows.Forms.Panel
    Friend WithEvents LblKeyboard As System.Windows.Forms.Label
    Friend WithEvents TxtKeyboardSend As System.Windows.Forms.TextBox
    Friend WithEvents BtnKeyboardSend As ClassTrainerConsoleKeycapButton
    Friend WithEvents PanelConversation As System.Windows.Forms.Panel
    Friend WithEvents RtbConversation As System.Windows.Forms.RichTextBox
    Friend WithEvents PanelLog As System.Windows.Forms.Panel
    Friend WithEvents SplitterLog As System.Windows.Forms.Splitter
    Friend WithEvents DgvLog As System.Windows.Forms.DataGridView
    Friend WithEvents PanelStatus As System.Windows.Forms.Panel
    Friend WithEvents LedTx As ClassTrainerConsoleLed
    Friend WithEvents LedRx As ClassTrainerConsoleLed
    Friend WithEvents LedEsm As ClassTrainerConsoleLed
    Friend WithEvents LedBox As ClassTrainerConsoleLed
    Friend WithEvents LblStatus As System.Windows.Forms.Label

    ''' <summary>
    ''' ReadOnly fields can be assigned only in a constructor or initializer, so these references
    ''' stay fixed for the form's lifetime.
    ''' </summary>
    Private ReadOnly _engine As ClassContestArenaEngine
    Private ReadOnly _styles As List(Of QsoStyleDefinition)
    Private ReadOnly _levels As List(Of QsoLevelPreset)
    Private ReadOnly _toolTip As ToolTip

    Private _settings As QsoTrainerSettings
    Private _clockTimer As Timer
    Private _wpm As Integer
    Private _esmEnabled As Boolean
    Private _fkeyButtons() As ClassTrainerConsoleKeycapButton
    Private _lastWipe As QsoEntryFieldsSnapshot
    Private _suppressKeyboardEvents As Boolean
    Private _keyboardReturnField As TextBox
    Private _keyboardSendGeneration As Integer
    Private _keyboardEditRevision As Integer
    Private _decodingForm As FormDecoding
    Private _lastAutoStartAttemptUtc As DateTime
    Private _straightKeyEnabled As Boolean
    Private _liveTxStartIndex As Integer

    ''' <summary>The entry field the keyboard send returns the focus to.</summary>
    Private Sub EntryField_Enter(sender As Object, e As EventArgs) Handles TxtCall.Enter, TxtRstS.Enter, TxtRstR.Enter,
                                                                          TxtName.Enter, TxtQth.Enter, TxtComment.Enter
        ' Each of the six entry fields overwrites this on Enter, so it always holds the one
        ' focused most recently. DirectCast throws if the sender is not a TextBox.
        _keyboardReturnField = DirectCast(sender, TextBox)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block guarantees the base form is disposed even if disposing the components
        ' throws.
        Try
            ' When disposing is False, the call comes from finalization, and managed components
            ' must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
End Namespace
