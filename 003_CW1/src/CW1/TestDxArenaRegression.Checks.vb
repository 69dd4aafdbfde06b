Imports System.Reflection
Imports System.Threading

Namespace CW1
''' <summary>
''' The harness of the DX Arena regression pieces: Check, and the fixtures and reflection helpers
''' every piece calls. The test project runs a piece's Test* methods with _output set.
''' </summary>
Partial Module TestDxArenaRegression

    ' The engine SeedEngine seeded last; AddFixtureQso works on its pool.
    Private gFixtureEngine As ClassContestArenaEngine

    Private Sub Check(name As String, condition As Boolean)
        ' The first failure throws, so no later check in the run is executed.
        If Not condition Then Throw New InvalidOperationException("DX Arena regression failed: " & name)
        _count += 1
        _output.AppendLine("[PASS] " & name)
        Console.Error.WriteLine("[PASS] " & name)
    End Sub

    Private Sub SetField(target As Object, name As String, value As Object)
        target.[GetType]().GetField(name,
            BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' An unknown field name makes GetField return Nothing, and the call then fails with
    ''' NullReferenceException rather than a clear message.
    ''' </summary>
    Private Function GetField(Of T)(target As Object, name As String) As T
        Return CType(target.[GetType]().GetField(name,
            BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>
    ''' GetMethod by name alone throws AmbiguousMatchException if the private method is overloaded.
    ''' </summary>
    Private Sub InvokePrivate(target As Object, name As String, ParamArray args As Object())
        InvokePrivateResult(target, name, args)
    End Sub

    ''' <summary>Calls a private method by name; of several overloads, the one taking as many
    ''' arguments as given.</summary>
    Private Function InvokePrivateResult(target As Object, name As String, ParamArray args As Object()) As Object
        Dim candidates = target.[GetType]().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic).
            Where(Function(m) m.Name = name).ToList()
        Dim method = If(candidates.Count = 1, candidates(0), candidates.First(Function(m) m.GetParameters().Length = args.Length))
        Return method.Invoke(target, args)
    End Function

    ''' <summary>
    ''' These fields mimic a running session without starting one. EndFixture undoes them and
    ''' cancels and disposes the token source created here, so the two are used as a pair.
    ''' </summary>
    Private Sub SeedEngine(engine As Object, cfg As Object)
        SetField(engine, "_cfg", cfg)
        SetField(engine, "_IsRunning", True)
        SetField(engine, "_sessionCts", New CancellationTokenSource())
        SetField(engine, "_sessionStartUtc", DateTime.UtcNow)
        gFixtureEngine = TryCast(engine, ClassContestArenaEngine)
    End Sub

    Private Sub EndFixture(engine As Object)
        SetField(engine, "_IsRunning", False)
        Dim cts = GetField(Of CancellationTokenSource)(engine, "_sessionCts")
        cts.Cancel()
        cts.Dispose()
    End Sub

    Private Function Fields(Optional callText As String = "TORBERIA") As QsoEntryFieldsSnapshot
        Return New QsoEntryFieldsSnapshot With {
            .Callsign = callText,
            .RstRcvd = "599"
        }
    End Function

    Private Function Persona(Optional callText As String = "TORBERIA") As QsoPersona
        Return New QsoPersona With {
            .Callsign = callText,
            .OpName = "OTTO",
            .Qth = "BERLIN",
            .Reference = "DL/AL-001",
            .RstGiven = 599,
            .CopyProbability = 1.0
        }
    End Function

    ''' <summary>An engine seeded for a QSO-style session (a conversation, not a contest), with the
    ''' QSO family's activity, stations and crowd as the window hands them over (ContestArenaSettings).</summary>
    Private Function QsoEngine(router As ClassQsoAudioRouter, style As QsoStyleDefinition, mode As QsoTrainerMode,
                               level As QsoLevelPreset, myCall As String, myName As String, myQth As String) As ClassContestArenaEngine
        Dim engine As New ClassContestArenaEngine(router)
        Dim QsoDefaults As New ContestArenaSettings()
        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Style = style, .QsoMode = mode, .Level = level,
            .MyCall = myCall, .MyName = myName, .MyQth = myQth,
            .Activity = QsoDefaults.QsoActivity, .MaxVoices = QsoDefaults.QsoMaxVoices, .Crowd = QsoDefaults.QsoCrowd})
        If TypeOf router Is FarewellRouter Then
            ' The partner's replies go to the router, which records them.
            engine.PartnerVoiceViaRouter = True
            SetField(engine, "_pool", engine.CreateSessionPool(GetField(Of ContestArenaSessionConfig)(engine, "_cfg")))
        End If
        Return engine
    End Function

    ''' <summary>The seeded engine's pool has just completed a QSO with callText in CQ zone zone: a
    ''' QSO logged now is graded against that station.</summary>
    Private Sub AddFixtureQso(callText As String, zone As Integer)
        Dim station = Persona(callText)
        station.CqZone = zone
        SetField(GetField(Of ClassContestCallerPool)(gFixtureEngine, "_pool"), "_lastCompleted",
                 New ClassContestCaller(station) With {.State = ContestCallerState.Gone})
    End Sub

End Module
End Namespace
