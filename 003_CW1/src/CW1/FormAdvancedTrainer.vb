' Declares the controls and state fields of a partial trainer form class: a text-file list, a
' button for opening the texts folder, timing labels and progress bars, a read-mode switch, and
' flags and counters for sessions, drills, text mode and keying. The fields are private but shared
' by every partial part of the class. The only behavior here is Dispose.
Imports System.ComponentModel
Imports System.Threading.Channels

Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormAdvancedTrainer
    Inherits ClassRemoteControlV2FormBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers in any partial part of the class attach to these controls through
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents LstTextFiles As System.Windows.Forms.ListBox
    Friend WithEvents BtnOpenTextsDir As ClassRemoteControlV2RigButton
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents LblTimingIntra As Label
    Friend WithEvents PbTimingIntra As ProgressBar
    Friend WithEvents LblTimingInter As Label
    Friend WithEvents PbTimingInter As ProgressBar
    Friend WithEvents LblTimingWord As Label
    Friend WithEvents PbTimingWord As ProgressBar
    Friend WithEvents LblTimingElements As Label
    Friend WithEvents PbTimingElements As ProgressBar
    Friend WithEvents LblTimingDotWpm As Label
    Friend WithEvents LblTimingOverall As Label
    Friend WithEvents SwReadMode As ClassRemoteControlV2CheckBox

    ''' <summary>
    ''' A ReadOnly field can be assigned only at its declaration or in a constructor, so the engine,
    ''' prompt builder, random source and tooltips each keep one instance for the form's lifetime.
    ''' </summary>
    Private ReadOnly _engine As ClassTrainerEngine
    Private _boxConnection As ClassTrainerBoxConnection
    Private _sessionCorrect As Integer
    Private _sessionTotal As Integer
    Private _waitingForInput As Boolean
    Private _suppressWpmEvents As Boolean
    Private _suppressPromptSourceEvents As Boolean
    Private _manualStopRequested As Boolean
    Private _reviewStoppedSession As Boolean
    Private _isDrillSession As Boolean
    Private _sessionHadKeying As Boolean
    Private _drillChars As List(Of Char)
    Private ReadOnly _drillPromptBuilder As ClassAdvancedDrillPromptBuilder
    Private _alphabetForm As FormMorseAlphabet
    Private _boxKeyerWpm As Integer
    Private _boxKeyerPaddleMode As Integer
    ''' <summary>
    ''' The set holds 40 characters: 26 letters, 10 digits and the four marks / = ? and .
    ''' </summary>
    Private Const AdvancedCharset As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/=?."
    Private Const AdvancedProfileId As String = "advanced"

    ' Text mode state
    Private _isTextMode As Boolean
    Private _wordList As List(Of String)
    Private _wordIndex As Integer
    Private ReadOnly _rng As Random
    Private _masterCallsignList As List(Of String)

    Private ReadOnly _keyingToolTip As System.Windows.Forms.ToolTip

    ' Keying strip: tracks whether keying has started for the current prompt
    Private _hasKeyingStartedForPrompt As Boolean

    ' Read mode state
    Private _keyDown As Boolean
    Private _isReadMode As Boolean

    Private ReadOnly _openTextsDirToolTip As System.Windows.Forms.ToolTip

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Try/Finally makes sure the base form is still disposed even if disposing the components
    ''' throws.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' The container is released only when disposing is True, not on the finalizer path.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
