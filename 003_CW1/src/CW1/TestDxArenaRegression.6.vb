Imports System.Reflection
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestArenaDebrief()
        Dim fixture As New ArenaRunFixture()

        ' Character-level confusions surface in the debrief; an
        ' unreadable character is not counted as a confusion.
        Check("a wrong character in a call is named expected → keyed",
              ClassArenaDebrief.CharacterConfusions("KNBUDK", "KN6UDK").SequenceEqual(
                  New String() {"6 → B"}))
        Check("a dropped character is named",
              ClassArenaDebrief.CharacterConfusions("W4TT", "W4TTA").SequenceEqual(
                  New String() {"A MISSING"}))
        Check("unreadable characters are not confusions",
              ClassArenaDebrief.CharacterConfusions("KN*UDK", "KN6UDK").Count = 0)

        ' Paddle readability counts the keyed characters that could not
        ' be read.
        Dim skimmer As New ClassArenaDebrief()
        skimmer.RecordPaddleOver(New List(Of CwToken) From {
            New CwToken("KNBUDK5N*", ""),
            New CwToken("TU", "")})
        ' A wrong-character call keyed twice, another call, a partial
        ' query and fragments of the real call.
        skimmer.RecordCallAttempt("KNBUDK", "KN6UDK")
        skimmer.RecordCallAttempt("KNBUDK", "KN6UDK")
        skimmer.RecordCallAttempt("DL2CC", "KN6UDK")
        skimmer.RecordCallAttempt("VK3?", "VK3OU")
        skimmer.RecordCallAttempt("VK3", "VK3OU")
        skimmer.RecordCallAttempt("3OU", "VK3OU")
        Dim qsLog As New List(Of QsoLogEntry) From {
            New QsoLogEntry() With {
                .Callsign = "W4TT", .TrueCall = "W4TTA",
                .RstRcvd = "599", .TrueRst = "599",
                .HasTruth = True, .CallOk = False, .RstOk = True, .NameOk = True, .QthOk = True},
            New QsoLogEntry() With {
                .Callsign = "K9CI", .TrueCall = "K9CI",
                .RstRcvd = "599", .TrueRst = "599",
                .OpName = "14", .TrueName = "15",
                .HasTruth = True, .CallOk = True, .RstOk = True, .NameOk = False, .QthOk = True}
        }
        ' BuildLines returns separate lines, so every Contains below must match a whole line
        ' exactly. That is also why DL2CC cannot slip into the mis-keyed list without failing it.
        Dim text = skimmer.BuildLines(qsLog)
        ' The expected 5 matches only the fields that carry a true value: call and RST on W4TT,
        ' and call, RST and name on K9CI. That gives 3 right of 5, which is 60%, not a count of
        ' the eight Ok flags.
        Check("copy accuracy counts every graded field",
              text.Contains("COPY ACCURACY 60%   ·   3/5 LOGGED FIELDS RIGHT"))
        Check("busted calls show what it really was",
              text.Contains("BUSTED CALLS: W4TT (WAS W4TTA)"))
        Check("wrong exchange values show expected",
              text.Contains("COPIED WRONG: K9CI 14 (WAS 15)"))
        ' 11 = 9 characters in KNBUDK5N* plus 2 in TU. The lone * is the one unreadable character,
        ' and 1 of 11 rounds to 9%.
        Check("paddle readability counts unreadable characters",
              text.Contains("YOUR PADDLE KEYING: 11 CHARACTERS, 1 UNREADABLE (9%)"))
        ' KNBUDK was recorded twice, but it must appear only once. DL2CC differs in more than one
        ' character and is left out.
        Check("mis-keyed calls are listed once",
              text.Contains("CALLS KEYED WITH A WRONG CHARACTER: KNBUDK (WAS KN6UDK)"))
        ' No line may mention VK3 at all, so neither the query nor the fragments VK3 and 3OU may
        ' be listed.
        Check("a partial query (VK3?) and a fragment of the real call are not mis-keyed calls",
              Not text.Any(Function(l) l.Contains("VK3")))
        Check("the confused character is named",
              text.Contains("WATCH THESE CHARACTERS: 6 → B"))

        ' The 1-2-3 ladder: a run of decently copied First QSO points
        ' ahead; Beginner earns Realistic, then a +2 WPM rung.
        fixture.CleanLog =
            Enumerable.Range(0, 6).Select(Function(i) New QsoLogEntry() With {
                .Callsign = "K1A", .TrueCall = "K1A", .HasTruth = True,
                .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True}).ToList()
        Check("clean First QSO runs suggest Standard QSO",
              ClassArenaDebrief.NextStepForQso("rst", "beginner", 20, fixture.CleanLog).Contains("STANDARD QSO"))
        Check("clean Beginner runs suggest Realistic",
              ClassArenaDebrief.NextStepForQso("standard", "beginner", 20, fixture.CleanLog) = "NEXT STEP: TRY LEVEL REALISTIC")
        ' The +2 WPM rung: 20 becomes 22.
        Check("clean Realistic runs suggest +2 WPM",
              ClassArenaDebrief.NextStepForQso("standard", "realistic", 20, fixture.CleanLog) = "NEXT STEP: TRY 22 WPM")

        ' A rough run points the other way.
        Dim roughLog As List(Of QsoLogEntry) =
            Enumerable.Range(0, 4).Select(Function(i) New QsoLogEntry() With {
                .Callsign = "K1B", .TrueCall = "K1A", .HasTruth = True,
                .CallOk = False, .RstOk = True, .NameOk = True, .QthOk = True}).ToList()
        ' Four wrong calls point down by the same step: 20 becomes 18.
        Check("rough runs suggest slowing down",
              ClassArenaDebrief.NextStepForQso("standard", "realistic", 20, roughLog).StartsWith("TIP: SLOW DOWN TO 18 WPM"))
        ' Two entries are too few for any advice, while the four-entry rough run already gets one.
        Check("short runs get no nudge",
              ClassArenaDebrief.NextStepForQso("standard", "realistic", 20, fixture.CleanLog.Take(2).ToList()) = "")

        ' Contest tiers: Training points ahead; Competition gets no nudge.
        Dim clean10 As List(Of QsoLogEntry) =
            Enumerable.Range(0, 10).Select(AddressOf fixture.CleanBlock).ToList()
        ' 25 plus the 2 WPM rung gives 27.
        Check("clean Training runs suggest +2 WPM or Competition",
              ClassArenaDebrief.NextStepForContest(ContestArenaMode.PileUp, 25, clean10).StartsWith("NEXT STEP: TRY 27 WPM"))
        Check("Competition runs get no nudge",
              ClassArenaDebrief.NextStepForContest(ContestArenaMode.Competition, 25, clean10) = "")
    End Sub

    Private Sub TestWipeKeyDefaults()
        ' F11 and F12 default to the wipe command.
        Dim contestStyle = QsoStyleDefinition.FromContest(
            ClassContestDefinition.BuiltIns().First(Function(c) c.Id = "cqww"))
        Dim defaults = ClassCwMessageMacros.GetDefaultKeySet(contestStyle, True)
        Check("F11 and F12 default to {WIPE}",
              defaults.Keys(10).Message = "{WIPE}" AndAlso
              defaults.Keys(11).Message = "{WIPE}" AndAlso
              defaults.Keys(10).Label = "Wipe")

        ' Upgrade migration: sets saved before the wipe default kept an
        ' empty F11; {WIPE} lands on that empty stored key.
        Dim saved As List(Of String) = defaults.Keys.Select(Function(k) k.Message).ToList()
        ' Keys are zero-based, so index 10 is F11 and index 2 is F3.
        saved(10) = ""                         ' a never-customized F11
        Dim settings As New QsoTrainerSettings()
        ' The stored list is the same instance as saved, so later edits to saved still reach the
        ' settings. The checks after NormalizeMacroDefaults also read saved, which only works if
        ' the migration rewrites the stored lists in place.
        settings.CustomMacros(QsoTrainerSettings.MacroKey(contestStyle.Id, True)) = saved
        ' F3 migration: a contest set saved before the {MYCALL} default
        ' carries a plain TU there and gains {MYCALL}.
        saved(2) = "TU"

        ' A QSO style's stored set keeps its plain TU.
        Dim snp As List(Of String) = ClassCwMessageMacros.GetDefaultKeySet(
            QsoStyleDefinition.BuiltInStyles().Single(Function(st) st.Id = "standard"),
            True).Keys.Select(Function(k) k.Message).ToList()
        settings.CustomMacros(QsoTrainerSettings.MacroKey("standard", True)) = snp

        ' A TU the user rewrote stays as it is.
        Dim customTu As List(Of String) = defaults.Keys.Select(Function(k) k.Message).ToList()
        customTu(2) = "TU 73"
        settings.CustomMacros(QsoTrainerSettings.MacroKey("wpx", True)) = customTu

        ' False asks for the Search & Pounce set, True for the running set.
        Dim snpDefaults = ClassCwMessageMacros.GetDefaultKeySet(contestStyle, False)
        Dim customSnp As List(Of String) = snpDefaults.Keys.Select(Function(k) k.Message).ToList()
        customSnp(2) = "TU {MYCALL}"
        settings.CustomMacros(QsoTrainerSettings.MacroKey(contestStyle.Id, False)) = customSnp
        Dim customSnpPlain As List(Of String) = snpDefaults.Keys.Select(Function(k) k.Message).ToList()
        customSnpPlain(2) = "TU {MYCALL} 73"
        settings.CustomMacros(QsoTrainerSettings.MacroKey("wpx", False)) = customSnpPlain

        Check("contest F3 defaults to TU {MYCALL} when running and to TU in Search & Pounce; QSO styles keep TU",
              defaults.Keys(2).Message = "TU {MYCALL}" AndAlso
              snpDefaults.Keys(2).Message = "TU" AndAlso
              snpDefaults.Keys(2).Label = "Tu" AndAlso
              snp(2) = "TU")

        ' NormalizeMacroDefaults must stay the first operand: AndAlso evaluates left to right, so
        ' the list checks after it read the migrated values, and a False return (nothing migrated)
        ' fails the check without running the migration twice.
        Check("saved sets: the old empty F11 becomes {WIPE}, a contest's old F3 TU becomes TU {MYCALL}, its old S&P F3 TU {MYCALL} becomes TU",
              settings.NormalizeMacroDefaults() AndAlso
              saved(10) = "{WIPE}" AndAlso saved(2) = "TU {MYCALL}" AndAlso
              customSnp(2) = "TU" AndAlso
              settings.MacroDefaultsVersion = 3)
        Check("the F3 migration leaves QSO styles and customized TUs alone",
              snp(2) = "TU" AndAlso customTu(2) = "TU 73" AndAlso
              customSnpPlain(2) = "TU {MYCALL} 73")
        saved(10) = "" ' a user who later cleared F11 again keeps it cleared
        ' The version recorded by the first run gates the migration, so a second call returns
        ' False and leaves an empty F11 as the user set it.
        Check("the migration runs only once (a later empty F11 is the user's choice)",
              Not settings.NormalizeMacroDefaults() AndAlso saved(10) = "")

        ' A set whose wipe key was reassigned loses the Wipe caption —
        ' the button relabels Custom like any edited key.
        saved(11) = "TU"
        ' saved(10) is empty again since the previous check, which is why F11 comes back with no
        ' caption.
        Dim reassigned = ClassCwMessageMacros.GetKeySet(contestStyle, True, saved)
        Check("a reassigned wipe key loses its Wipe caption",
              reassigned.Keys(11).Label = "Custom" AndAlso
              reassigned.Keys(10).Label = "")
    End Sub

    Private Sub TestStyleListGrouping()
        ' Creating a form installs a Windows Forms synchronization context on this thread. The
        ' Finally block puts the previous one back so later tests do not inherit it.
        Dim savedContext = SynchronizationContext.Current
        Try
            Using form As New FormContestArena()
                ' Reading Handle creates the native combo windows before PopulateCombos, so the
                ' height checks read created controls.
                Dim styleHandle = form.CmbStyle.Handle
                Dim modeHandle = form.CmbMode.Handle
                InvokePrivate(form, "PopulateCombos")
                Dim styles = GetField(Of List(Of QsoStyleDefinition))(form, "_styles")
                Dim styleCaption = form.[GetType]().GetMethod("StyleGroupCaption",
                    BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim CaptionAt As Func(Of Integer, String) =
                    Function(pos As Integer) CStr(styleCaption.Invoke(form, New Object() {pos}))
                Dim contestStart = styles.FindIndex(
                    Function(s As QsoStyleDefinition) s.IsContest)

                ' One style list: the QSO group fronts it and the contest
                ' styles follow behind their captions - the combo opens on
                ' First QSO, the group captions sit above the two groups,
                ' the box keeps the height of the other drop-downs, and the
                ' open list shows every entry without scrolling.
                Check("fresh install opens the STYLE list on First QSO",
                      styles(form.CmbStyle.SelectedIndex).Id = "rst")
                ' The captions come from StyleGroupCaption, not from extra items, so a combo index
                ' is also an index into _styles, as the first check relies on.
                Check("STYLE list adds no extra header items",
                      form.CmbStyle.Items.Count = styles.Count)
                Check("QSO group holds the four one-to-one styles first",
                      contestStart = 4 AndAlso
                      styles.Skip(contestStart).All(
                          Function(s As QsoStyleDefinition) s.IsContest))
                Check("QSO group caption sits above First QSO", CaptionAt(0) = "QSO PRACTICE")
                Check("contest group caption sits above Pile-Up 5NN",
                      styles(contestStart).Id = "dxped" AndAlso
                      CaptionAt(contestStart) = "CONTEST & PILE-UP")
                ' The range covers every index except 0; only 0 and contestStart may carry a
                ' caption.
                Check("no caption inside a group",
                      Enumerable.Range(1, styles.Count - 1).Where(Function(k) k <> contestStart).All(
                          Function(k As Integer) CaptionAt(k) = ""))
                Check("closed STYLE box keeps the height of the other combos",
                      form.CmbStyle.Height = form.CmbMode.Height)
                ' Each entry gets ItemHeight plus 2 pixels, e.g. 8 styles at 15 need at least 136.
                Check("open STYLE list shows every entry without scrolling",
                      form.CmbStyle.DropDownHeight >=
                      styles.Count * (form.CmbStyle.ItemHeight + 2))
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(savedContext)
        End Try
    End Sub

    ''' <summary>
    ''' Whether the control itself is set to show, read through the
    ''' internal GetState call of System.Windows.Forms rather than the
    ''' public surface.
    ''' </summary>
    Private Function IntendedVisible(control As Control) As Boolean
        ' Mono's Windows Forms keeps the flag in a field of its own (it has no GetState).
        Dim monoFlag As FieldInfo = GetType(Control).GetField("is_visible", BindingFlags.Instance Or BindingFlags.NonPublic)
        If monoFlag IsNot Nothing Then Return CBool(monoFlag.GetValue(control))
        Dim getState = GetType(Control).GetMethods(
                BindingFlags.Instance Or BindingFlags.NonPublic) _
            .First(Function(m) m.Name = "GetState" AndAlso m.GetParameters().Length = 1)
        Dim stateType = getState.GetParameters()(0).ParameterType
        ' GetState's parameter may be an enum or a plain integer, so the flag is built as
        ' whichever type the found overload takes.
        Dim visibleFlag As Object = If(stateType.IsEnum,
            [Enum].ToObject(stateType, 2), CObj(2))
        Return CBool(getState.Invoke(control, New Object() {visibleFlag}))
    End Function

End Module
End Namespace
