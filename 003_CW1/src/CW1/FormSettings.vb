' Declares the designer-generated half of a settings form built on ClassRemoteControlV2FormBase.
' It holds control fields for a theme preview, a custom-server toggle, competition and pile-up
' options, PC audio output, relay region and SCP updates. It also holds a Win32 import for the
' current package family name and private state fields. The controls are declared WithEvents, so
' Handles-bound handlers attach whenever a field is assigned.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms.ComboBox
Imports Newtonsoft.Json.Linq
Imports NAudio.CoreAudioApi
Imports Microsoft.Data.Sqlite
Imports SIPSorcery.Net
Imports NAudio.Wave
Imports CW1.RemoteControlV2Protocol
Imports System.Net.WebSockets
Imports System.Text.Json
Imports Supabase


Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FormSettings
    Inherits CW1.ClassRemoteControlV2FormBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base Dispose still runs if disposing the container throws.
        ' The container is touched only when disposing is True, on an explicit Dispose rather than
        ' finalization, and is skipped if it was never created.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' With WithEvents, assigning a new control to one of these fields moves any Handles-bound
    ''' handlers onto that instance. Friend lets any code in the assembly reach the controls.
    ''' </summary>
    Friend WithEvents lblThemePreviewReadout As Label
    Friend WithEvents btnThemePreview As ClassRemoteControlV2RigButton
    Friend WithEvents ledThemePreview As ClassRemoteControlV2Led
    Friend WithEvents lblThemePreviewStatus As Label
    Friend WithEvents chkThemePreviewSample As ClassRemoteControlV2CheckBox
    Friend WithEvents swUseCustomServers As ClassRemoteControlV2CheckBox
    Friend WithEvents lblCustomServersHint As Label
    Friend WithEvents lblCustomServersFileStatus As Label
    Friend WithEvents btnOpenDataPathAdvanced As ClassRemoteControlV2RigButton
    Friend WithEvents ToolTipSettings As ToolTip
    Friend WithEvents swCompetitionMode As ClassRemoteControlV2CheckBox
    Friend WithEvents radTxIaruHstRules As ClassRemoteControlV2RadioButton
    Friend WithEvents radTxGermanDtmRules As ClassRemoteControlV2RadioButton
    Friend WithEvents lblTxRules As Label
    Friend WithEvents flpTxRules As FlowLayoutPanel
    Friend WithEvents chkCompNewcomer As ClassRemoteControlV2CheckBox
    Friend WithEvents LblIncludedCompetitions As Label
    Friend WithEvents FlpDisciplines As FlowLayoutPanel
    Friend WithEvents chkCompTx As ClassRemoteControlV2CheckBox
    Friend WithEvents chkCompQualityRx As ClassRemoteControlV2CheckBox
    Friend WithEvents chkCompListening As ClassRemoteControlV2CheckBox
    Friend WithEvents chkCompRufzXP As ClassRemoteControlV2CheckBox
    Friend WithEvents chkCompPileUp As ClassRemoteControlV2CheckBox
    Friend WithEvents LblPileUpHeader As Label
    Friend WithEvents LblPileUpDuration As Label
    Friend WithEvents nudPileUpDuration As NumericUpDown
    Friend WithEvents LblPileUpSimultaneous As Label
    Friend WithEvents nudPileUpSimultaneous As NumericUpDown
    Friend WithEvents LblPileUpRepetitions As Label
    Friend WithEvents nudPileUpRepetitions As NumericUpDown
    Friend WithEvents LblPileUpBaseWpm As Label
    Friend WithEvents nudPileUpBaseWpm As NumericUpDown
    Friend WithEvents LblCompMaxAttempts As Label
    Friend WithEvents nudCompMaxAttempts As NumericUpDown
    Friend WithEvents lblPCAudioOutput As Label
    Friend WithEvents cmbPCAudioOutput As ComboBox
    Friend WithEvents lblPCAudioOutputHint As Label
    Friend WithEvents lblRelayRegion As Label
    Friend WithEvents cmbRelayRegion As ComboBox
    Friend WithEvents lblRelayRegionHint As Label
    Friend WithEvents lblScpHeader As Label
    Friend WithEvents lblScpStatusHint As Label
    Friend WithEvents btnScpUpdate As ClassRemoteControlV2RigButton
    Friend WithEvents chkScpAutoUpdate As ClassRemoteControlV2CheckBox

    ''' <summary>
    ''' The Win32 call returns 0 on success or an error code, such as APPMODEL_ERROR_NO_PACKAGE when
    ''' the process has no package identity. The length counts characters including the terminator,
    ''' so a call with length 0 reports the needed size through ERROR_INSUFFICIENT_BUFFER.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetCurrentPackageFamilyName", CharSet:=CharSet.Unicode)>
    Private Shared Function GetCurrentPackageFamilyName(ByRef packageFamilyNameLength As UInteger, packageFamilyName As System.Text.StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' These flags start False and nothing in these declarations sets them.
    ''' </summary>
    Private _isLoadingSettings As Boolean
    Private _isUpdatingCustomServerToggle As Boolean
    Private _isUpdatingThemeControls As Boolean
    Private _savedThemeSettings As ClassRemoteControlV2ThemeSettings
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Private _customThemeAccentArgb As Integer
    Private _selectedThemePaletteModeId As String

    ''' <summary>
    ''' ReadOnly allows assignment only here or in a constructor, so the reference stays Nothing
    ''' unless a constructor sets it. Its elements can still be changed.
    ''' </summary>
    Private ReadOnly _relayRegionCodes() As String

    ''' <summary>
    ''' These Integers start at 0 and the Booleans below at False until assigned.
    ''' </summary>
    Private _dtmRecordingTimeDraft As Integer
    Private _loadedDtmRecordingTime As Integer
    Private _loadedTxIaruHstRules As Boolean
    Private _updatingTxDuration As Boolean
    Private _pcOutputPicked As Boolean

End Class
End Namespace
