' Watches for the user staying idle, declares the arena's event delegates, and holds the
' switchable band-condition settings. RunIdleWatchAsync polls every half second while the engine
' runs, no partner is active and its generation still matches _autoIdleWatchGen, so starting a
' newer watch retires older ones. Once eight seconds pass without an own transmission while the
' user is not busy, it spawns one calling operator and ends. ContestArenaBandConditionProfile
' offers full contest defaults, all-off QSO defaults, a style check and a field-by-field copy.
Option Strict On
Option Explicit On
Imports System.Threading
Imports System.Threading.Tasks

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

    Partial Friend NotInheritable Class AutoIdleContext




        Friend Async Function RunIdleWatchAsync() As Task
            ' Each pass re-reads engine state, so stopping the engine, cancelling the token, a
            ' partner appearing or a newer watch generation ends the loop at the next check.
            Do While StartEngine.IsRunning AndAlso Not StartToken.IsCancellationRequested AndAlso Not StartEngine.QsoHasActivePartner AndAlso StartGeneration = StartEngine._autoIdleWatchGen
                If Not StartEngine.QsoUserBusy Then
                    ' Busy time is skipped, but elapsed counts from the last own transmission. For
                    ' example, a last send 9 s ago gives 9 ≥ 8 and triggers a spawn; 5 s ago keeps
                    ' waiting.
                    Dim elapsed As TimeSpan = DateTime.UtcNow - StartEngine._lastOwnTxUtc
                    If elapsed.TotalSeconds >= 8 Then
                        ' A partner may have appeared since the loop condition was tested, so this
                        ' check avoids spawning a second station.
                        If Not StartEngine.QsoHasActivePartner Then
                            StartEngine.SpawnCqingOperator(100)
                        End If
                        ' The watch is one-shot: it exits after the threshold even if no operator
                        ' was spawned.
                        Exit Do
                    End If
                End If
                ' The 500 ms wait observes StartToken; a False result ends the watch instead of
                ' polling again.
                If Not Await ClassArenaQuietWait.Slept(500, StartToken) Then
                    Exit Do
                End If
            Loop
        End Function

    End Class

    Public Delegate Sub AutoLogFieldsSuggestedEventHandler(callsign As String, field1 As String, field2 As String, rstRcvd As String, uncertain As Boolean, callJustKeyed As Boolean)
    Public Delegate Sub KeyedCallSuggestedEventHandler(callsign As String)
    Public Delegate Sub OwnWpmAdoptedEventHandler(wpm As Integer)
    Public Delegate Sub QsoLogEntryChangedEventHandler(entry As QsoLogEntry, index As Integer)
    Public Delegate Sub ScoreChangedEventHandler(score As Integer, qsos As Integer, mults As Integer, ratePerHour As Integer)

End Class

Public Class ContestArenaBandConditionProfile
    Public Property NoiseEnabled As Boolean

    Public Property QrnEnabled As Boolean
    Public Property QrmEnabled As Boolean
    Public Property QsbEnabled As Boolean
    Public Property FlutterEnabled As Boolean
    Public Property LidsEnabled As Boolean
    Public Property NoiseHeavy As Boolean
    Public Property QrnHeavy As Boolean
    Public Property QrmHeavy As Boolean
    Public Property QsbHeavy As Boolean
    Public Property FlutterHeavy As Boolean
    Public Property LidsHeavy As Boolean
    ''' <summary>Defaults für den „echten“ Contest: volle Palette.</summary>
    Public Shared Function CreateContestDefaults() As ContestArenaBandConditionProfile
        ' The Heavy flags are not set here and keep their default False.
        Return New ContestArenaBandConditionProfile With {
            .NoiseEnabled = True,
            .QrnEnabled = True,
            .QrmEnabled = True,
            .QsbEnabled = True,
            .FlutterEnabled = True,
            .LidsEnabled = True}
    End Function

    ''' <summary>Defaults für unser QSO-Training: alle Störungen aus.</summary>
    Public Shared Function CreateQsoDefaults() As ContestArenaBandConditionProfile
        Return New ContestArenaBandConditionProfile With {
            .NoiseEnabled = False,
            .QrnEnabled = False,
            .QrmEnabled = False,
            .QsbEnabled = False,
            .FlutterEnabled = False,
            .LidsEnabled = False}
    End Function

    ''' <summary>Konvertiert eine Betriebsart in eine Entscheidung ja/nein.</summary>
    Public Shared Function UsesCalmProfile(styleId As String) As Boolean
        ' Null becomes an empty string, and the value is trimmed and lower-cased, so " SOTA "
        ' matches and null returns False.
        Dim id As String = If(styleId, "").Trim().ToLowerInvariant()
        Return id = "rst" OrElse id = "standard" OrElse id = "ragchew" OrElse id = "sota"
    End Function

    ''' <summary>
    ''' Copies all twelve flags into a new instance, so changes to the copy leave this profile as it
    ''' is.
    ''' </summary>
    Public Function Copy() As ContestArenaBandConditionProfile
        Return New ContestArenaBandConditionProfile With {
            .NoiseEnabled = Me.NoiseEnabled,
            .QrnEnabled = Me.QrnEnabled,
            .QrmEnabled = Me.QrmEnabled,
            .QsbEnabled = Me.QsbEnabled,
            .FlutterEnabled = Me.FlutterEnabled,
            .LidsEnabled = Me.LidsEnabled,
            .NoiseHeavy = Me.NoiseHeavy,
            .QrnHeavy = Me.QrnHeavy,
            .QrmHeavy = Me.QrmHeavy,
            .QsbHeavy = Me.QsbHeavy,
            .FlutterHeavy = Me.FlutterHeavy,
            .LidsHeavy = Me.LidsHeavy}
    End Function
End Class
End Namespace
