Imports System.Reflection
Imports CW1

''' <summary>The band of a QSO style in DX Arena: its station table and the window with the VFO switch.</summary>
Public Class ArenaBandTableTests

    ''' <summary>A Standard QSO on the band (BANDS off) fills it from the station table at its
    ''' ACTIVITY, not its CROWD, and none of its runners leaves after its CQs.</summary>
    <Fact>
    Public Sub AQsoStylesBandIsSizedByActivityAndItsRunnersStay()
        Dim standard = QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "standard")
        Dim engine As New ClassContestArenaEngine()
        engine.StartSession(New ContestArenaSessionConfig With {
            .Style = standard, .Level = QsoLevelPreset.BuiltInLevels()(0), .MyCall = "DL2CC", .MyName = "FRANK", .MyQth = "ULM",
            .BandEnabled = True, .Activity = 3, .Crowd = 1, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
        Try
            Dim stations = engine.Band.Stations()
            Assert.Equal(ClassArenaBand.StationCountFor(3), stations.Count)
            Assert.All(stations, Sub(st) Assert.Equal(0, st.LeaveAfterCqs))
        Finally
            engine.StopSession()
        End Try
    End Sub

    ''' <summary>Switching the VFO on in a QSO style sets BOX AUDIO aside (the band needs the PC's
    ''' mixer), and the keys start in Run.</summary>
    <Fact>
    Public Sub TheVfoSwitchSetsBoxAudioAsideAndStartsInRun()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Dim prior = FormContestArena.BandLicenseCheck
                FormContestArena.BandLicenseCheck = Function() True
                Try
                    Using arena As New FormContestArena()
                        Const Members = BindingFlags.Instance Or BindingFlags.NonPublic
                        Dim handle = arena.CmbStyle.Handle
                        GetType(FormContestArena).GetMethod("PopulateCombos", Members).Invoke(arena, Nothing)
                        Dim styles = CType(GetType(FormContestArena).GetField("_styles", Members).GetValue(arena), List(Of QsoStyleDefinition))
                        arena.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "standard")
                        arena.ChkWaterfall.Checked = False
                        arena.ChkVfo.Checked = False
                        arena.ChkBoxAudio.Checked = True
                        arena.ChkVfo.Checked = True
                        Assert.False(arena.ChkBoxAudio.Checked)
                        Assert.True(CBool(GetType(FormContestArena).GetMethod("IsRunOperation", Members).Invoke(arena, Nothing)))
                        ' Switched off again, the Arena hands back the VFO knob hotkeys it took.
                        arena.ChkVfo.Checked = False
                    End Using
                Finally
                    FormContestArena.BandLicenseCheck = prior
                End Try
            End Sub)
    End Sub

End Class
