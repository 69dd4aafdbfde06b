' Part of a remote-control form that keeps its mode switches in backing fields behind properties
' hidden from designer serialization, so the designer never writes them into generated code. Only
' the straight-key switch has a side effect: changing it reapplies keyer timing under a shared
' lock. The other setters just store the value.
Imports System.ComponentModel
Imports System.IO.Pipes
Imports System.Text.Json

Namespace CW1
Partial Public Class FormDecoding
	Inherits ClassRemoteControlV2FormBase

    Private Const RENREDEX_BAUD_RATE As Integer = 115200
    Private _AllowClose As Boolean
    Private _PassiveMode As Boolean
    Private _PassiveModeLabel As String
    Private _straightKeyMode As Boolean
    Private _ShowStandaloneControls As Boolean
    Private _WinkeyProxyAllowed As Boolean
    ''' <summary>
    ''' Makes each straight-key change and its ApplyConfirmedKeyerTiming call one step, so other
    ''' code holding this lock never sees the new flag without the matching timing.
    ''' </summary>
    Private ReadOnly LocalTimingLock As Object
    Private Const TimelineWindowMs As Integer = 5000
	<System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public Property AllowClose As Boolean
		Get
			Return _AllowClose
		End Get
		Set(Value As Boolean)
			_AllowClose = Value
		End Set
    End Property
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property PassiveMode As Boolean
        Get
            Return _PassiveMode
        End Get
        Set(Value As Boolean)
            _PassiveMode = Value
        End Set
    End Property
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property PassiveModeLabel As String
        Get
            Return _PassiveModeLabel
        End Get
        Set(Value As String)
            _PassiveModeLabel = Value
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property StraightKeyMode As Boolean
        Get
            Return _straightKeyMode
        End Get
        Set(Value As Boolean)
            SyncLock LocalTimingLock
                ' Writing the current value again returns early, so timing is reapplied only on a
                ' real change. For example, setting True while already True does nothing.
                If _straightKeyMode = Value Then
                    Return
                End If
                _straightKeyMode = Value
                ' Runs inside the lock, so the timing is rebuilt from the new flag before another
                ' lock holder can read or change it.
                ApplyConfirmedKeyerTiming()
            End SyncLock
        End Set
    End Property

	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property ShowStandaloneControls As Boolean
		Get
			Return _ShowStandaloneControls
		End Get
		Set(value As Boolean)
			_ShowStandaloneControls = value
		End Set
	End Property
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property WinkeyProxyAllowed As Boolean
		Get
			Return _WinkeyProxyAllowed
		End Get
		Set(value As Boolean)
			_WinkeyProxyAllowed = value
		End Set
	End Property

End Class
End Namespace
