' Declares the designer half of a Morse trainer form derived from ClassRemoteControlV2FormBase,
' holding a read-mode check box, a trainer engine, a box connection, integer counters and Boolean
' flags that the form's other partial code shares. Dispose releases the component container before
' handing off to the base class.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports OpenShack.MorsePattern

#If Not WINDOWS Then
Imports Label = System.Windows.Forms.Label
Imports Panel = System.Windows.Forms.Panel
Imports ProgressBar = System.Windows.Forms.ProgressBar
Imports CheckBox = System.Windows.Forms.CheckBox
Imports NumericUpDown = System.Windows.Forms.NumericUpDown
Imports ComboBox = System.Windows.Forms.ComboBox
Imports TextBox = System.Windows.Forms.TextBox
Imports SplitContainer = System.Windows.Forms.SplitContainer
Imports TableLayoutPanel = System.Windows.Forms.TableLayoutPanel
Imports FlowLayoutPanel = System.Windows.Forms.FlowLayoutPanel
#End If

Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FormMorseTrainer
    Inherits ClassRemoteControlV2FormBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SwReadMode As ClassRemoteControlV2CheckBox

    ''' <summary>
    ''' ReadOnly allows assignment only in a constructor, so the engine reference stays fixed for
    ''' the form's lifetime.
    ''' </summary>
    Private ReadOnly _engine As ClassTrainerEngine
    Private _boxConnection As ClassTrainerBoxConnection
    Private _sessionCorrect As Integer
    Private _sessionTotal As Integer
    Private _levelAdvancedThisSession As Boolean
    Private _waitingForInput As Boolean
    Private _suppressWpmEvents As Boolean
    Private _manualStopRequested As Boolean
    Private _reviewStoppedSession As Boolean
    Private _hasKeyingStartedForPrompt As Boolean
    Private _keyDown As Boolean
    Private _sessionHadKeying As Boolean
    Private ReadOnly _keyingToolTip As ToolTip
    Private _isReadMode As Boolean
    Private _isDrillSession As Boolean

    Private _alphabetForm As FormMorseAlphabet
    Private _boxKeyerWpm As Integer
    Private _boxKeyerPaddleMode As Integer

    ''' <summary>
    ''' Only the list reference is fixed; its characters can still be added or removed.
    ''' </summary>
    Private ReadOnly _newCharHints As List(Of Char)

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block ensures MyBase.Dispose still runs if disposing the container throws.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing True) and only
            ' if it was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
