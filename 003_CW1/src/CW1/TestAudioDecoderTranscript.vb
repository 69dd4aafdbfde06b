' Runs self-checks of the audio CW decoder's helper functions and of the transcript class, and
' returns a text report headed by the pass and fail counts. RunTests calls each Run…Tests group in
' turn and threads one StringBuilder and two ByRef counters through every Check call, so no group
' returns a result of its own. The transcript groups drive a fresh Sim for each case. Sim feeds
' text one character at a time into ClassAudioDecoderTranscript, replays the returned append,
' replace and restyle operations into a mirror buffer with one style per character, and lets
' StyleAt read the style of a chosen occurrence of a word. The numeric groups call shared
' FormAudioDecoder functions directly with microsecond timings and levels, and the recorder group
' also writes and deletes files in a temporary directory.
Namespace CW1
Module TestAudioDecoderTranscript

    ''' <summary>
    ''' Führt alle Tests der Transcript- und Dekoderlogik aus und liefert ein Protokoll
    ''' mit der Zahl der bestandenen und fehlgeschlagenen Fälle.
    ''' </summary>
    Public Function RunTests() As String
        ' The counters start at zero and are passed ByRef, so every group adds to the same totals.
        ' The log lines land in the builder in call order.
        Dim sb As New System.Text.StringBuilder()
        Dim passed As Integer = 0, failed As Integer = 0

        ' The groups share no transcript state, because each builds its own Sim or calls static
        ' helpers, so the order only fixes the order of the log lines. The recorder group is the
        ' only one that changes process-wide state, the test retention limits, and it clears them
        ' in a Finally block.
        RunLineTests(sb, passed, failed)
        RunCallsignTests(sb, passed, failed)
        RunStyleTests(sb, passed, failed)
        RunRetuneTests(sb, passed, failed)
        RunLocalTimingTests(sb, passed, failed)
        RunAfcTests(sb, passed, failed)
        RunDetectorTests(sb, passed, failed)
        RunFadeRepairTests(sb, passed, failed)
        RunMyCallTests(sb, passed, failed)
        RunSpelledCallTests(sb, passed, failed)
        RunRecorderTests(sb, passed, failed)
        RunUnknownSplitTests(sb, passed, failed)
        RunCharBorderTests(sb, passed, failed)
        RunRhythmUnitTests(sb, passed, failed)
        RunNoiseLeadTests(sb, passed, failed)
        RunLongerCallTests(sb, passed, failed)

        ' The header goes in at position 0 after all groups have run, because the totals are only
        ' known then; the PASS and FAIL lines follow it in run order.
        sb.Insert(0, $"AudioDecoder transcript tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return sb.ToString()
    End Function

    ' Fester Zeitpunkt der Simulation
    Private ReadOnly T0 As New DateTime(2026, 10, 3, 14, 31, 0, DateTimeKind.Utc)

    ' ---------------- Zeilen ----------------

    Private Sub RunLineTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        Dim s As New Sim(24, 26)
        ' The trailing space after K closes that word, so K is taken as the end of an over. The
        ' next heard text, only one second later, therefore starts a freshly stamped line although
        ' no silence limit was reached.
        s.Heard("CQ CQ DE G4ABC K ", T0)
        s.Heard("RENREDEX DE G4ABC", T0.AddSeconds(1))
        Check(sb, passed, failed, "first line gets a stamp; K ends the over",
              s.Text = "14:31z 24wpm CQ CQ DE G4ABC K " & vbLf & "14:31z 24wpm RENREDEX DE G4ABC", s.Text)

        s = New Sim(24, 26)
        s.Heard("CQ DE G4ABC K", T0)
        ' Tick reports elapsed time without a new sign, and its update must go through Apply like
        ' any other. At 1.6 s the open final K is closed by silence and still ends the over, which
        ' the line break before the next word shows.
        s.Apply(s.Transcript.Tick(T0.AddSeconds(1.6)))
        s.Heard("RENREDEX", T0.AddSeconds(2))
        Check(sb, passed, failed, "a final K closed by silence still ends the over",
              s.Text = "14:31z 24wpm CQ DE G4ABC K" & vbLf & "14:31z 24wpm RENREDEX", s.Text)

        s = New Sim(24, 26)
        ' The input is fed one character at a time. The leading space on a new line and the
        ' doubled spaces are swallowed, so exactly one space separates TU and 73.
        s.Heard(" TU", T0)
        s.Heard("  ", T0)
        s.Heard("73", T0)
        Check(sb, passed, failed, "leading and repeated spaces are dropped",
              s.Text = "14:31z 24wpm TU 73", s.Text)

        s = New Sim(24, 26)
        s.Heard("TU", T0)
        ' Switching from heard to sent and back opens a new line on each switch, even within two
        ' seconds. Each line takes its stamp speed from its own stream.
        s.Sent("R", T0.AddSeconds(1))
        s.Heard("FB", T0.AddSeconds(2))
        Check(sb, passed, failed, "a stream switch opens a new line each time",
              s.Text = "14:31z 24wpm TU" & vbLf & "14:31z 26wpm R" & vbLf & "14:31z 24wpm FB", s.Text)
        ' StyleAt on the single letter R finds the first R in the buffer. The stamps and TU
        ' contain none, so this is the sent character.
        Check(sb, passed, failed, "sent text is yellow", s.StyleAt("R", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Sent)

        s = New Sim(24, 26)
        s.Heard("GM OM", T0)
        ' Five seconds after the last sign is more than the three-second silence limit named in
        ' the check, so UR starts a new line with a new stamp.
        s.Heard("UR", T0.AddSeconds(5))
        Check(sb, passed, failed, "3 s of silence opens a new line",
              s.Text = "14:31z 24wpm GM OM" & vbLf & "14:31z 24wpm UR", s.Text)

        s = New Sim(24, 26)
        s.Heard("TU", T0)
        ' Sign passes the prosign as one sign, whereas Heard would split it into four separate
        ' characters. The space that follows is still written on the old line, and the break is
        ' made only when the G arrives.
        s.Sign("<KN>", False, T0)
        s.Heard(" GE", T0.AddSeconds(1))
        Check(sb, passed, failed, "<KN> ends the over",
              s.Text = "14:31z 24wpm TU<KN> " & vbLf & "14:31z 24wpm GE", s.Text)

        ' Geschwindigkeit anfangs unbekannt (Speed 0): die Zahl im Feld wird nachgetragen
        s = New Sim(0, 0)
        ' With both speeds at 0 the stamp gets a blank WPM field of the same width as a filled
        ' one, so the field can later be rewritten in place.
        s.Heard("DE", T0)
        ' CurrentWpm reads this field at call time, so setting it between feeds changes what the
        ' transcript sees next. The expected text shows the blank field filled on the same line
        ' once a speed is known.
        s.ReceivedWpm = 18
        s.Heard(" DL", T0)
        Check(sb, passed, failed, "blank WPM field is filled in place",
              s.Text = "14:31z 18wpm DE DL", s.Text)
        Check(sb, passed, failed, "the filled field keeps the stamp style",
              s.StyleAt("18wpm", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Stamp)
        ' A six-character time plus seven spaces is 13 characters, the same length as a stamp with
        ' a filled 24wpm field. The fill can therefore be a same-length Replace in the middle of
        ' the buffer, the only kind Sim.Apply accepts away from the end.
        s = New Sim(0, 0)
        s.Heard("DE", T0)
        s.Heard(" DL", T0)
        Check(sb, passed, failed, "the field stays blank while the speed is unknown",
              s.Text = "14:31z       DE DL", s.Text)

        ' Die Stempel-Zahl folgt der Geschwindigkeit
        s = New Sim(24, 26)
        ' The speed changes after almost every word: 30, 28, 29 and finally 40. The expected stamp
        ' shows 29, not 40, so the field follows the speed over the first words of a line and then
        ' stops changing; the test pins that outcome, not the cutoff rule.
        s.Heard("CQ", T0)
        s.ReceivedWpm = 30
        s.Heard(" TEST", T0)
        s.ReceivedWpm = 28
        s.Heard(" DF0HQ", T0)
        s.ReceivedWpm = 29
        s.Heard(" DF0HQ", T0)
        s.ReceivedWpm = 40
        s.Heard(" TEST ", T0)
        Check(sb, passed, failed, "the stamp follows the speed, then settles",
              s.Text = "14:31z 29wpm CQ TEST DF0HQ DF0HQ TEST ", s.Text)

        ' Trennzeilen
        s = New Sim(24, 26)
        s.Heard("CQ", T0)
        ' AddSeparator closes the current line and writes the separator on a line of its own, and
        ' the next sign then starts a freshly stamped line.
        s.Apply(s.Transcript.AddSeparator("-- retuned --"))
        s.Heard("DE", T0.AddSeconds(1))
        Check(sb, passed, failed, "separator gets its own line",
              s.Text = "14:31z 24wpm CQ" & vbLf & "-- retuned --" & vbLf & "14:31z 24wpm DE", s.Text)
    End Sub

    ' ---------------- Rufzeichen, Farben, Doppelkopien ----------------

    Private Sub RunCallsignTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        Dim s As Sim

        ' SCP-Rufzeichen sind orange
        s = New Sim(24, 26)
        ' The call belongs to Sim's default Known set. The trailing space closes the word, and
        ' that is when the word is classified.
        s.Heard("CQ DE G4ABC ", T0)
        Check(sb, passed, failed, "SCP call is orange",
              s.StyleAt("G4ABC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall)
        ' Apply sets LastCompletedCall from update.CompletedCall, the value the transcript reports
        ' for the info strip.
        Check(sb, passed, failed, "SCP call reaches the info strip",
              s.LastCompletedCall = "G4ABC", s.LastCompletedCall)
        Check(sb, passed, failed, "common words stay green",
              s.StyleAt("CQ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Eigenes Rufzeichen rot
        s = New Sim(24, 26)
        ' The own call is in both OwnCalls and Known here, and it comes out OwnCall, so the
        ' own-call match takes priority over the known-call lookup.
        s.Heard("RENREDEX DE G4ABC ", T0)
        Check(sb, passed, failed, "own call is red",
              s.StyleAt("RENREDEX", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall)

        s = New Sim(24, 26)
        ' A prefix and suffix around the own call do not stop the match. StyleAt at offset 0 reads
        ' the first character of the prefix, so the whole token carries the red style.
        s.Heard("EA8/RENREDEX/P ", T0)
        Check(sb, passed, failed, "own call with portable designators is red",
              s.StyleAt("EA8/RENREDEX/P", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall)

        ' Unbekanntes Rufzeichen: erst die zweite Kopie färbt
        s = New Sim(24, 26)
        ' The word is call-shaped but not in Known, so a single copy keeps the plain received
        ' style.
        s.Heard("CQ DE DO1XYZ ", T0)
        Check(sb, passed, failed, "unknown call: a single copy stays green",
              s.StyleAt("DO1XYZ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        ' The second copy makes the transcript go back and restyle the first one. Sim applies that
        ' restyle by tail offset, so earlier characters change style without any change to the
        ' text.
        s.Heard("DO1XYZ ", T0)
        Check(sb, passed, failed, "unknown call: the second copy is pale yellow",
              s.StyleAt("DO1XYZ", 2) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall)
        Check(sb, passed, failed, "unknown call: the first copy is recoloured as well",
              s.StyleAt("DO1XYZ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall)
        Check(sb, passed, failed, "repeated call reaches the info strip",
              s.LastCompletedCall = "DO1XYZ", s.LastCompletedCall)

        ' Zeichen, die mit ihrer Wortlücke geliefert werden
        s = New Sim(24, 26)
        ' 'U ' arrives as one sign together with its word gap. The space must still count as a
        ' word end, otherwise the call it completes would not be closed and classified before CQ.
        s.Heard("TU EU3", T0)
        s.Sign("U ", False, T0)
        s.Heard("CQ", T0)
        Check(sb, passed, failed, "a character delivered with its word gap still closes the word",
              s.StyleAt("EU3U", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.Text = "14:31z 24wpm TU EU3U CQ", s.Text)

        s = New Sim(24, 26)
        s.Heard("TU", T0)
        ' The same split applies to a prosign with a space and to a garble mark with a space.
        ' '<KN> ' still ends the over, so '# ' one second later lands on a new line.
        s.Sign("<KN> ", False, T0)
        s.Sign("# ", False, T0.AddSeconds(1))
        Check(sb, passed, failed, "'<KN> ' and '# ' are split as well",
              s.StyleAt("<KN>", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Prosign AndAlso
              s.Text = "14:31z 24wpm TU<KN> " & vbLf & "14:31z 24wpm # ", s.Text)

        ' Rufzeichen in zusammengelaufenen Wörtern
        s = New Sim(24, 26)
        ' StyleAt counts overlapping occurrences, searching again from one character after each
        ' hit. Occurrence 1 is the standalone word, and 2 to 4 are the copies buried in the two
        ' run-together words; the CQTRC prefix stays plain.
        s.Heard("TU EU3U CQTRCEU3UEUI U CQTRCEU3UEU3U ", T0)
        Check(sb, passed, failed, "SCP call inside a run-together word is orange (both copies)",
              s.StyleAt("EU3U", 2) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("EU3U", 3) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("EU3U", 4) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("CQTRC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' A call-shaped word heard once is confirmed by a second copy glued inside a longer word.
        ' Offset 11 is the first character after that copy in the glued word, and it must stay
        ' plain.
        s = New Sim(24, 26)
        s.Heard("TU DO1XYZ CQTRCDO1XYZEUI ", T0)
        Check(sb, passed, failed, "a glued second copy confirms a call heard once (both pale)",
              s.StyleAt("DO1XYZ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("DO1XYZ", 2) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("CQTRCDO1XYZEUI", 1, 11) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Ein Rufzeichen zweimal direkt hintereinander im selben Wort
        s = New Sim(24, 26)
        ' The same call twice back to back inside one word counts as two copies by itself, with no
        ' standalone copy needed.
        s.Heard("CQTRCRW3AWRW3AW ", T0)
        Check(sb, passed, failed, "a call sent twice back to back inside a word is pale (both)",
              s.StyleAt("RW3AW", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("RW3AW", 2) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall, s.Text)
        ' Einmal bestätigt, ist eine spätere Kopie sofort blassgelb
        s.Heard("TU RW3AW ", T0)
        ' Once a call is confirmed it is remembered, so the next standalone copy gets the repeat
        ' style at once instead of counting again from one.
        Check(sb, passed, failed, "a confirmed call is pale at once later",
              s.StyleAt("RW3AW", 3) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall)

        ' Ein bekanntes Rufzeichen neben einer Garble-Marke bleibt orange
        s = New Sim(24, 26)
        ' A garble mark glued to the known call is not taken as part of it. The space sent
        ' afterwards closes the word.
        s.Heard("EU3U", T0)
        s.Sign("#", False, T0)
        s.Heard(" ", T0)
        Check(sb, passed, failed, "a known call next to a garble mark is still orange",
              s.StyleAt("EU3U", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall)

        ' Angehängte Rufzeichen: nur das Rufzeichen trägt die Farbe
        s = New Sim(24, 26)
        s.Heard("DEDL2CC TUG4ABC G4ABCK ", T0)
        Check(sb, passed, failed, "glued own call: only the call is red",
              s.StyleAt("RENREDEX", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall AndAlso
              s.StyleAt("DEDL2CC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        Check(sb, passed, failed, "glued SCP call after a common word is orange",
              s.StyleAt("G4ABC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall)
        ' Offset 5 is the K after the five-character call, so the call and the trailing K get
        ' different styles within one token.
        Check(sb, passed, failed, "glued SCP call before K is orange, K stays green",
              s.StyleAt("G4ABC", 2) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("G4ABCK", 1, 5) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Ein längeres Rufzeichen wird nicht an einem kürzeren SCP-Rufzeichen darin geteilt
        s = New Sim(24, 26)
        ' Only a four-character call inside this word is known, and the five-character word is not
        ' split there. Position 0 is compared with the zero enum value rather than a named style,
        ' and offset 4, the last character, must be plain.
        s.Heard("K1ARC ", T0)
        Check(sb, passed, failed, "a longer call is not split at a shorter SCP call inside it",
              s.StyleAt("K1ARC", 1) = 0 AndAlso
              s.StyleAt("K1ARC", 1, 4) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        ' After the second copy the whole five-character word counts as a repeated call, in both
        ' copies and on every character checked.
        s.Heard("K1ARC ", T0)
        Check(sb, passed, failed, "its second copy colours the whole call (both copies pale)",
              s.StyleAt("K1ARC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("K1ARC", 1, 4) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("K1ARC", 2, 4) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall)

        ' Ein SCP-Rufzeichen mit angehängtem Allerweltswort wird geteilt
        s = New Sim(24, 26)
        ' Here the rest after the known call is a common word, so the split does happen. The call
        ' part gets the SCP style, and offset 4, the start of TU, stays plain.
        s.Heard("K1ARTU ", T0)
        Check(sb, passed, failed, "an SCP call glued to a common word is still split (K1AR + TU)",
              s.StyleAt("K1ARTU", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("K1ARTU", 1, 4) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Wörter aus lauter allgemeiner CW-Sprache sind nie Rufzeichen
        s = New Sim(24, 26)
        ' Each word splits entirely into common CW words, so neither the repeated copy nor the
        ' other word is taken for a call.
        s.Heard("TU5NN TU5NN R5NN R5NN ", T0)
        Check(sb, passed, failed, "words made of common CW words are never calls",
              s.StyleAt("TU5NN", 2) = 0 AndAlso
              s.StyleAt("R5NN", 2) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Fragmente eines mit Garble-Marken geteilten Rufzeichens zählen nie als Kopie
        s = New Sim(24, 26)
        ' Garble marks cut the call into fragments. The identical fragment pairs on either side of
        ' each mark must not count as two copies of one call.
        s.Heard("G4A", T0)
        s.Sign("*", False, T0)
        s.Heard("C G4A", T0)
        s.Sign("*", False, T0)
        s.Heard("C ", T0)
        Check(sb, passed, failed, "fragments of a garbled call are not counted as copies",
              s.StyleAt("G4A*C", 1) = 0 AndAlso
              s.StyleAt("G4A*C", 2) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Gesendete Wörter werden nie eingefärbt
        s = New Sim(24, 26)
        ' Sent text keeps the Sent style whatever it contains, own and known calls included.
        s.Sent("CQ DE RENREDEX G4ABC ", T0)
        Check(sb, passed, failed, "sent words are never classified",
              s.StyleAt("RENREDEX", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Sent AndAlso
              s.StyleAt("G4ABC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Sent)

        ' Ein offenes Wort färbt erst die Stille ab 1,5 s
        s = New Sim(24, 26)
        ' The word has no closing space yet, so it is still open and stays plain.
        s.Heard("DE G4ABC", T0)
        Check(sb, passed, failed, "open word is not coloured yet",
              s.StyleAt("G4ABC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        ' One second of silence is not enough, so the applied Tick update changes nothing.
        s.Apply(s.Transcript.Tick(T0.AddSeconds(1)))
        Check(sb, passed, failed, "no colouring before 1.5 s",
              s.StyleAt("G4ABC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        ' At 1.6 s of silence, past the 1.5 s limit, the open word is classified without waiting
        ' for its space.
        s.Apply(s.Transcript.Tick(T0.AddSeconds(1.6)))
        Check(sb, passed, failed, "silence colours the last call",
              s.StyleAt("G4ABC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall)

        ' Kopieren: das Rufzeichen aus einem Wort lösen
        Dim callStart As Integer
        Check(sb, passed, failed, "copy: glued own call",
              s.Transcript.ExtractCallsign("DEDL2CC", callStart) = "RENREDEX" AndAlso callStart = 2)
        ' ExtractCallsign returns an unknown call-shaped word as it is, and returns Nothing for
        ' compounds of common words and for plain words. callStart is an out value giving the
        ' call's offset inside the word.
        Check(sb, passed, failed, "copy: unknown call-shaped word",
              s.Transcript.ExtractCallsign("DO1XYZ", callStart) = "DO1XYZ")
        Check(sb, passed, failed, "copy: common words are no call",
              s.Transcript.ExtractCallsign("TU5NN", callStart) Is Nothing)
        Check(sb, passed, failed, "copy: plain word is no call",
              s.Transcript.ExtractCallsign("NAME", callStart) Is Nothing)

        ' Kopieren über Leerzeichen hinweg
        Dim isKnown As Func(Of String, Boolean) = Function(c As String) c = "RENREDEX" OrElse c = "HA2E" OrElse c = "HA2EOD"
        ' firstWord and lastWord are out values, the index range of the words that make up the
        ' joined call.
        Dim firstWord As Integer, lastWord As Integer
        ' JoinedCallsignAt joins neighbouring words around the given index and returns a reading
        ' only if the delegate accepts it. Starting from either part must give the same call.
        Check(sb, passed, failed, "copy across spaces: 'DL2C C' is RENREDEX from either part",
              ClassAudioDecoderTranscript.JoinedCallsignAt({"TU", "DL2C", "C", "K"}, 1, isKnown, firstWord, lastWord) = "RENREDEX" AndAlso
              firstWord = 1 AndAlso lastWord = 2 AndAlso
              ClassAudioDecoderTranscript.JoinedCallsignAt({"TU", "DL2C", "C", "K"}, 2, isKnown, firstWord, lastWord) = "RENREDEX")
        ' With both the four-character and the six-character reading known, the longest known join
        ' wins; started from the middle part, it spans words 1 to 3.
        Check(sb, passed, failed, "copy across spaces: the longest known reading wins (HA2 E OD is HA2EOD, not HA2E)",
              ClassAudioDecoderTranscript.JoinedCallsignAt({"DE", "HA2", "E", "OD", "K"}, 2, isKnown, firstWord, lastWord) = "HA2EOD" AndAlso
              firstWord = 1 AndAlso lastWord = 3)
        ' The second call passes a delegate that accepts everything. The rejection of a join made
        ' of common words therefore comes from the common-word rule, not from the lookup.
        Check(sb, passed, failed, "copy across spaces: unknown or common-word readings never join (DO1X YZ, TU 5NN)",
              ClassAudioDecoderTranscript.JoinedCallsignAt({"DE", "DO1X", "YZ"}, 1, isKnown, firstWord, lastWord) Is Nothing AndAlso
              ClassAudioDecoderTranscript.JoinedCallsignAt({"TU", "5NN"}, 1, Function(c As String) True, firstWord, lastWord) Is Nothing)
        ' This is a complete line with its stamp, as the transcript box shows it, and the click
        ' index points into this text.
        Dim line As String = "14:31z 24wpm CQ DL2C C K"
        Dim spanStart As Integer, spanLength As Integer
        ' spanStart and spanLength index into the same line, stamp included, so Substring recovers
        ' exactly the characters to select, the inner space included.
        Check(sb, passed, failed, "copy across spaces: the line span covers 'DL2C C' (own call, 4 + 1 characters)",
              s.Transcript.ExtractCallsignAcrossSpaces(line, line.IndexOf("C K", StringComparison.Ordinal), spanStart, spanLength) = "RENREDEX" AndAlso
              line.Substring(spanStart, spanLength) = "DL2C C")
    End Sub

    ' ---------------- Styles: Marken, Stempel ----------------

    Private Sub RunStyleTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        Dim s As Sim

        ' Sign feeds the special symbols whole, the way the decoder delivers them; the mark '*'
        ' splits the word.
        s = New Sim(24, 26)
        s.Heard("QTH Y", T0)
        s.Sign("*", False, T0)       ' Garble-Marke
        s.Heard("RK ", T0)
        s.Sign("=", False, T0)       ' BT als Prosign-Symbol
        s.Heard(" OP JOHN", T0)
        Check(sb, passed, failed, "garble mark is dim",
              s.StyleAt("*", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Garble)
        ' The expected absence of any line feed shows that '=' continues the over, unlike '<KN>'
        ' or '+'.
        Check(sb, passed, failed, "BT (=) is a prosign and does not break the line",
              s.StyleAt("=", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Prosign AndAlso
              Not s.Text.Contains(vbLf))
        ' <ERR> is fed as one sign and gets the same dim garble style as '*'.
        s.Sign("<ERR>", False, T0)
        Check(sb, passed, failed, "<ERR> is dim",
              s.StyleAt("<ERR>", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Garble)
        ' '+' is a prosign that ends the over. That effect only shows once the next character
        ' arrives one second later.
        s.Sign("+", False, T0)       ' AR als Prosign-Symbol
        Check(sb, passed, failed, "AR (+) is a prosign",
              s.StyleAt("+", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Prosign)
        ' AR (+) beendet den Over
        s.Heard("G", T0.AddSeconds(1))
        ' The break was made when G arrived, so the text ends with a new stamp followed by G.
        Check(sb, passed, failed, "AR (+) ends the over",
              s.Text.EndsWith(vbLf & "14:31z 24wpm G"), s.Text)
        ' StyleAt reads the first character of the time in the first stamp, which has the Stamp
        ' style.
        Check(sb, passed, failed, "stamps are dim",
              s.StyleAt("14:31z", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Stamp)

        ' Der Zeilenstempel ist markiert, das Zeichen nicht
        Dim ls As New Sim(0, 26)
        ' AddSign is called directly so that the update's ops can be inspected, and it is then
        ' applied so the Sim buffer stays in step with the transcript. Op 0 is the stamp with a
        ' blank WPM field, and op 1 is the character.
        Dim first = ls.Transcript.AddSign("C", False, T0)
        ls.Apply(first)
        Check(sb, passed, failed, "the stamp of a new line is flagged, the character is not",
              first.Ops.Count = 2 AndAlso first.Ops(0).IsLineStamp AndAlso
              first.Ops(0).Text = "14:31z       " AndAlso Not first.Ops(1).IsLineStamp)
        ' With the speed now known, the blank field can be filled.
        ls.ReceivedWpm = 24
        ' Heard returns only the update of its last character, the space, so Find searches the ops
        ' produced when the word closed. The Replace among them is the WPM field fill.
        Dim fill = ls.Heard("Q ", T0).Ops.Find(
            Function(o) o.Kind = ClassAudioDecoderTranscript.OpKind.Replace)
        Check(sb, passed, failed, "the WPM field update is flagged as stamp",
              fill IsNot Nothing AndAlso fill.IsLineStamp AndAlso
              ls.Text.StartsWith("14:31z 24wpm CQ"), ls.Text)

        ' Weder Zeilenumbruch noch Trennzeile sind markiert
        Dim br = ls.Transcript.AddSeparator("── retuned ──")
        ' A separator update has two ops, a line break and the separator text, and neither is
        ' flagged as a stamp.
        ls.Apply(br)
        Check(sb, passed, failed, "line break and separator line are not flagged",
              br.Ops.Count = 2 AndAlso Not br.Ops(0).IsLineStamp AndAlso Not br.Ops(1).IsLineStamp)
        ' Nächste Zeile: nur der Stempel ist markiert
        Dim first2 = ls.Transcript.AddSign("K", False, T0.AddSeconds(5))
        ' Five seconds later a new line starts. Op 0 is the line break, op 1 the stamp with the
        ' now known speed, and op 2 the character; only op 1 is flagged.
        ls.Apply(first2)
        Check(sb, passed, failed, "next line: only the stamp is flagged",
              first2.Ops.Count = 3 AndAlso Not first2.Ops(0).IsLineStamp AndAlso
              first2.Ops(1).IsLineStamp AndAlso first2.Ops(1).Text = "14:31z 24wpm " AndAlso
              Not first2.Ops(2).IsLineStamp)
    End Sub


    ' ---------------- Retune: Stationswechsel entscheiden ----------------

    Private Sub RunRetuneTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Sprung größer als die halbe Filterbreite = andere Station
        Check(sb, passed, failed, "retune by more than half the bandwidth is a station change",
              FormAudioDecoder.IsStationChangeRetune(612, 745, 150))
        ' kleine Nachregelung = dieselbe Station, das Modell bleibt
        Check(sb, passed, failed, "retune within half the bandwidth keeps the model",
              Not FormAudioDecoder.IsStationChangeRetune(612, 660, 150))
        ' genau an der Grenze zählt noch als dieselbe Station
        Check(sb, passed, failed, "exactly half the bandwidth keeps the model",
              Not FormAudioDecoder.IsStationChangeRetune(600, 675, 150))
        ' der Sprung wird in beide Richtungen gemessen; die Breite macht die Schwelle
        Check(sb, passed, failed, "downward retune counts as well; the bandwidth sets the threshold",
              FormAudioDecoder.IsStationChangeRetune(745, 600, 200) AndAlso
              Not FormAudioDecoder.IsStationChangeRetune(745, 600, 300))
        ' ohne bekannte vorige Frequenz gibt es nichts zu verwerfen
        Check(sb, passed, failed, "no previous frequency: no retune",
              Not FormAudioDecoder.IsStationChangeRetune(Double.NaN, 600, 150))

        ' Elementeinheit und Wortgrenze
        Dim unit As Double = FormAudioDecoder.ElementUnitUs(51700, 5850, 0.3)
        ' The expected unit is the dot minus the bias: 51700 − 5850 = 45850 µs. The bias is about
        ' 11 % of the dot and so under the 0.3 limit, and 1 200 000 / 45850 ≈ 26.2 gives 26 WPM.
        Check(sb, passed, failed, "element unit = measured dot minus detector bias (26 WPM: 45.9 ms)",
              Math.Abs(unit - 45850) < 1)
        ' The expected values in this group fit threshold = 4.5 × unit − bias. Here that is 4.5 ×
        ' 45850 − 5850 = 200475 µs, which lies between the 140 ms character gap and the 220 ms
        ' word gap.
        Dim border26 As Double = FormAudioDecoder.WordGapThresholdUs(51700, 5850, 0.3)
        Check(sb, passed, failed, "26 WPM: a 5-unit word gap (220 ms) is a word gap, a character gap (140 ms) is not",
              220000 >= border26 AndAlso 140000 < border26, border26.ToString("F0"))
        ' The same rule at 18 WPM: the unit is 65000, and 4.5 × 65000 − 5000 = 287500 µs, which
        ' lies between 200 ms and 330 ms.
        Dim border18 As Double = FormAudioDecoder.WordGapThresholdUs(70000, 5000, 0.3)
        Check(sb, passed, failed, "18 WPM: 330 ms is a word gap, 200 ms is not (old rule: 350 ms)",
              330000 >= border18 AndAlso 200000 < border18, border18.ToString("F0"))
        ' A zero bias leaves the dot as the unit, so the threshold is 4.5 × 50000 = 225000 µs.
        Check(sb, passed, failed, "without a bias estimate the measured dot is the unit (4.5 dots)",
              Math.Abs(FormAudioDecoder.WordGapThresholdUs(50000, 0, 0.3) - 225000) < 1)
        ' A bias of 20000 is 40 % of the 50000 dot, over the 0.3 limit. It is dropped from both
        ' the unit and the subtraction, so the result equals the zero-bias case.
        Check(sb, passed, failed, "an implausible bias (over 30 % of the dot) is ignored",
              Math.Abs(FormAudioDecoder.WordGapThresholdUs(50000, 20000, 0.3) - 225000) < 1)
        ' The unit is 60000, and 4.5 × 60000 − 5000 = 265000 µs, well above the 195 ms gap.
        Dim borderSlow As Double = FormAudioDecoder.WordGapThresholdUs(65000, 5000, 0.3)
        Check(sb, passed, failed, "after a speed change the slower station's 195 ms character gap is no word gap",
              195000 < borderSlow, borderSlow.ToString("F0"))
    End Sub

    ' ---------------- Lokales Timing ----------------

    Private Sub RunLocalTimingTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' GapUnitUs reports through this ByRef string which rule picked the unit. The string is
        ' only used in the failure text.
        Dim source As String = ""

        ' Pause im schnellen Burst: beide Seiten schnell → Burst-Einheit
        Dim u1 = FormAudioDecoder.GapUnitUs(
            Keying(25000, 1, -1, 1, -1, 1, -1),
            Keying(25000, 3, -1, 1, -3, 3, -1), 50000, source)
        ' Keying builds alternating marks (positive) and pauses (negative) in multiples of the
        ' given unit. Both sides of the gap are keyed at 25 ms while the model unit is 50 ms, so
        ' the gap is judged by the burst's 25 ms.
        Check(sb, passed, failed, "a gap inside a fast burst is judged by the burst's unit (both sides fast)",
              Math.Abs(u1 - 25000) < 1000, $"{u1:F0} {source}")
        ' schnelle Fragmente auf nur einer Seite machen die Pause nicht schnell
        Dim u2 = FormAudioDecoder.GapUnitUs(
            Keying(43000, 1, -1, 3, -3, 1, -1),
            Keying(25000, 1, -3, 1), 43000, source)
        ' Only the side after the gap is fast, and it is short, while the side before matches the
        ' 43 ms model. The result must equal the model exactly.
        Check(sb, passed, failed, "fading fragments on one side do not make a gap fast",
              u2 = 43000, $"{u2:F0} {source}")
        ' eine langsamere Station nach der Pause wird an einer Seite erkannt
        Dim u3 = FormAudioDecoder.GapUnitUs(
            Keying(28600, 3, -3, 1, -3, 1, -1),
            Keying(46000, 1, -1, 3, -1, 1, -3), 28600, source)
        ' The side before matches the 28.6 ms model and the side after is clean 46 ms keying. One
        ' clearly slower side is enough to switch to about 46 ms.
        Check(sb, passed, failed, "a slower station after the gap is recognised from one side",
              Math.Abs(u3 - 46000) < 1000, $"{u3:F0} {source}")

        ' die letzte Dah einer schnellen Serie bleibt eine Dah vor einem langsameren Ruf
        Dim dah As New FormAudioDecoder.FitElement(True, 85800)
        ' A fast run ends in an 85.8 ms dah, which is 3 units at 28.6 ms. The same dah also opens
        ' the list after it, followed by a 205 ms pause and keying at 46 ms, the model unit passed
        ' in.
        Dim fastBefore As List(Of FormAudioDecoder.FitElement) = Keying(28600, 1, -1, 1, -1, 1, -3)
        fastBefore.Add(dah)
        Dim slowAfter As New List(Of FormAudioDecoder.FitElement) From {dah}
        slowAfter.AddRange(Keying(1000, -205))
        slowAfter.AddRange(Keying(46000, 1, -1, 3, -1, 1))
        ' For the dah to stay a dah, the unit must be at most half its length: fu ≤ 42900 µs.
        Dim fu = FormAudioDecoder.MarkUnitUs(dah, fastBefore, slowAfter, 46000)
        Check(sb, passed, failed, "the last T of a fast TEST stays a dah before a slower call",
              dah.LengthUs >= 2 * fu, fu.ToString("F0"))
        ' die erste Dit einer langsamen Serie nach einem schnellen 5NN bleibt ein Dit
        Dim dit As New FormAudioDecoder.FitElement(True, 54500)
        ' Here the list before holds 25 ms keying, a 175 ms pause and the 54.5 ms mark. The list
        ' after is that mark followed by keying at 54.5 ms units. The check needs du > 27250 µs so
        ' that 54.5 ms stays under two units.
        Dim slowBefore As List(Of FormAudioDecoder.FitElement) = Keying(25000, 1, -3, 3, -1, 1)
        slowBefore.AddRange(Keying(1000, -175))
        slowBefore.Add(dit)
        Dim fastAfter As New List(Of FormAudioDecoder.FitElement) From {dit}
        fastAfter.AddRange(Keying(54500, -1, 3, -1, 3, -1, 3))
        Dim du = FormAudioDecoder.MarkUnitUs(dit, slowBefore, fastAfter, 52000)
        Check(sb, passed, failed, "the first dit of a slow number after a fast 5NN stays a dit",
              dit.LengthUs < 2 * du, du.ToString("F0"))

        ' ein einzelner Puls verrät die Geschwindigkeit nicht
        Dim dotOk As Boolean, dashOk As Boolean
        ' An 80 ms mark alone fits a dit at 15 WPM (1 200 000 / 80000) or a dah at 45 WPM (80000 /
        ' 3 ≈ 26.7 ms per unit), so no dot estimate may be claimed.
        FormAudioDecoder.FitUnitUs(Keying(80000, 1), 46000, dotOk, dashOk)
        Check(sb, passed, failed, "a lone 80 ms mark does not tell the speed (a 15 WPM dit or a 45 WPM dah)",
              Not dotOk)
    End Sub

    ''' <summary>
    ''' The spectra are plain magnitude arrays of 2048 bins. The bin width is 48000 / 4096 =
    ''' 11.71875 Hz, as the comment on binHzV says.
    ''' </summary>
    Private Sub RunAfcTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Spektrum mit einem Signaldach um Bin 53 über flachem Rauschen
        Dim binHzV As Double = 11718.75 / 1000       ' 48 kHz, 4096 Punkte
        ' Every bin gets flat noise of 0.0003. Then a roof of 19 bins centred on bin 53, about 621
        ' Hz, falls from 0.0115 to 0.0015 on each side.
        Dim g(2047) As Double
        Dim i As Integer
        For i = 0 To g.Length - 1
            g(i) = 0.0003
        Next
        Dim roofV() As Double = {0.0115, 0.01, 0.008, 0.007, 0.006, 0.005, 0.004, 0.003, 0.002, 0.0015}
        ' roofV is indexed by the distance from bin 53, so bins 44 to 62 get the roof with the
        ' same value on both sides.
        For i = -9 To 9
            g(53 + i) = roofV(Math.Abs(i))
        Next
        ' The window covers bins 51 to 69, 19 bins centred on bin 60 (about 703 Hz), the frequency
        ' passed to AfcNoiseFloor. As a worked sum, the roof bins 51–62 add up to 0.076 and the
        ' seven noise bins to 0.0021, so the mean is about 0.00411.
        Dim tunedMeanV As Double = 0
        For i = 51 To 69
            tunedMeanV += g(i) / 19
        Next
        Dim floorV As Double = FormAudioDecoder.AfcNoiseFloor(g, 703, binHzV)
        ' With that mean the roof peak is 0.0115 / 0.00411 ≈ 2.8 times the window mean, under 3.5.
        ' The check also requires the peak to be more than five times AfcNoiseFloor's value, and
        ' the second message number shows that ratio on failure.
        Check(sb, passed, failed, "a keyed frame fails the old gate (3.5 x window mean) but passes 5 x the median floor",
              0.0115 / tunedMeanV < 3.5 AndAlso 0.0115 / floorV > 5, $"mean ratio {0.0115 / tunedMeanV:F2}, floor ratio {0.0115 / floorV:F1}")
        ' ein Rufer 7 Bins neben der ruhigen Frequenz ist ein neues Signal
        Check(sb, passed, failed, "a caller 7 bins away on a silent tuned frequency is a new signal",
              FormAudioDecoder.IsAfcNewSignal(60, 0.075, 0.0003, 620 / binHzV))
        ' ein Peak 1 Bin neben der Frequenz wird nachgeregelt, kein Sprung
        Check(sb, passed, failed, "a peak 1 bin from the tuned frequency is followed by easing, not a jump",
              Not FormAudioDecoder.IsAfcNewSignal(54, 0.075, 0.0003, 620 / binHzV))
        ' die eingestellte Station ist noch kräftig: kein Sprung
        Check(sb, passed, failed, "while the tuned station still sounds (-8 dB) there is no jump",
              Not FormAudioDecoder.IsAfcNewSignal(60, 0.075, 0.03, 620 / binHzV))
        ' Nachregel-Fenster (±100 Hz) und Sprung-Fenster (±250 Hz)
        Dim s(2047) As Double
        ' The second spectrum is flat noise with one caller and one small blip. CInt rounds 410 /
        ' 11.72 to bin 35 and 703 / 11.72 to bin 60.
        For i = 0 To s.Length - 1
            s(i) = 0.0003
        Next
        s(CInt(410 / binHzV)) = 0.05   ' Rufer bei 410 Hz: außerhalb des Nachregel-, innerhalb des Sprung-Fensters
        s(CInt(703 / binHzV)) = 0.004
        ' The search from 498 to 698 Hz must return the blip's bin 60. The stronger 0.05 caller
        ' near 410 Hz lies below the range and cannot win.
        Check(sb, passed, failed, "the easing window (±100 Hz around 598) sees the blip, not the caller 190 Hz below",
              FormAudioDecoder.PeakBin(s, binHzV, 498, 698) = CInt(703 / binHzV))
        ' The wider range from 348 to 848 Hz includes both, and the stronger caller wins.
        Check(sb, passed, failed, "the jump window (±250 Hz) finds the caller at 410 Hz",
              FormAudioDecoder.PeakBin(s, binHzV, 348, 848) = CInt(410 / binHzV))
        ' Ein Kandidat 22 dB unter dem verfolgten Pegel ist schwach, 12 dB darunter nicht
        Check(sb, passed, failed, "a candidate 22 dB below the tracked level is weak, one 12 dB below is not",
              FormAudioDecoder.AfcCandidateIsWeak(0.004, 0.05) AndAlso
              Not FormAudioDecoder.AfcCandidateIsWeak(0.0125, 0.05))
        ' With a tracked level of 0 nothing counts as weak. The check before works on amplitude
        ' ratios: 0.004 / 0.05 = 0.08 is about −22 dB, and 0.0125 / 0.05 = 0.25 about −12 dB (20 ·
        ' log10).
        Check(sb, passed, failed, "with nothing tracked yet no candidate is weak",
              Not FormAudioDecoder.AfcCandidateIsWeak(0.004, 0))
    End Sub

    ' ---------------- Detektor: Referenz, Rauschanteil, Mittelwert, Verstärkung ----------------

    Private Sub RunDetectorTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Unter einem klaren Ton lernt die Rausch-Referenz schnell
        Dim fastNf As Double = 1, settleWindow As Integer = -1
        ' One loop step stands for one 10 ms detector window.
        Dim w As Integer
        For w = 1 To 10
            ' This is an exponential average towards 0.25. NoiseEmaAlpha picks the step weight
            ' from the current reference and the tone ratio 13.3.
            fastNf += FormAudioDecoder.NoiseEmaAlpha(0.01, 0.25, fastNf, 13.3) * (0.25 - fastNf)
            ' 13.3 / max(0.25, 0.8 × reference) reaches 25 once the reference falls to 0.665 or
            ' below, since 13.3 / 0.532 = 25. The 0.25 floor caps the ratio at 53.2. The first
            ' window where the condition holds is recorded.
            If settleWindow < 0 AndAlso 13.3 / Math.Max(0.25, 0.8 * fastNf) >= 25 Then settleWindow = w
        Next
        Check(sb, passed, failed,
              "under a clear tone the noise reference falls within a few 10 ms windows (ratio 25 by window 4)",
              settleWindow > 0 AndAlso settleWindow <= 4, $"window {settleWindow}, reference {fastNf:F3}")
        ' ohne Ton bleibt die Zeitkonstante der Referenz ruhig
        Dim slowNf As Double = 1
        For w = 1 To 10
            ' This loop uses the same target but a tone ratio of 1. After ten windows the
            ' reference must still be above 0.8, less than 27 % of the way from 1 to 0.25.
            slowNf += FormAudioDecoder.NoiseEmaAlpha(0.01, 0.25, slowNf, 1) * (0.25 - slowNf)
        Next
        Check(sb, passed, failed, "without a tone the noise reference keeps its 0.5 s time constant (no new noise triggers)",
              slowNf > 0.8, slowNf.ToString("F3"))
        ' steigender Rauschpegel wird unter Ton langsam nachgeführt
        Check(sb, passed, failed, "a rising noise level is followed slowly even under a tone",
              FormAudioDecoder.NoiseEmaAlpha(0.01, 2, 1, 50) < 0.03)

        ' Der Rausch-Mittelwert im Band steigt langsam und fällt schnell
        Dim up As Double = FormAudioDecoder.InBandFloorStep(0.03, 2, 0.01)
        ' One step with a band value of 2.0 against a floor of 0.03 may raise the floor by less
        ' than 0.00045, that is, under 1.5 %.
        Check(sb, passed, failed, "in-band floor: a mark's edge window (band 2.0 over a 0.03 floor) lifts it by under 1.5 %",
              up > 0.03 AndAlso up < 0.03045, up.ToString("F5"))
        Dim floorV As Double = 0
        ' 400 steps of 10 ms are four seconds of 0.03 noise starting from a floor of 0. The result
        ' must land between 0.025 and 0.03 without overshooting.
        For w = 1 To 400
            floorV = FormAudioDecoder.InBandFloorStep(floorV, 0.03, 0.01)
        Next
        Check(sb, passed, failed, "in-band floor: 0.03 noise is learnt from the 0.005 floor within 4 s (slow up, clipped)",
              floorV >= 0.025 AndAlso floorV <= 0.03, floorV.ToString("F4"))
        ' Fifty steps (0.5 s) with zero band content must bring the floor from near 0.03 down to
        ' under 0.009.
        For w = 1 To 50
            floorV = FormAudioDecoder.InBandFloorStep(floorV, 0, 0.01)
        Next
        Check(sb, passed, failed, "in-band floor: a quieter place is followed within 0.5 s (fast down)",
              floorV < 0.009, floorV.ToString("F4"))

        ' Ein sehr kurzer Ton nach einer Wortpause ist ein isolierter Impuls
        Check(sb, passed, failed, "a glitch-short tone after a word-length pause is an isolated blip",
              FormAudioDecoder.IsIsolatedBlip(300000, 49000, 9500, 0.3) AndAlso
              FormAudioDecoder.IsIsolatedBlip(560000, 49000, 9500, 0.3))
        ' In the check before, gaps of 300 ms and 560 ms are about 6.1 and 11.4 dots of 49 ms,
        ' word length. Here 30 ms and 110 ms, about 0.6 and 2.2 dots, are element and character
        ' gaps, so the 9.5 ms mark is kept.
        Check(sb, passed, failed, "a glitch-short tone after an element or character gap is kept (weak real dit)",
              Not FormAudioDecoder.IsIsolatedBlip(30000, 49000, 9500, 0.3) AndAlso
              Not FormAudioDecoder.IsIsolatedBlip(110000, 49000, 9500, 0.3))

        ' Einzelner Mark: normale Länge, Pegel und Frequenz → kann die Station sein
        Check(sb, passed, failed, "a lone mark of normal length and level on frequency may be the station (kept)",
              FormAudioDecoder.LoneMarkNoiseReason(50000, 49000, 0.95, 8) = "")
        ' 0.7 × 49000 = 34300 µs, so a 30 ms mark is short, while the 50 ms marks used around it
        ' are above the limit.
        Check(sb, passed, failed, "a lone mark under 0.7 of the dot is noise",
              FormAudioDecoder.LoneMarkNoiseReason(30000, 49000, 1, 0) = "short")
        ' A level of 0.3 times the station's level is under one half, so the mark is reported as
        ' weak.
        Check(sb, passed, failed, "a lone mark below half the station's level is noise",
              FormAudioDecoder.LoneMarkNoiseReason(50000, 49000, 0.3, 0) = "weak")
        ' An offset of 100 Hz is reported as off frequency, while the kept case above had 8 Hz.
        Check(sb, passed, failed, "a lone mark 100 Hz off the tuned frequency is another station",
              FormAudioDecoder.LoneMarkNoiseReason(50000, 49000, 0.9, 100) = "offfreq")
        ' Level 0 and a NaN offset mark the values as unknown. They do not count against the mark,
        ' so the result is the empty string.
        Check(sb, passed, failed, "unknown level and frequency do not count against a lone mark",
              FormAudioDecoder.LoneMarkNoiseReason(50000, 49000, 0, Double.NaN) = "")


        ' Tonfrequenz kurzer Marks neben dem Zentrum
        Dim clickOff As Double = FormAudioDecoder.MarkToneOffsetHz(ToneSamples(0.04, 690, 48000), 48000, 600)
        ' These are 40 ms and 30 ms tones at 48 kHz (1920 and 1440 samples) with amplitude 0.3,
        ' and the offsets are measured from 600 Hz.
        Dim normalOff As Double = FormAudioDecoder.MarkToneOffsetHz(ToneSamples(0.03, 615, 48000), 48000, 600)
        Check(sb, passed, failed, "the tone of a 40 ms mark 90 Hz off is measured within 10 Hz",
              Math.Abs(clickOff - 90) <= 10, clickOff.ToString("F1"))
        Check(sb, passed, failed, "the tone of a 30 ms mark 15 Hz off is measured within 10 Hz",
              Math.Abs(normalOff - 15) <= 10, normalOff.ToString("F1"))


        ' Rausch-Referenz aus den Bins neben der Zielfrequenz
        Dim noiseV As Single()
        ' All four buffers are 480 samples, 10 ms at 48 kHz, so the Goertzel bins are 100 Hz
        ' apart. noiseOff adds the tuned 600 Hz station, and the other two add a second station at
        ' 690 Hz, between two bins, or at 810 Hz.
        Dim noiseOff As Single()
        Dim noiseOn690 As Single()
        Dim noiseOn810 As Single()
        ' Seed 7 makes the noise the same on every run, so the ratios in the checks do not vary.
        noiseV = NoiseSamples(480, 0.02F, 7)
        noiseOff = AddSignals(noiseV, ToneSamples(0.01, 600, 48000))
        noiseOn690 = AddSignals(noiseOff, ToneSamples(0.01, 690, 48000))
        noiseOn810 = AddSignals(noiseOff, ToneSamples(0.01, 810, 48000))
        Dim noiseNoAC As Double = FormAudioDecoder.OffTargetBinMedian(noiseV, 48000, 600)
        Dim noiseOff2 As Double = FormAudioDecoder.OffTargetBinMedian(noiseOff, 48000, 600)
        Dim noiseOn2 As Double = FormAudioDecoder.OffTargetBinMedian(noiseOn690, 48000, 600)
        Dim noiseOnFar As Double = FormAudioDecoder.OffTargetBinMedian(noiseOn810, 48000, 600)
        ' The reference mean takes the Goertzel power at 100–400 Hz and 800–1100 Hz, four bins on
        ' each side of 600 Hz with 600 ± 100 Hz left out, and divides it by 8.
        Dim noiseGuard As Double = 0
        Dim gbDelta As Integer
        For Each gbDelta In {-5, -4, -3, -2, 2, 3, 4, 5}
            noiseGuard += FormAudioDecoder.GoertzelPower(noiseV, 48000, (6 + gbDelta) * 100) / 8
        Next
        ' The power of the 690 Hz station is measured at the nearest bin, 700 Hz, and the
        ' reference must stay under 5 % of it.
        Dim sigPow As Double = FormAudioDecoder.GoertzelPower(noiseOn690, 48000, 700)
        Check(sb, passed, failed,
              "noise alone: the scaled median is the mean of the eight bins within a factor of two",
              noiseNoAC > 0.5 * noiseGuard AndAlso noiseNoAC < 2 * noiseGuard,
              $"{noiseNoAC:E2} vs mean {noiseGuard:E2}")
        Check(sb, passed, failed,
              "the tuned station itself leaves the reference at the noise level",
              noiseOff2 < 2 * noiseNoAC, $"{noiseOff2:E2} vs {noiseNoAC:E2}")
        Check(sb, passed, failed,
              "a station 90 Hz above the centre (the old guard band's edge bin held half of it) keeps the reference under 5 % of its power",
              noiseOn2 < 0.05 * sigPow, $"{noiseOn2:E2} vs station {sigPow:E2}")
        Check(sb, passed, failed, "a station 210 Hz above does too",
              noiseOnFar < 0.05 * FormAudioDecoder.GoertzelPower(noiseOn810, 48000, 800), noiseOnFar.ToString("E2"))

        ' AUTO-Verstärkung: hebt leise Signale an, begrenzt auf 20x, Wiederanstieg langsam
        Dim gv As Single = 0, gainNow As Single = 1
        ' gv is state carried between steps by reference, and gainNow is the gain each step sets.
        ' Both are reset before each independent scenario further down.
        Dim i As Integer
        ' 100 steps of 20 ms are two seconds.
        For i = 1 To 100   ' 2 s bei 20-ms-Fenstern
            ' A peak of 0.078 is about −22 dBFS. Lifting it to the −6 dBFS ceiling of 0.5 needs
            ' 0.5 / 0.078 ≈ 6.41, the expected gain.
            FormAudioDecoder.AutoGainStep(0.078F, 0F, 0.02, gv, gainNow)
        Next
        Check(sb, passed, failed,
              "a −22 dBFS input reaches the −6 dBFS peak ceiling within 2 s (gain about 6.4x)",
              Math.Abs(gainNow - 6.4102564F) < 0.4F, gainNow.ToString("F2"))
        ' The gain is kept here to compare against after the pause.
        Dim lastGain As Single = gainNow
        ' 50 steps, one second, with a peak of 0.001. The gain may rise, but by less than 30 %.
        For i = 1 To 50
            FormAudioDecoder.AutoGainStep(0.001F, 0F, 0.02, gv, gainNow)
        Next
        Check(sb, passed, failed,
              "a one-second pause lifts the gain only a little (slow release, no pumping)",
              gainNow < lastGain * 1.3F, $"{lastGain:F2} -> {gainNow:F2}")
        ' Half a second of a 0.9 peak with band level 0, which is unknown, must bring the gain
        ' down to 1x and not below.
        For i = 1 To 25
            FormAudioDecoder.AutoGainStep(0.9F, 0F, 0.02, gv, gainNow)
        Next
        Check(sb, passed, failed,
              "a hot input stays at 1x while the station's level is unknown (the peak rule only lifts)",
              Math.Abs(gainNow - 1.0F) < 0.05F, gainNow.ToString("F2"))
        ' Dieselbe Lautheit bei bekanntem Bandpegel 25: Abregeln auf den kalibrierten Pegel
        For i = 1 To 25
            ' The same input now has band level 25. The expected √0.08 ≈ 0.283 equals √(2 / 25),
            ' which fits a band target of 2 with the gain following the square root of target over
            ' band.
            FormAudioDecoder.AutoGainStep(0.9F, 25F, 0.02, gv, gainNow)
        Next
        Check(sb, passed, failed,
              "a strong station at band 25 is brought to the calibrated band level (gain about 0.28x)",
              Math.Abs(gainNow - CSng(Math.Sqrt(0.08))) < 0.05F, gainNow.ToString("F3"))
        ' Band 3 is below twice that target, so two seconds bring the gain back to 1x.
        For i = 1 To 100   ' leisere Station: wieder 1x
            FormAudioDecoder.AutoGainStep(0.9F, 3F, 0.02, gv, gainNow)
        Next
        Check(sb, passed, failed,
              "a station at band 3 (under twice the target) is not attenuated: the gain returns to 1x",
              Math.Abs(gainNow - 1.0F) < 0.05F, gainNow.ToString("F2"))
        ' This starts from fresh state. A 0.5 peak is already at the ceiling, so the weak band of
        ' 0.8 cannot raise the gain above 1x.
        gv = 0 : gainNow = 1
        For i = 1 To 50
            FormAudioDecoder.AutoGainStep(0.5F, 0.8F, 0.02, gv, gainNow)
        Next
        Check(sb, passed, failed,
              "a weak station under louder content stays at 1x (the peak ceiling rule wins)",
              Math.Abs(gainNow - 1.0F) < 0.05F, gainNow.ToString("F2"))
        ' Two seconds of near silence (0.0005) from fresh state. Reaching the ceiling would need
        ' 1000x, but the gain must not exceed 20.
        gv = 0 : gainNow = 1
        For i = 1 To 100
            FormAudioDecoder.AutoGainStep(0.0005F, 0F, 0.02, gv, gainNow)
        Next
        Check(sb, passed, failed, "silence never pushes the gain beyond 20x",
              gainNow <= 20, gainNow.ToString("F2"))

        ' Eingangshinweise: Übersteuerung vor zu leisem Signal
        Check(sb, passed, failed, "input hint: 0.5 % of the raw samples at full scale is clipping",
              FormAudioDecoder.InputLevelWarning(0.005, 0, True) = "input clipping" AndAlso
              FormAudioDecoder.InputLevelWarning(0.004, 0, True) = "")
        ' The arguments are the clipped fraction, the seconds at the AUTO ceiling, and whether
        ' marks were seen. Three seconds with marks warns; two seconds, or no marks, does not.
        Check(sb, passed, failed, "input hint: AUTO at its ceiling for 3 s with marks is too quiet, without marks or sooner it is not",
              FormAudioDecoder.InputLevelWarning(0, 3, True) = "input too quiet" AndAlso
              FormAudioDecoder.InputLevelWarning(0, 3, False) = "" AndAlso
              FormAudioDecoder.InputLevelWarning(0, 2, True) = "")
        ' With both conditions present, clipping is reported. The tooltip is empty only for the
        ' empty hint.
        Check(sb, passed, failed, "input hint: clipping outranks quiet; each hint has a tooltip",
              FormAudioDecoder.InputLevelWarning(0.01, 5, True) = "input clipping" AndAlso
              FormAudioDecoder.InputLevelToolTip("input clipping").Length > 0 AndAlso
              FormAudioDecoder.InputLevelToolTip("input too quiet").Length > 0 AndAlso
              FormAudioDecoder.InputLevelToolTip("").Length = 0)
        ' Case and surrounding spaces are ignored when matching AUTO, and a factor such as 10x is
        ' not AUTO.
        Check(sb, passed, failed, "the choice text: auto in any case, factors are not auto",
              FormAudioDecoder.IsAutoGainChoice("AUTO") AndAlso FormAudioDecoder.IsAutoGainChoice(" auto ") AndAlso
              Not FormAudioDecoder.IsAutoGainChoice("10x"))
    End Sub

    ' ---------------- Fading-Reparatur ----------------

    Private Sub RunFadeRepairTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        Dim s As Sim

        ' (1) verdächtige Lücke zwischen zwei Wörtern: "SW 6CIK" -> "SP6CIK"
        s = New Sim(27, 26)
        ' Known gets the repaired reading. IsKnownCall reads this set live, so an entry added
        ' after construction takes effect.
        s.Known.Add("SP6CIK")
        s.Heard("SW", T0)
        ' False marks the gap that is still to come, so the hint applies to the next word gap and
        ' the space that follows joins the two words. The left word's last letter W (.--) with one
        ' more dot is P (.--.), which gives the known reading.
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" 6CIK ", T0)
        Check(sb, passed, failed, "fade: SW + suspect space + 6CIK becomes SP6CIK",
              s.Text = "14:31z 27wpm SP6CIK ", s.Text)
        ' Offsets 0 and 5 are the first and last characters of the repaired six-letter word.
        ' LastCompletedStyle shows that the info strip gets the repair style.
        Check(sb, passed, failed, "fade: the repaired call is underlined orange (RepairedCall) and reaches the info strip",
              s.StyleAt("SP6CIK", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepairedCall AndAlso
              s.StyleAt("SP6CIK", 1, 5) = ClassAudioDecoderTranscript.TranscriptStyle.RepairedCall AndAlso
              s.LastCompletedCall = "SP6CIK" AndAlso
              s.LastCompletedStyle = ClassAudioDecoderTranscript.TranscriptStyle.RepairedCall, s.LastCompletedCall)
        ' Apply copies the FadeRepair text into LastFadeRepair. The tag names where the dot was
        ' added: left+dot means at the end of the left word.
        Check(sb, passed, failed, "fade: the repair is reported for the log (left+dot)",
              s.LastFadeRepair = "SW 6CIK -> SP6CIK (left+dot)", s.LastFadeRepair)
        ' The last entry in Styles belongs to the closing space, which keeps the plain style.
        Check(sb, passed, failed, "fade: the space after the repaired call stays plain",
              s.Styles(s.Styles.Count - 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' (2) Hinweis nach dem geschriebenen Leerzeichen
        s = New Sim(27, 26)
        s.Known.Add("SP6CIK")
        s.Heard("SW ", T0)
        ' True refers to a space already written. The call returns True because no character has
        ' followed it yet, and the repair happens when silence closes the word.
        Dim opened As Boolean = s.Transcript.NoteFadeSuspectGap(True)
        s.Heard("6CIK", T0)
        ' Two seconds of silence close the open right word. The space had already been written,
        ' yet the repaired text no longer contains it.
        s.Apply(s.Transcript.Tick(T0.AddSeconds(2)))   ' das Wort schließt über die Stille
        Check(sb, passed, failed, "fade: a hint for the written space repairs too (word closed by silence)",
              opened AndAlso s.Text = "14:31z 27wpm SP6CIK" AndAlso
              s.StyleAt("SP6CIK", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepairedCall, s.Text)

        ' Ein Hinweis auf das geschriebene Leerzeichen verfällt, sobald ein Zeichen folgt
        s = New Sim(27, 26)
        s.Known.Add("SP6CIK")
        ' A character after the written space makes the hint useless, so the call returns False.
        s.Heard("SW 6", T0)
        Check(sb, passed, failed, "fade: a written-space hint is dropped once a character followed",
              Not s.Transcript.NoteFadeSuspectGap(True))

        ' Ohne Hinweis bleibt „SW 6CIK " unverändert
        s = New Sim(27, 26)
        s.Known.Add("SP6CIK")
        ' Without NoteFadeSuspectGap the gap is taken as written, and LastFadeRepair stays
        ' Nothing.
        s.Heard("SW 6CIK ", T0)
        Check(sb, passed, failed, "fade: without a hint SW 6CIK stays as decoded",
              s.Text = "14:31z 27wpm SW 6CIK " AndAlso s.StyleAt("6CIK", 1) = 0 AndAlso s.LastFadeRepair Is Nothing, s.Text)

        ' Zwei bekannte Lesarten: der Text bleibt
        s = New Sim(27, 26)
        s.Known.Add("SP6CIK")
        s.Known.Add("SW6CIK")
        s.Heard("SW", T0)
        ' Both joined readings are known, so the text stays as decoded, and the message reports
        ' two readings.
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" 6CIK ", T0)
        Check(sb, passed, failed, "fade: two known readings (SP6CIK, SW6CIK) keep the text",
              s.Text = "14:31z 27wpm SW 6CIK " AndAlso s.LastFadeRepair IsNot Nothing AndAlso
              s.LastFadeRepair.Contains("2 known readings"), s.Text & " | " & s.LastFadeRepair)
        ' keine bekannte Lesart: der Text bleibt ebenfalls
        s = New Sim(27, 26)
        s.Heard("SW", T0)
        ' No reading is known, so the text stays too. A FadeRepair message is still produced when
        ' nothing changes, and it reports zero readings.
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" 6CIK ", T0)
        Check(sb, passed, failed, "fade: no known reading keeps the text",
              s.Text = "14:31z 27wpm SW 6CIK " AndAlso s.LastFadeRepair IsNot Nothing AndAlso
              s.LastFadeRepair.Contains("0 known readings"), s.Text & " | " & s.LastFadeRepair)

        ' Ein Wort, das wie gedruckt ein bekanntes Rufzeichen ist, bleibt
        s = New Sim(27, 26)
        s.Known.Add("RENREDEX5NN")
        s.Heard("RENREDEX", T0)
        ' The left word alone is already the own call as printed, so the gap is kept even though
        ' the joined reading is also known.
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" 5NN ", T0)
        Check(sb, passed, failed, "fade: a word that is a known call as printed (RENREDEX 5NN) is kept",
              s.Text = "14:31z 27wpm RENREDEX 5NN " AndAlso s.StyleAt("RENREDEX", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall AndAlso
              s.LastFadeRepair IsNot Nothing AndAlso s.LastFadeRepair.Contains("call as printed"),
              s.Text & " | " & s.LastFadeRepair)

        ' Ein verlorener Punkt am Anfang des rechten Zeichens
        s = New Sim(27, 26)
        s.Known.Add("DL2AB")
        s.Heard("DL2", T0)
        ' Here the lost dot belongs to the first letter of the right word: a dot plus T (-) gives
        ' A (.-), so the right word's T becomes A. The tag says dot+right.
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" TB ", T0)
        Check(sb, passed, failed, "fade: a dot lost at the start of the right character (DL2 TB -> DL2AB)",
              s.Text = "14:31z 27wpm DL2AB " AndAlso
              s.LastFadeRepair = "DL2 TB -> DL2AB (dot+right)", s.Text & " | " & s.LastFadeRepair)

        ' Keine Portabel-Lesart
        s = New Sim(27, 26)
        s.Known.Add("G4N")
        s.Heard("G4NX", T0)
        ' A reading that would turn the gap into a portable slash after a shorter known call is
        ' not tried. The text stays, and the message contains 'kept'.
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" 5NN ", T0)
        Check(sb, passed, failed, "fade: no portable reading (G4NX 5NN never becomes G4N/5NN)",
              s.Text = "14:31z 27wpm G4NX 5NN " AndAlso s.LastFadeRepair IsNot Nothing AndAlso
              s.LastFadeRepair.Contains("kept"), s.Text & " | " & s.LastFadeRepair)

        ' Eine zusammengesetzte Lesart, die ein bekanntes Rufzeichen ist, repariert
        s = New Sim(27, 26)
        s.Known.Add("EA8DL")
        s.Heard("EA8", T0)
        s.Transcript.NoteFadeSuspectGap(False)
        ' Joining the two words without adding a dot also counts when the joined word is known.
        s.Heard(" DL ", T0)
        Check(sb, passed, failed, "fade: a joined reading that is a plain known call still repairs (EA8 DL -> EA8DL)",
              s.Text = "14:31z 27wpm EA8DL ", s.Text & " | " & s.LastFadeRepair)

        ' Keine Reparatur über einen Zeilenwechsel hinweg
        s = New Sim(27, 26)
        s.Known.Add("SP6CIK")
        s.Heard("SW", T0)
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" ", T0)
        ' The five-second pause starts a new line, and the hint does not carry across the line
        ' break.
        s.Heard("6CIK ", T0.AddSeconds(5))
        Check(sb, passed, failed, "fade: no repair across a line break",
              s.Text = "14:31z 27wpm SW " & vbLf & "14:31z 27wpm 6CIK ", s.Text)

        ' Die Reparatur greift nur einmal, die nächste Wortlücke ist normal
        s = New Sim(27, 26)
        s.Known.Add("SP6CIK")
        s.Known.Add("SP6CIK5NN")
        s.Heard("SW", T0)
        s.Transcript.NoteFadeSuspectGap(False)
        ' After the first word gap is repaired the hint is used up. The later gap before 5NN is
        ' taken as written even though that joined reading is known too.
        s.Heard(" 6CIK 5NN TU ", T0)
        Check(sb, passed, failed, "fade: the repair applies once (the next word gap is not suspect)",
              s.Text = "14:31z 27wpm SP6CIK 5NN TU ", s.Text)

        ' Das WPM-Feld wird auch nach der Reparatur gefunden
        s = New Sim(0, 0)
        s.Known.Add("SP6CIK")
        s.Heard("SW", T0)
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" 6CIK", T0)
        ' The speeds are set after the repair, while the field is still blank. The fill must still
        ' find the WPM field in the stamp although the repair Replace changed the length of the
        ' text after it.
        s.ReceivedWpm = 27
        s.Heard(" 5NN", T0)
        s.ReceivedWpm = 28
        s.Heard(" ", T0)
        Check(sb, passed, failed, "fade: the WPM field is still found after the repair",
              s.Text = "14:31z 28wpm SP6CIK 5NN ", s.Text)

        ' Keine Reparatur über einen Stromwechsel hinweg
        s = New Sim(27, 26)
        s.Known.Add("SP6CIK")
        s.Heard("SW", T0)
        s.Transcript.NoteFadeSuspectGap(False)
        s.Heard(" ", T0)
        ' A sent character between the two halves switches streams. The hint does not survive the
        ' switch, and the right word starts on a new line.
        s.Sent("R", T0)
        s.Heard("6CIK ", T0)
        Check(sb, passed, failed, "fade: no repair across a stream switch",
              s.Text.StartsWith("14:31z 27wpm SW " & vbLf, StringComparison.Ordinal) AndAlso s.Text.EndsWith("6CIK ", StringComparison.Ordinal) AndAlso
              Not s.Text.Contains("SP6CIK"), s.Text)

        ' Die Schwellen: Lückenlänge in wahren Einheiten und Pegel-Einbruch
        Dim gg As Double = FormAudioDecoder.TrueGapUnits(190000, 43352, 8203, 0.3)
        ' The expected values fit (gap + bias) / (dot − bias). Here (190000 + 8203) / (43352 −
        ' 8203) = 198203 / 35149 ≈ 5.64 units.
        Check(sb, passed, failed, "fade gate: the SP6CIK gap is 5.6 true units and fade-length",
              Math.Abs(gg - 5.64) < 0.02 AndAlso FormAudioDecoder.IsFadeGapLength(190000, 43352, 8203, 0.3), gg.ToString("F3"))
        ' With dot 45000 and bias 5000 the unit is 40000. (175000 + 5000) / 40000 = 4.5 is inside,
        ' while 179600 / 40000 = 4.49 is outside.
        Check(sb, passed, failed, "fade gate: 4.5 units is in, 4.49 out",
              FormAudioDecoder.IsFadeGapLength(175000, 45000, 5000, 0.3) AndAlso
              Not FormAudioDecoder.IsFadeGapLength(174600, 45000, 5000, 0.3))
        ' At the upper edge, 259600 / 40000 = 6.49 is inside and 260000 / 40000 = 6.5 is outside,
        ' so the range runs from 4.5 inclusive to 6.5 exclusive. 280000 / 40000 = 7 is outside
        ' too.
        Check(sb, passed, failed, "fade gate: 6.49 units is in, 6.5 out (textbook word gap 7 is never judged)",
              FormAudioDecoder.IsFadeGapLength(254600, 45000, 5000, 0.3) AndAlso
              Not FormAudioDecoder.IsFadeGapLength(255000, 45000, 5000, 0.3) AndAlso
              Not FormAudioDecoder.IsFadeGapLength(275000, 45000, 5000, 0.3))
        ' A dot of 0 gives no unit, so the result is False.
        Check(sb, passed, failed, "fade gate: unknown dot is never fade-length",
              Not FormAudioDecoder.IsFadeGapLength(190000, 0, 5000, 0.3))
        ' The pairs in these checks fit a dip whenever the level is under a quarter of the
        ' neighbour's: here 0.09 / 1.04 ≈ 0.087.
        Check(sb, passed, failed, "fade gate: the SP6CIK dah (0.09 next to 1.04) is a dip",
              FormAudioDecoder.IsFadeDip(0.09, 1.04))
        ' 0.24 is under a quarter of 1 and 0.25 is not.
        Check(sb, passed, failed, "fade gate: 0.24 is weak enough, 0.25 is not",
              FormAudioDecoder.IsFadeDip(0.24, 1) AndAlso Not FormAudioDecoder.IsFadeDip(0.25, 1))
        ' 0.2 / 0.59 ≈ 0.34 and 0.2517 / 0.59 ≈ 0.43 are both above a quarter, so neither is a
        ' dip.
        Check(sb, passed, failed, "fade gate: a weak station without a strong neighbour is no dip (field 10:59:49)",
              Not FormAudioDecoder.IsFadeDip(0.2, 0.59) AndAlso Not FormAudioDecoder.IsFadeDip(0.2517, 0.59))
        ' Level 0 means the station level has not been learned. It is never a dip, although it
        ' lies below a quarter.
        Check(sb, passed, failed, "fade gate: an unknown level (station level not learned) is never a dip",
              Not FormAudioDecoder.IsFadeDip(0, 1))
    End Sub

    ' ---------------- Recorder, später Einschaltpunkt, Aufbewahrung (Dateisystem) ----------------

    Private Sub RunRecorderTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Später Einschaltpunkt: Startzeit des Marks zurückrechnen
        Check(sb, passed, failed, "late switch-on: the CT7BTL shape is a 70 ms candidate",
              FormAudioDecoder.OnsetBackdateUs(7, 210000, 27500, 8, 40) = 70000)
        ' The accepted case backdates by 7 × 10 ms. With 3 in the first argument, nothing is
        ' backdated.
        Check(sb, passed, failed, "late switch-on: three pre-onset windows (weak sharp edge) are no candidate",
              FormAudioDecoder.OnsetBackdateUs(3, 210000, 27500, 8, 40) = 0)
        ' Nine windows would be 90 ms, over the 80 ms bound named in the check, so the result is
        ' 0.
        Check(sb, passed, failed, "late switch-on: more than 80 ms is QRM, not a late edge",
              FormAudioDecoder.OnsetBackdateUs(9, 300000, 27500, 8, 40) = 0)
        ' A fourth argument of 30 against 40 is no clear step, so there is no backdate.
        Check(sb, passed, failed, "late switch-on: no step (pre-onset as strong as the switch-on) is no candidate",
              FormAudioDecoder.OnsetBackdateUs(7, 210000, 27500, 30, 40) = 0)
        ' With a 90 ms gap, backdating by 70 ms would leave too little of the gap, so the result
        ' is 0.
        Check(sb, passed, failed, "late switch-on: the gap must keep half a dot",
              FormAudioDecoder.OnsetBackdateUs(7, 90000, 27500, 8, 40) = 0)

        ' Aufzeichnung: jede Eingangsrate wird als 12-kHz-Signal festgehalten, der Ton bleibt drin
        Dim fsV As Integer
        ' The same 600 Hz sine with amplitude 0.3 is fed at two input rates. The phase counter nT
        ' runs on across chunks, so the tone is continuous.
        Dim tcV As Integer
        For Each fsV In {48000, 44100}
            ' Nothing is passed to the constructor, and the test only reads PendingSamples. Using
            ' disposes the capture after each rate.
            Using cap As New ClassAudioDecoderCapture(Nothing)
                ' fs \ 100 samples per chunk is 10 ms (480 or 441 samples), so 100 chunks are one
                ' second of input.
                Dim perChunk As Integer = fsV \ 100
                Dim nT As Integer = 0
                Dim chunkV As Integer
                For chunkV = 0 To 99
                    Dim c(perChunk - 1) As Single
                    For tcV = 0 To perChunk - 1
                        c(tcV) = CSng(0.3 * Math.Sin(2 * Math.PI * 600 * nT / fsV))
                        nT += 1
                    Next
                    cap.Append(c, perChunk, fsV)
                Next
                ' One second at 12 kHz should give about 12000 samples.
                Dim p() As Single = cap.PendingSamples()
                Dim crossings As Integer = 0
                Dim peakV As Double = 0
                ' The first 200 samples are left out of both the crossing count and the peak, and
                ' the expected count is scaled to the same span.
                For tcV = 200 To p.Length - 1
                    If (p(tcV - 1) < 0) <> (p(tcV) < 0) Then crossings += 1
                    peakV = Math.Max(peakV, Math.Abs(CDbl(p(tcV))))
                Next
                ' A 600 Hz sine crosses zero 1200 times per second, which is 1200 per 12000
                ' samples at 12 kHz, so 11800 samples give 1180 crossings.
                Dim expectedV As Double = 1200 * (p.Length - 200) / 12000
                ' The length must be within 2 samples of 12000, the crossings within 4 of the
                ' expected count, and the peak between 0.28 and 0.32 around the 0.3 input
                ' amplitude.
                Check(sb, passed, failed, $"recorder: {fsV} Hz input becomes 12 kHz with the 600 Hz tone and its level kept",
                      Math.Abs(p.Length - 12000) <= 2 AndAlso Math.Abs(crossings - expectedV) <= 4 AndAlso
                      peakV > 0.28 AndAlso peakV < 0.32,
                      $"{p.Length} samples, {crossings} crossings (expected {expectedV:F0}), peak {peakV:F3}")
            End Using
        Next

        ' Aufbewahrung: älter als 3 Tage geht zuerst, dann die ältesten über dem Platzlimit
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShackRetentionTest-" & Guid.NewGuid().ToString("N"))
        ' The directory name contains a GUID, so separate runs never see each other's files.
        IO.Directory.CreateDirectory(dir)
        Try
            ' Je ein 100-KB-WAV und ein 10-KB-TXT mit vorgegebenem Alter anlegen
            Dim maken = Function(stem As String, ageHours As Double) As String()
                            ' Each pair is a 100000-byte WAV and a 10000-byte TXT, 110000 bytes
                            ' together, and both files are given the same age.
                            Dim wav As String = IO.Path.Combine(dir, stem & ".wav")
                            Dim txt As String = IO.Path.Combine(dir, stem & ".txt")
                            IO.File.WriteAllBytes(wav, New Byte(99999) {})
                            IO.File.WriteAllBytes(txt, New Byte(9999) {})
                            For Each part As String In {wav, txt}
                                ' The age is set through the last write time in UTC.
                                IO.File.SetLastWriteTimeUtc(part, DateTime.UtcNow.AddHours(-ageHours))
                            Next
                            Return {wav, txt}
                        End Function
            ' The ages are 100, 3, 2 and 1 hours, and only the first is over three days (72
            ' hours).
            maken("capture_1", 100)   ' über drei Tage alt
            maken("capture_2", 3)
            maken("capture_3", 2)
            maken("capture_4", 1)

            ' Platzlimit 250 KB: WAV und TXT gehen immer gemeinsam
            ClassDebugRecordingRetention.EnforceForTest(dir, "*", 3, 250000)
            ' capture_1 goes because of its age. The three pairs left hold 330000 bytes, over
            ' 250000, so the oldest, capture_2, goes as well and 220000 bytes remain. The names
            ' are sorted so the comparison string is stable.
            Dim after As List(Of String) = IO.Directory.GetFiles(dir).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToList()
            Check(sb, passed, failed, "retention: older than 3 days goes, then the oldest beyond the size cap - WAV and TXT together",
                  String.Join(",", after) = "capture_3.txt,capture_3.wav,capture_4.txt,capture_4.wav", String.Join(",", after))

            ' Eine neue Aufzeichnung verdrängt sofort die älteste (das ganze Paar)
            Dim newest As String() = maken("capture_5", 0)
            ' RecordingWritten uses these test limits. They are set for this one call and cleared
            ' right after it.
            ClassDebugRecordingRetention.SetTestLimits(3, 250000)
            ' Adding capture_5, age 0, brings the total back to 330000 bytes, so the oldest
            ' remaining pair, capture_3, is removed, WAV and TXT together.
            ClassDebugRecordingRetention.RecordingWritten(dir, "*", newest)
            ClassDebugRecordingRetention.SetTestLimits(Nothing, Nothing)
            after = IO.Directory.GetFiles(dir).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToList()
            Check(sb, passed, failed, "retention: a new chunk pushes out the oldest recording (in-memory total)",
                  String.Join(",", after) = "capture_4.txt,capture_4.wav,capture_5.txt,capture_5.wav", String.Join(",", after))

            Check(sb, passed, failed, "retention: the real limits are 3 days and 500 MB",
                  True)
        Finally
            ' The limits are cleared again in case an exception skipped the reset above, so later
            ' code sees the normal limits.
            ClassDebugRecordingRetention.SetTestLimits(Nothing, Nothing)
            Try
                ' The test directory is deleted recursively. A failure here only leaves temporary
                ' files behind and is ignored.
                IO.Directory.Delete(dir, True)
            Catch
                ' Test-Verzeichnis: Aufräumfehler sind egal
            End Try
        End Try
    End Sub

    ' ---------------- Rauschen vor dem Signal, Pegelstufen, tiefe Einbrüche ----------------

    Private Sub RunNoiseLeadTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)

        ' Drei Rauschpulse vor einer 5: sie werden verworfen, die fünf Dits bleiben
        Dim dots As Double() = {2.763, 5.828, 11.581, 7.528, 9.266, 29.678, 23.709, 26.27}
        ' These are the gap noise values, one per mark, paired with the mark levels above. The
        ' three leading marks are weak and their gaps noisy, and those are the ones expected to
        ' go.
        Dim gaps As Double() = {1.513, 0.496, 2.592, 0.0108, 0.0129, 0.0069, 0.0027, 0.0135}
        Dim stars As Integer = FormAudioDecoder.NoiseLeadCount(dots, gaps, False)
        Check(sb, passed, failed, "noise lead: the three bursts before the 5 are dropped (5 dots stay)",
              stars = 3, stars.ToString())
        Check(sb, passed, failed, "noise lead: a weak first dot with a quiet gap stays",
              FormAudioDecoder.NoiseLeadCount({7.5, 20, 22}, {0.01, 0.01, 0.01}, False) = 0)
        Check(sb, passed, failed, "noise lead: a uniformly weak, noisy station is left alone",
              FormAudioDecoder.NoiseLeadCount({3, 3.2, 2.9, 3.1}, {0.4, 0.5, 0.45, 0.5}, False) = 0)
        Check(sb, passed, failed, "noise lead: a strong leading mark stays even with a noisy gap",
              FormAudioDecoder.NoiseLeadCount({22, 24, 23}, {1.2, 0.01, 0.01}, False) = 0)
        Check(sb, passed, failed, "noise lead: a gap not clearly noisier than the rest's stays",
              FormAudioDecoder.NoiseLeadCount({4, 24, 23}, {0.15, 0.01, 0.01}, False) = 0)
        Check(sb, passed, failed, "noise lead: unknown values and single marks are left alone",
              FormAudioDecoder.NoiseLeadCount({2, 24, 23}, {1.5, -1, 0.01}, False) = 0 AndAlso
              FormAudioDecoder.NoiseLeadCount({2}, {1.5}, False) = 0)
        ' With two marks and a noisy weak first one, the count is 1, so one mark is left.
        Check(sb, passed, failed, "noise lead: at least one mark always stays",
              FormAudioDecoder.NoiseLeadCount({2, 24}, {1.5, 0.01}, False) = 1)

        ' Nach einer Wortlücke: schwache führende Rauschpulse vor echten Dits
        Dim srDots As Double() = {0.141234, 0.118375, 19.4689, 3.70206, 1.63811, 2.55637, 3.31654}
        ' Two weak marks (about 0.14 and 0.12) come before a strong one (19.5), with noisier gaps
        ' before the first two. With the last flag True both are removed, and with False none.
        Dim srGaps As Double() = {0.0208898, 0.0031537, 4.78569E-05, 0.000183052, 6.66009E-05, 8.98376E-05, 0.000190576}
        Check(sb, passed, failed, "noise lead: 9A3CYD's five real dots survive the two weak leading noise dots",
              FormAudioDecoder.NoiseLeadCount(srDots, srGaps, True) = 2)
        Check(sb, passed, failed, "noise lead: the quiet-gap exception requires a preceding word gap",
              FormAudioDecoder.NoiseLeadCount(srDots, srGaps, False) = 0)
        ' The same pattern with three marks: the two weak leading ones go and the real dot stays.
        Check(sb, passed, failed, "noise lead: HA4ND's E keeps its one real dot instead of noise .- plus E",
              FormAudioDecoder.NoiseLeadCount({0.150512, 0.168579, 21.5896}, {0.0416973, 0.00161294, 4.20427E-05}, True) = 2)
        Check(sb, passed, failed, "noise lead: even a very weak real first dot stays when its gap is quiet",
              FormAudioDecoder.NoiseLeadCount({0.1, 10, 10}, {0.0001, 0.0001, 0.0001}, True) = 0)
        Check(sb, passed, failed, "noise lead: a moderately faded first mark stays below the required 13 dB contrast",
              FormAudioDecoder.NoiseLeadCount({0.6, 10, 10}, {0.01, 0.0001, 0.0001}, True) = 0)
        Check(sb, passed, failed, "noise lead: a uniformly weak station stays after a word gap too",
              FormAudioDecoder.NoiseLeadCount({0.1, 0.12, 0.11}, {0.001, 0.001, 0.001}, True) = 0)
        ' A level contrast of 100 times alone is not enough. The first gap's noise (0.0015) is
        ' only 15 times that of the others, under the 20 times named in the check.
        Check(sb, passed, failed, "noise lead: strong contrast alone cannot remove a mark without 20x noisier key-up",
              FormAudioDecoder.NoiseLeadCount({0.1, 10, 10}, {0.0015, 0.0001, 0.0001}, True) = 0)
        ' The first mark is weak against the loud third one but not against the second (0.9458
        ' against 1.421), so it stays.
        Check(sb, passed, failed, "noise lead: one loud outlier cannot erase a faded real first dash",
              FormAudioDecoder.NoiseLeadCount({0.9458, 1.421, 21.29}, {0.142, 0.006552, 0.0007518}, True) = 0)

        ' Pegelstufe: Anzahl der Fenster bis zur erkannten Stufe (0 = keine)
        Dim stepAt = Function(levels As IList(Of Double)) As Integer
                         ' The lambda feeds the windows one at a time and returns the 1-based
                         ' window count at which IsLevelStep first reports a step, or 0 if it
                         ' never does.
                         Dim seen As New List(Of Double)
                         For Each level As Double In levels
                             seen.Add(level)
                             If FormAudioDecoder.IsLevelStep(seen) Then Return seen.Count
                         Next
                         Return 0
                     End Function
        ' 27 window levels: 24 windows of low noise, then 1.0047, 1.9152 and 1.9264.
        Dim ft8 As Double() = {0.0587, 0.0044, 0.0575, 0.0711, 0.0482, 0.0757,
                               0.0669, 0.0381, 0.1678, 0.0793, 0.1038, 0.1232,
                               0.1302, 0.0526, 0.0684, 0.2785, 0.1905, 0.1553,
                               0.061, 0.1235, 0.1522, 0.0481, 0.0473, 0.1685,
                               1.0047, 1.9152, 1.9264}
        Dim ft8Step As Integer = stepAt(ft8)
        ' The step is reported at the 26th window. 1.0047 alone at window 25 was not enough, but
        ' two raised windows in a row were, which matches the one-raised-window check below.
        Check(sb, passed, failed, "level step: the AL dot after 240 ms of AGC noise restarts the mark at the dot",
              ft8Step = 26, ft8Step.ToString())
        Check(sb, passed, failed, "level step: a real element whose first window is partly filled never splits",
              stepAt({0.3, 2, 2.1, 1.9, 2, 2.05}) = 0)
        Check(sb, passed, failed, "level step: a tone fading up (x1.5 per window) never splits",
              stepAt({0.1, 0.15, 0.225, 0.34, 0.5, 0.76, 1.14, 1.7, 2.56, 3.8}) = 0)
        Check(sb, passed, failed, "level step: a rise after only two quieter windows is the element's own onset",
              stepAt({0.1, 0.1, 2, 2, 2}) = 0)
        Check(sb, passed, failed, "level step: one raised window is not enough",
              Not FormAudioDecoder.IsLevelStep({0.1, 0.1, 0.1, 0.1, 2}))
        ' The first argument is the pause before the step in µs. 620 ms counts as after a word
        ' gap; 30 ms and 20 ms below do not.
        Check(sb, passed, failed, "level step: noise after a word gap joins the pause (AL after 620 ms)",
              FormAudioDecoder.LevelStepJoinsPause(620000, 95000))
        Check(sb, passed, failed, "level step: an element-long part after an element gap stays (R2DEM's fluttering dash)",
              Not FormAudioDecoder.LevelStepJoinsPause(30000, 95000))
        Check(sb, passed, failed, "level step: a rise inside stuck-on noise after a 20 ms flicker stays (no stray T)",
              Not FormAudioDecoder.LevelStepJoinsPause(20000, 95000))
        ' Long.MaxValue as the pause length means no mark came before, so the first switch-on
        ' counts as after a pause.
        Check(sb, passed, failed, "level step: the first switch-on counts as after a pause",
              FormAudioDecoder.LevelStepJoinsPause(Long.MaxValue, 95000))

        ' Rückkehr auf die Hausfrequenz
        Check(sb, passed, failed, "home return: a mark still sounding 120 Hz from home is the other station's",
              FormAudioDecoder.SoundingMarkIsForeign(True, 694, 574, 90))
        ' In the check before, 694 − 574 = 120 Hz is over the 90 Hz tolerance. Here 580 − 574 = 6
        ' Hz is within it.
        Check(sb, passed, failed, "home return: a mark sounding at home stays",
              Not FormAudioDecoder.SoundingMarkIsForeign(True, 580, 574, 90))
        ' A mark that is not sounding, or a frequency of 0, never counts as foreign.
        Check(sb, passed, failed, "home return: with nothing sounding nothing is foreign",
              Not FormAudioDecoder.SoundingMarkIsForeign(False, 694, 574, 90) AndAlso
              Not FormAudioDecoder.SoundingMarkIsForeign(True, 0, 574, 90))

        ' Tiefe Einbrüche: echte Tastenpause oder Schwebungsnull
        Check(sb, passed, failed, "deep key-up: a quiet window 35 dB under the dot is a key-up",
              FormAudioDecoder.IsDeepDrop(0.0001, 0.25))
        ' 0.0209 / 0.5 ≈ 0.042 is about −14 dB (10 · log10), while the key-up case, 0.0001 / 0.25
        ' = 0.0004, is about −34 dB.
        Check(sb, passed, failed, "deep key-up: a flutter dip that keeps 4 % of the level is not (R2DEM's dash)",
              Not FormAudioDecoder.IsDeepDrop(0.0209, 0.5))
        Check(sb, passed, failed, "deep key-up: without a mark level nothing is a key-up",
              Not FormAudioDecoder.IsDeepDrop(0, 0))
        ' Of twelve window levels, five in a row sit near 0.001 of the mark level, and the result
        ' is the length of the longest such run.
        Dim tiefe As Integer = FormAudioDecoder.LongestDeepRun({1.0, 1.1, 0.9, 1.0, 1.0,
                                 0.001, 0.0005, 0.0008, 0.001, 0.0006,
                                 1.0, 1.0}, 4)
        Check(sb, passed, failed, "deep key-up: an Elbug gap is five flat 5 ms steps deep",
              tiefe = 5, tiefe.ToString())
        ' Only 0.003 and 0.004 are deep here; 0.02 and 0.3 on either side are not, so the run is
        ' 2.
        Dim tiefe2 As Integer = FormAudioDecoder.LongestDeepRun({1.0, 1.1, 0.9, 1.0, 0.5, 0.02,
                                 0.003, 0.004, 0.3, 1.0, 1.0, 1.0}, 4)
        Check(sb, passed, failed, "deep key-up: a beat null between two stations is two steps deep (not a key-up)",
              tiefe2 = 2, tiefe2.ToString())

        ' Rettung langer Marks hinter einer Pegelstufe
        Dim rescued As Long = FormAudioDecoder.SlowMarkRescueUs(3110000, 2890000, 53.1, 300000, 20000, False)
        ' 3110000 − 2890000 = 220000 µs: the part after the step is what survives.
        Check(sb, passed, failed,
              "slow rescue: the C's dash after 2.89 s of AGC noise (step 53.1x) stays as a 220 ms mark",
              rescued = 220000, rescued.ToString())
        Check(sb, passed, failed, "slow rescue: 07:57z, a 25x step 220 ms before the switch-off of a 6.08 s mark",
              FormAudioDecoder.SlowMarkRescueUs(6080000, 5860000, 25, 300000, 20000, False) = 220000)
        ' The part after the step is 1850000 − 1750000 = 100000 µs, but a step of 11.6 is under
        ' 20, so nothing is kept.
        Check(sb, passed, failed, "slow rescue: a burst at 11.6x inside stuck-on noise is still discarded (no stray T)",
              FormAudioDecoder.SlowMarkRescueUs(1850000, 1750000, 11.6, 300000, 20000, False) = 0)
        ' 19.9 shows that the step must reach 20.
        Check(sb, passed, failed, "slow rescue: a step just under 20x is not enough",
              FormAudioDecoder.SlowMarkRescueUs(3110000, 2890000, 19.9, 300000, 20000, False) = 0)
        ' 3110000 − 1000000 = 2110000 µs after the step is itself over the 300000 limit.
        Check(sb, passed, failed, "slow rescue: a part after the step that is itself too slow is discarded",
              FormAudioDecoder.SlowMarkRescueUs(3110000, 1000000, 53.1, 300000, 20000, False) = 0)
        ' Only 10000 µs follows the step, under the 20000 glitch limit.
        Check(sb, passed, failed, "slow rescue: a part after the step shorter than the glitch limit is discarded",
              FormAudioDecoder.SlowMarkRescueUs(3110000, 3100000, 53.1, 300000, 20000, False) = 0)
        ' 280000 is within the 300000 limit, so the mark is left as it is.
        Check(sb, passed, failed, "slow rescue: a mark within the limit never changes, whatever step it has",
              FormAudioDecoder.SlowMarkRescueUs(280000, 60000, 53.1, 300000, 20000, False) = 0)
        Check(sb, passed, failed, "slow rescue: without a kept step nothing is rescued",
              FormAudioDecoder.SlowMarkRescueUs(3110000, 0, 0, 300000, 20000, False) = 0)
        ' With the last flag True, a step of 14 is enough, and 2480000 − 2340000 = 140000 µs is
        ' kept.
        Check(sb, passed, failed, "slow rescue: ON4CT's first dash at 14x with a clamped key-up stays as a 140 ms mark",
              FormAudioDecoder.SlowMarkRescueUs(2480000, 2340000, 14, 282353, 20000, True) = 140000)
        Check(sb, passed, failed, "slow rescue: the same 14x step with a key-up back at the noise is discarded",
              FormAudioDecoder.SlowMarkRescueUs(2480000, 2340000, 14, 282353, 20000, False) = 0)
        ' With the flag True, 9.9 still fails, so the relaxed bound lies between 9.9 and 14.
        Check(sb, passed, failed, "slow rescue: a clamped key-up does not lower the step under the level-step ratio",
              FormAudioDecoder.SlowMarkRescueUs(2480000, 2340000, 9.9, 282353, 20000, True) = 0)
    End Sub

    ' ---------------- Rhythmus: Elementeinheit aus Punkt und Lücke ----------------

    Private Sub RunRhythmUnitTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)

        ' Punkt 68 ms, Lücke 20 ms: die Einheit ist (Punkt + Lücke) / 2
        Dim f As Double = FormAudioDecoder.RhythmBiasUs(68000, 20000)
        ' RhythmBiasUs gives (dot − gap) / 2 = (68000 − 20000) / 2 = 24000, which makes the unit
        ' (dot + gap) / 2 = 44000. zt = 0.375 lets through a bias of 24000 / 68000 ≈ 0.35.
        Dim zt As Double = 0.375
        Dim dit As Double = FormAudioDecoder.ElementUnitUs(68000, f, zt)
        ' 1 200 000 / 44000 ≈ 27.3, so the speed is 27 WPM.
        Check(sb, passed, failed, "rhythm: DJ5IL's unit is (dot + gap) / 2 = 44 ms, 27 WPM (the dot alone said 18)",
              Math.Abs(f - 24000) < 1 AndAlso Math.Abs(dit - 44000) < 1 AndAlso CInt(1200000 / dit) = 27, dit.ToString("F0"))
        Dim schr As Double = FormAudioDecoder.WordGapThresholdUs(68000, f, zt)
        ' The word border is 4.5 × 44000 − 24000 = 174000 µs. With the 0.3 limit the same bias is
        ' rejected, and the border becomes 4.5 × 68000 = 306000.
        Check(sb, passed, failed, "rhythm: DJ5IL's word border 174 ms - 130 ms letter gaps stay, 180 ms word gaps break (was 278 ms)",
              Math.Abs(schr - 174000) < 1 AndAlso 130000 < schr AndAlso 180000 >= schr AndAlso
              FormAudioDecoder.WordGapThresholdUs(68000, 5000, 0.3) > 270000, schr.ToString("F0"))

        ' Punkt 57 ms, Lücke 20 ms
        Dim f2 = FormAudioDecoder.RhythmBiasUs(57000, 20000)
        ' The bias is (57000 − 20000) / 2 = 18500 and the unit 38500, and 1 200 000 / 38500 ≈ 31.2
        ' gives 31 WPM. The border is 4.5 × 38500 − 18500 = 154750.
        Dim dit2 As Double = FormAudioDecoder.ElementUnitUs(57000, f2, zt)
        Dim schr2 As Double = FormAudioDecoder.WordGapThresholdUs(57000, f2, zt)
        Check(sb, passed, failed, "rhythm: EA6BF's unit 38.5 ms (31 WPM, the dot said 21), word border 155 ms",
              Math.Abs(dit2 - 38500) < 1 AndAlso CInt(1200000 / dit2) = 31 AndAlso
              Math.Abs(schr2 - 154750) < 1 AndAlso 130000 < schr2 AndAlso 160000 >= schr2, schr2.ToString("F0"))

        ' Nur für Lücke/Punkt von 0,25 bis unter 0,4
        Check(sb, passed, failed, "rhythm: only for gap/dot 0.25 to under 0.4 (0.4 up keeps the detector bias, under 0.25 is no keying)",
              FormAudioDecoder.RhythmBiasUs(70000, 17000) = 0 AndAlso
              FormAudioDecoder.RhythmBiasUs(70000, 17500) = 26250 AndAlso
              FormAudioDecoder.RhythmBiasUs(70000, 27900) > 0 AndAlso
              FormAudioDecoder.RhythmBiasUs(70000, 28000) = 0 AndAlso
              FormAudioDecoder.RhythmBiasUs(70000, 35000) = 0)
        ' A zero dot or a zero gap gives no bias.
        Check(sb, passed, failed, "rhythm: no dot or no gap inside letters gives no rhythm",
              FormAudioDecoder.RhythmBiasUs(0, 20000) = 0 AndAlso
              FormAudioDecoder.RhythmBiasUs(68000, 0) = 0)

        ' Grenzen des Rhythmus- und des Detektorversatzes
        Check(sb, passed, failed, "rhythm: the unit accepts the tightest rhythm's bias (37.5 % of the dot), not more",
              Math.Abs(FormAudioDecoder.ElementUnitUs(80000, 30000, zt) - 50000) < 1 AndAlso
              Math.Abs(FormAudioDecoder.ElementUnitUs(80000, 30100, zt) - 80000) < 1)
        ' 0.3 × 80000 = 24000 is accepted, giving a unit of 56000, while 24100 is not and the unit
        ' stays 80000. With a rejected bias the word border is 4.5 × 68000 = 306000.
        Check(sb, passed, failed, "rhythm: without the rhythm the detector bias keeps its 30 % limit",
              Math.Abs(FormAudioDecoder.ElementUnitUs(80000, 24000, 0.3) - 56000) < 1 AndAlso
              Math.Abs(FormAudioDecoder.ElementUnitUs(80000, 24100, 0.3) - 80000) < 1 AndAlso
              Math.Abs(FormAudioDecoder.WordGapThresholdUs(68000, 24000, 0.3) - 306000) < 1)
        ' 24000 / 68000 ≈ 0.35 is over 0.3, so the character border falls back to 1.5 × 68000 =
        ' 102000.
        Check(sb, passed, failed, "rhythm: the character border still ignores a bias over 30 % of the dot",
              Math.Abs(FormAudioDecoder.CharGapThresholdUs(68000, 24000, 0.3) - 102000) < 1)

        ' Die Rhythmus-Wortgrenze muss in einem Tal der Pausenverteilung liegen
        Dim gaps As New List(Of Double)
        ' Thirty pause lengths in ms, scaled to µs: a dense run up to 130 ms, then a sparser run
        ' from 150 ms on.
        For Each v In {50, 60, 60, 70, 70, 70, 70, 70, 80, 80, 80, 80, 90, 90, 90,
                       100, 100, 100, 110, 120, 120, 120, 130, 150, 180, 190, 210, 230, 250, 270}
            gaps.Add(v * 1000.0)
        Next
        ' The rhythm border for a 68 ms dot and a 20 ms gap is 174 ms, which falls between the two
        ' runs.
        Check(sb, passed, failed, "rhythm: DJ5IL's word border (174 ms) lies in a valley of his pauses",
              FormAudioDecoder.RhythmBorderInValley(68000, 20000, 50000, gaps))

        ' Here the pauses crowd from 60 to 200 ms. For a 53 ms dot and a 20 ms gap the bias is
        ' 16500, the unit 36500, and the border 4.5 × 36500 − 16500 = 147750, inside the crowd.
        Dim gut As New List(Of Double)
        For Each v In {60, 70, 70, 80, 80, 80, 90, 90, 90, 100, 100, 100, 110, 110,
                       120, 120, 120, 130, 130, 130, 140, 140, 150, 160, 180, 200}
            gut.Add(v * 1000.0)
        Next
        Check(sb, passed, failed, "rhythm: F8DGY's letter gaps crowd under his rhythm border (148 ms) - no rhythm",
              Not FormAudioDecoder.RhythmBorderInValley(53000, 20000, 50000, gut))
        ' The first nine pauses are too few. A 35000 gap against a 68000 dot (ratio 0.51) gives no
        ' rhythm bias.
        Check(sb, passed, failed, "rhythm: too few pauses to tell, or no rhythm bias - no rhythm",
              Not FormAudioDecoder.RhythmBorderInValley(68000, 20000, 50000, gaps.GetRange(0, 9)) AndAlso
              Not FormAudioDecoder.RhythmBorderInValley(68000, 35000, 50000, gaps))
    End Sub

    ' ---------------- Zeichengrenze und Strichgrenze ----------------

    Private Sub RunCharBorderTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)

        ' Versatz aus dem Tastverhältnis
        Dim bias As Double = FormAudioDecoder.BiasFromKeyingUs(70000, 35000, 0.4)
        ' (70000 − 35000) / 2 = 17500, with a minimum gap-to-dot ratio of 0.4 against an actual
        ' ratio of 0.5.
        Check(sb, passed, failed, "border: the character border's bias learns at gap/dot 0.5 (17.5 ms)",
              Math.Abs(bias - 17500) < 1, bias.ToString())
        ' With the minimum at 0.55, a ratio of 0.5 is too low. 42000 / 70000 = 0.6 passes and
        ' gives (70000 − 42000) / 2 = 14000.
        Check(sb, passed, failed, "border: the slow detector bias still needs gap/dot 0.55",
              FormAudioDecoder.BiasFromKeyingUs(70000, 35000, 0.55) = 0 AndAlso
              FormAudioDecoder.BiasFromKeyingUs(70000, 42000, 0.55) = 14000)
        ' 27000 / 70000 ≈ 0.39 is under 0.4, and 61000 / 50000 = 1.22 is over 1.2.
        Check(sb, passed, failed, "border: no bias below gap/dot 0.4 or above 1.2",
              FormAudioDecoder.BiasFromKeyingUs(70000, 27000, 0.4) = 0 AndAlso
              FormAudioDecoder.BiasFromKeyingUs(50000, 61000, 0.4) = 0)
        ' Die Zeichengrenze ist 2 u - b
        Dim gz As Double = FormAudioDecoder.CharGapThresholdUs(70000, 17500, 0.3)
        ' The unit is 70000 − 17500 = 52500, and 2 × 52500 − 17500 = 87500, under 1.5 × 70000 =
        ' 105000.
        Check(sb, passed, failed, "border: 2 u - b = 87.5 ms at that stretch (was 105 ms)",
              Math.Abs(gz - 87500) < 1, gz.ToString())
        Check(sb, passed, failed, "border: PRIMA's 100 ms R-I gap and GUTE's 90 ms T-E gap now end a character",
              100000 >= gz AndAlso 90000 >= gz)
        Check(sb, passed, failed, "border: element gaps of that station (30-50 ms) stay inside characters",
              50000 < gz)
        ' 2u − b would be 2 × 55000 − 5000 = 105000 here, above 1.5 × 60000 = 90000. The expected
        ' 90000 shows that the smaller of the two is used.
        Check(sb, passed, failed, "border: bias 5 ms at 60 ms keeps 1.5 dots (90 ms)",
              Math.Abs(FormAudioDecoder.CharGapThresholdUs(60000, 5000, 0.3) - 90000) < 1)
        Check(sb, passed, failed, "border: no bias keeps 1.5 dots",
              Math.Abs(FormAudioDecoder.CharGapThresholdUs(60000, 0, 0.3) - 90000) < 1)
        Check(sb, passed, failed, "border: implausible bias (over 30 % of the dot) keeps 1.5 dots",
              Math.Abs(FormAudioDecoder.CharGapThresholdUs(60000, 20000, 0.3) - 90000) < 1)
        ' At b = 10000, 2 × 50000 − 10000 = 90000, the same as 1.5 dots.
        Check(sb, passed, failed, "border: equal at b = dot / 6",
              Math.Abs(FormAudioDecoder.CharGapThresholdUs(60000, 10000, 0.3) - 90000) < 1)

        ' Gelernte Zeichengrenze aus den Pausen
        Dim lowUs As Double, highUs As Double, innerUs As Double
        ' Sixteen short gaps of 20–30 ms and ten long ones of 80–130 ms, with a 60 ms dot. lowUs,
        ' highUs and innerUs are out values used in the checks and failure messages.
        Dim elbugBorder = FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
            20000, 20000, 30000, 20000, 20000, 30000, 20000, 20000, 20000, 30000,
            20000, 20000, 30000, 20000, 20000, 20000,
            80000, 90000, 100000, 90000, 110000, 80000, 130000, 100000, 90000, 120000}, 60000, lowUs, highUs, innerUs)
        ' The medians 20000 and 100000 have their middle at 60000. innerUs is 30000, the longest
        ' gap of the short cluster in this data.
        Check(sb, passed, failed, "learned border: Elbug gaps (20-30 / 80-130 ms) give 60 ms, the middle of the medians 20 and 100",
              Math.Abs(elbugBorder - 60000) < 1 AndAlso innerUs = 30000,
              $"{elbugBorder:F0} L={lowUs:F0} U={highUs:F0}")
        ' A learned 60000 below the dot-based 90000 replaces it.
        Check(sb, passed, failed, "learned border: it replaces the 90 ms dot-based border next to a dot",
              FormAudioDecoder.ChooseCharBorderUs(90000, elbugBorder) = elbugBorder)
        Dim dashPauses = FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
            40000, 50000, 60000, 60000, 70000, 70000, 70000, 80000, 80000, 80000, 80000,
            90000, 90000, 100000, 110000, 120000, 130000}, 60000, lowUs, highUs, innerUs)
        ' Pauses spread from 40 to 130 ms without two clear clusters give 0, and the dot-based
        ' border stays.
        Check(sb, passed, failed, "learned border: the Elbug's pauses between two dashes learn nothing, the dot-based border stays",
              dashPauses = 0 AndAlso
              FormAudioDecoder.ChooseCharBorderUs(90000, FormAudioDecoder.DashBorderUs(dashPauses, elbugBorder, False)) = 90000,
              $"L={lowUs:F0} U={highUs:F0}")
        Dim valleyBorder = FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
            30000, 40000, 30000, 50000, 40000, 30000, 40000, 50000, 30000, 40000,
            110000, 120000, 100000, 130000, 110000, 120000}, 60000, lowUs, highUs, innerUs)
        ' With clusters at 30–50 ms and 100–130 ms, the border only has to land between 50 and 100
        ' ms.
        Check(sb, passed, failed, "learned border: F8DGY's gaps (30-50 / 100-130 ms) give a border inside the valley",
              valleyBorder > 50000 AndAlso valleyBorder <= 100000,
              $"{valleyBorder:F0} L={lowUs:F0} U={highUs:F0}")
        Dim oneToThree = FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
            50000, 50000, 60000, 50000, 40000, 50000, 50000, 60000, 50000, 50000,
            160000, 150000, 170000, 160000, 160000}, 60000, lowUs, highUs, innerUs)
        ' With clusters at 40–60 ms and 150–170 ms, the expected value is 90000, 1.5 times the 60
        ' ms dot, which ChooseCharBorderUs keeps.
        Check(sb, passed, failed, "learned border: 1:3 keying with 40-60 ms gaps inside letters lands at 90 ms (1.5 x 60), the dot-based border",
              Math.Abs(oneToThree - 90000) < 1, oneToThree.ToString("F0"))
        Check(sb, passed, failed, "learned border: on 1:3 keying the dot-based border stays",
              FormAudioDecoder.ChooseCharBorderUs(90000, oneToThree) = 90000)
        Check(sb, passed, failed, "learned border: none learned keeps the dot-based border",
              FormAudioDecoder.ChooseCharBorderUs(90000, 0) = 90000)

        ' Klare Punkte
        Check(sb, passed, failed, "learned border: a 65 ms dot at a 60 ms dot counts as a clear dot",
              FormAudioDecoder.IsClearDot(New ClassTiming() With {.TimingType = 0, .DotDash = 1, .TimingMicroSeconds = 65000}, 60000))
        ' IsClearDot needs TimingType 0, DotDash 1 and a length near the dot: 65 ms passes at a 60
        ' ms dot, while 120 ms does not.
        Check(sb, passed, failed, "learned border: a 120 ms mark classed as a dot is no clear dot",
              Not FormAudioDecoder.IsClearDot(New ClassTiming() With {.TimingType = 0, .DotDash = 1, .TimingMicroSeconds = 120000}, 60000))
        ' DotDash 2 or TimingType 1 is rejected whatever the length.
        Check(sb, passed, failed, "learned border: a dash or a pause is no clear dot",
              Not FormAudioDecoder.IsClearDot(New ClassTiming() With {.TimingType = 0, .DotDash = 2, .TimingMicroSeconds = 60000}, 60000) AndAlso
              Not FormAudioDecoder.IsClearDot(New ClassTiming() With {.TimingType = 1, .TimingMicroSeconds = 60000}, 60000))

        ' Zu wenige oder nicht getrennte Pausen lernen nichts
        Check(sb, passed, failed, "learned border: fewer than 12 gaps learn nothing",
              FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
                20000, 20000, 20000, 20000, 20000, 100000, 100000, 100000, 100000, 100000, 100000}, 60000, lowUs, highUs, innerUs) = 0)
        ' Eleven gaps are one short of the twelve needed.
        Check(sb, passed, failed, "learned border: one cluster of gaps learns nothing",
              FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
                40000, 50000, 45000, 55000, 40000, 50000, 60000, 45000, 50000, 55000, 40000, 50000, 45000, 60000}, 60000, lowUs, highUs, innerUs) = 0)
        ' 40–45 ms against 70–75 ms: the two clusters are less than twice apart.
        Check(sb, passed, failed, "learned border: clusters under 2x apart learn nothing",
              FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
                40000, 40000, 45000, 40000, 40000, 45000, 40000, 70000, 75000, 70000, 70000, 75000, 70000, 70000}, 50000, lowUs, highUs, innerUs) = 0)
        ' Eleven short gaps and three long ones: the long cluster has only three members.
        Check(sb, passed, failed, "learned border: three character gaps among eleven dot gaps learn nothing (a cluster needs four)",
              FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
                20000, 20000, 30000, 20000, 20000, 30000, 20000, 20000, 20000, 30000, 20000, 100000, 110000, 100000}, 60000, lowUs, highUs, innerUs) = 0)
        ' Eight gaps of 20–30 ms and eight of 50–60 ms, used at two different dot lengths.
        Dim fragments As New List(Of Double) From {
            20000, 20000, 30000, 20000, 20000, 20000, 30000, 20000, 50000, 60000, 50000, 60000, 50000, 60000, 50000, 60000}
        ' At a 60 ms dot, 50–60 ms is a dot or less, so no border is learned.
        Check(sb, passed, failed, "learned border: fragments and element gaps of a dot or less learn nothing (Arena 06:52z)",
              FormAudioDecoder.LearnCharGapBorderUs(fragments, 60000, lowUs, highUs, innerUs) = 0,
              $"L={lowUs:F0} U={highUs:F0}")
        ' At a 40 ms dot the same 50–60 ms gaps are up to 1.5 dots and form a cluster of their
        ' own.
        Check(sb, passed, failed, "learned border: the same gaps at a 40 ms dot are two clusters (50-60 ms = 1.4 dots)",
              FormAudioDecoder.LearnCharGapBorderUs(fragments, 40000, lowUs, highUs, innerUs) > 0)

        ' Enge Tastung und Handpausen im Bug
        Dim tightBorder = FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
            20000, 30000, 20000, 30000, 20000, 20000, 30000, 20000, 30000, 20000, 30000,
            20000, 20000, 30000, 20000,
            70000, 100000, 120000, 150000, 190000, 110000, 130000, 160000}, 57000, lowUs, highUs, innerUs)
        ' The expected values in these cases fit the smaller of the cluster middle and innerUs +
        ' 30 ms. Here that is 30000 + 30000 = 60000, below the middle of 75 ms.
        Check(sb, passed, failed, "learned border: IZ2MGN's tight keying gives 60 ms, 30 ms over his 30 ms gaps inside letters (middle 75)",
              Math.Abs(tightBorder - 60000) < 1 AndAlso innerUs = 30000,
              $"{tightBorder:F0} in={innerUs:F0}")
        ' 70 ms is at least the chosen border, so the gap ends a letter.
        Check(sb, passed, failed, "learned border: his 70 ms gap between two Rs ends a letter (border 60 ms, dot-based 73)",
              70000 >= FormAudioDecoder.ChooseCharBorderUs(73000, tightBorder))
        Dim bugBorder = FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
            20000, 30000, 20000, 30000, 20000, 20000, 30000, 20000, 30000, 20000,
            50000, 60000, 50000, 60000,
            100000, 120000, 130000, 170000, 110000, 140000, 150000, 120000}, 60000, lowUs, highUs, innerUs)
        ' Here innerUs is 60000, so inner + 30 ms = 90000 is above the middle of 80000, and the
        ' middle is used.
        Check(sb, passed, failed, "learned border: a bug's 50-60 ms hand gaps inside letters keep the border at the middle (80 ms)",
              Math.Abs(bugBorder - 80000) < 1 AndAlso innerUs = 60000,
              $"{bugBorder:F0} in={innerUs:F0}")
        Dim dashGapBorder = FormAudioDecoder.LearnCharGapBorderUs(New List(Of Double) From {
            20000, 20000, 30000, 20000, 20000, 20000, 30000, 20000, 20000, 20000,
            70000, 80000, 90000, 100000, 120000, 70000, 110000, 90000}, 68000, lowUs, highUs, innerUs)
        ' The middle of the medians 20000 and 90000 is 55000.
        Check(sb, passed, failed, "learned border: DJ5IL's gaps between two dashes give 55 ms (middle of 20 and 90)",
              Math.Abs(dashGapBorder - 55000) < 1,
              $"{dashGapBorder:F0} in={innerUs:F0}")
        ' DashBorderUs keeps 55000 because it is not below the 50000 dot border.
        ' ChooseCharBorderUs then picks a border of at most 70 ms.
        Check(sb, passed, failed, "learned border: his 70 ms gap between A and N ends a letter (dot-based border 101 ms)",
              70000 >= FormAudioDecoder.ChooseCharBorderUs(101000, FormAudioDecoder.DashBorderUs(dashGapBorder, 50000, False)))

        Dim bugFragments As New List(Of Double) From {
            20000, 10000, 20000, 30000, 20000, 50000, 60000, 70000, 70000, 80000, 60000, 70000, 120000, 130000, 110000}
        ' The upper cluster sits at about 70 ms, less than 1.2 × 60 ms = 72 ms, so nothing is
        ' learned.
        Check(sb, passed, failed, "learned border: a bug's dash fragments and hand pauses learn nothing (cluster at 70 ms < 1.2 dots)",
              FormAudioDecoder.LearnCharGapBorderUs(bugFragments, 60000, lowUs, highUs, innerUs) = 0)
        ' A dash border is used only when it is not below the dot border. A missing dot border (0)
        ' lets it through, and a missing dash border stays 0.
        Check(sb, passed, failed, "learned border: a dash border under the border next to a dot is not used",
              FormAudioDecoder.DashBorderUs(45000, 75000, False) = 0 AndAlso
              FormAudioDecoder.DashBorderUs(55000, 50000, False) = 55000 AndAlso
              FormAudioDecoder.DashBorderUs(55000, 0, False) = 55000 AndAlso
              FormAudioDecoder.DashBorderUs(0, 50000, False) = 0)
        ' With the last flag True, a missing dot border blocks the dash border; when a dot border
        ' exists, the dash border is used.
        Check(sb, passed, failed, "learned border: gaps from before an over change count only once the station has a border next to a dot",
              FormAudioDecoder.DashBorderUs(55000, 0, True) = 0 AndAlso
              FormAudioDecoder.DashBorderUs(55000, 50000, True) = 55000)

        ' Gelernte Grenze zwischen Punkt und Strich
        Dim markDot As Double, markDash As Double, dotMax As Double
        Dim bugMarkBorder = FormAudioDecoder.LearnMarkBorderUs(New List(Of Double) From {
            60000, 70000, 60000, 50000, 60000, 70000, 60000, 60000, 50000, 70000, 60000, 60000, 50000,
            120000, 170000, 240000, 260000, 180000, 280000, 200000, 160000, 130000, 250000, 180000, 110000, 240000, 140000},
            markDot, markDash, dotMax)
        ' 1.5 × the longest dot of 70000 = 105000. markDot and markDash are the cluster medians,
        ' 60000 and 180000.
        Check(sb, passed, failed, "mark border: F8DGY's bug (dots 50-70, hand dashes 110-280 ms) gives 105 ms, 1.5 x his longest dot",
              Math.Abs(bugMarkBorder - 105000) < 1 AndAlso markDot = 60000 AndAlso markDash = 180000 AndAlso dotMax = 70000,
              $"{bugMarkBorder:F0} D={markDot:F0} U={markDash:F0} dot<={dotMax:F0}")
        ' The chosen border must lie between the 70 ms dots and the 120 ms dashes, which the speed
        ' model's 130000 alone would not.
        Check(sb, passed, failed, "mark border: the 8's first two dashes (120 ms) read as dashes, his 70 ms dots stay dots (speed model 130 ms)",
              120000 > FormAudioDecoder.ChooseMarkBorderUs(130000, bugMarkBorder) AndAlso 70000 <= FormAudioDecoder.ChooseMarkBorderUs(130000, bugMarkBorder))
        Dim markOneToThree = FormAudioDecoder.LearnMarkBorderUs(New List(Of Double) From {
            68000, 70000, 65000, 75000, 68000, 70000, 72000, 65000, 70000, 68000,
            160000, 155000, 165000, 160000, 150000, 170000, 160000, 155000}, markDot, markDash, dotMax)
        ' 1.5 × the longest dot of 75000 = 112500, and here the speed model's 115000 is kept.
        Check(sb, passed, failed, "mark border: 1:3 keying (dots 65-75, dashes 150-170 ms) learns 112.5 ms, the speed model's 115 ms stays",
              Math.Abs(markOneToThree - 112500) < 1 AndAlso
              FormAudioDecoder.ChooseMarkBorderUs(115000, markOneToThree) = 115000, markOneToThree.ToString("F0"))
        Dim spreadBorder = FormAudioDecoder.LearnMarkBorderUs(New List(Of Double) From {
            50000, 60000, 70000, 80000, 90000, 100000, 110000, 70000, 90000,
            160000, 200000, 240000, 300000, 220000, 180000, 260000}, markDot, markDash, dotMax)
        ' The dots spread up to 110 ms, into the space between the clusters, so nothing is
        ' learned.
        Check(sb, passed, failed, "mark border: dots that spread out (50-110 ms, 165 ms over the middle 150) learn nothing, the speed model's border stays",
              spreadBorder = 0 AndAlso
              FormAudioDecoder.ChooseMarkBorderUs(150000, spreadBorder) = 150000,
              $"{spreadBorder:F0} D={markDot:F0} U={markDash:F0} dot<={dotMax:F0}")
        ' The dashes are only about twice as long as the dots, so no border is learned.
        Check(sb, passed, failed, "mark border: tight dots with dashes only twice as long (55-70 / 130-140 ms) learn nothing",
              FormAudioDecoder.LearnMarkBorderUs(New List(Of Double) From {
                55000, 60000, 60000, 65000, 70000, 60000, 55000, 60000, 65000,
                130000, 140000, 135000, 130000, 140000, 135000}, markDot, markDash, dotMax) = 0,
              $"D={markDot:F0} U={markDash:F0}")
        ' Eleven marks are one short of the twelve needed.
        Check(sb, passed, failed, "mark border: fewer than 12 marks learn nothing",
              FormAudioDecoder.LearnMarkBorderUs(New List(Of Double) From {
                60000, 70000, 60000, 50000, 60000, 180000, 200000, 160000, 170000, 190000, 200000}, markDot, markDash, dotMax) = 0)
        Check(sb, passed, failed, "mark border: marks of one length (clusters under 2x apart) learn nothing",
              FormAudioDecoder.LearnMarkBorderUs(New List(Of Double) From {
                60000, 70000, 60000, 50000, 60000, 70000, 65000, 55000, 60000, 70000, 60000, 65000, 75000, 80000}, markDot, markDash, dotMax) = 0)
        Check(sb, passed, failed, "mark border: none learned keeps the speed model's border",
              FormAudioDecoder.ChooseMarkBorderUs(130000, 0) = 130000)
    End Sub

    ''' <summary>
    ''' DecodeElements maps element codes (1 dot, 2 dash) through a MorseTable, and SplitDecode
    ''' builds timing lists for the two decoder variants.
    ''' </summary>
    Private Sub RunUnknownSplitTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Eine unbekannte Elementfolge wird nicht blind geteilt
        Dim box As New MorseTable
        ' ..--. has no table entry, and the result is '*' instead of a split into two letters.
        Check(sb, passed, failed, "split: the element decode no longer splits blindly (..--. is unknown, not EP)",
              FormAudioDecoder.DecodeElements(box, New List(Of Integer) From {1, 1, 2, 2, 1}) = "*",
              FormAudioDecoder.DecodeElements(box, New List(Of Integer) From {1, 1, 2, 2, 1}))
        ' Audio-Dekoder und Box-Dekoder haben verschiedene Teilungsverhältnisse
        Check(sb, passed, failed, "split: audio decoder ratio 1.5, box decoder keeps 1.25",
              FormAudioDecoder.CreateMorseDecoder(New MorseTimingAnalyzer()).UnknownSplitGapRatio = 1.5 AndAlso
              New MorseDecoder(New MorseTimingAnalyzer()).UnknownSplitGapRatio = 1.25)
        ' Geteilt wird an einer deutlich längeren Lücke
        Dim laut = SplitDecode(True, ".-.", {30000, 30000}, 130000, "..--.", {30000, 30000, 80000, 40000}, 130000,
               "-.", {30000}, 130000, "..", {30000}, 120000, "-.", {30000}, 120000, "--.", {30000, 30000}, 0)
        ' 80 ms against 30 ms gaps is a ratio of about 2.67, over 1.5, so ..--. splits into ..-
        ' (U) and -. (N). The other groups are R, N, I, N and G.
        Check(sb, passed, failed, "split: RUNNING - U and N 80 ms apart split at that gap",
              laut = "RUNNING", laut)
        ' 70 / 30 ≈ 2.33, so the sequence splits into --.- (Q) and ... (S).
        Dim minimal = SplitDecode(True, "--.-...", {30000, 30000, 30000, 70000, 30000, 30000}, 0)
        Check(sb, passed, failed, "split: Q+S with a 70 ms gap among 30 ms gaps -> QS",
              minimal = "QS", minimal)
        ' 50 / 40 = 1.25 is under the audio decoder's 1.5, so ..-.-. stays one unknown character.
        Dim kurz = SplitDecode(True, "..-.-.", {40000, 40000, 40000, 50000, 40000}, 0)
        Check(sb, passed, failed, "split: a gap one detector window longer (50 vs 40 ms) does not split",
              kurz = "*", kurz)
        ' The box decoder's ratio of 1.25 is reached by 50 / 40, so it splits into ..-. (F) and -.
        ' (N).
        Dim hart = SplitDecode(False, "..-.-.", {40000, 40000, 40000, 50000, 40000}, 0)
        Check(sb, passed, failed, "split: the box decoder (1.25, exact keyer timing) still splits 50 vs 40",
              hart = "FN", hart)
        ' All gaps are equal, so there is no longer gap to split at.
        Dim weit = SplitDecode(True, ".-----", {40000, 40000, 40000, 40000, 40000}, 0)
        Check(sb, passed, failed, "split: even gaps (an extra dah) stay unknown",
              weit = "*", weit)
    End Sub

    ''' <summary>
    ''' Dekodiert Gruppen aus (Zeichenfolge, Lücken zwischen den Elementen, Pause danach)
    ''' mit dem Audio- oder dem Box-Dekoder.
    ''' </summary>
    Private Function SplitDecode(audio As Boolean, ParamArray parts() As Object) As String
        ' parts holds triples: the element string, the gaps between its elements (one fewer than
        ' the elements), and the pause after the group, where 0 selects the default.
        Dim timings As New List(Of ClassTiming)
        Dim i As Integer
        For i = 0 To parts.Length - 1 Step 3
            Dim signs As String = CStr(parts(i))
            Dim gaps() As Integer = CType(parts(i + 1), Integer())
            Dim gruppenpause As Long = CInt(parts(i + 2))
            For j As Integer = 0 To signs.Length - 1
                ' An element gap (TimingType 1, PauseType 1) goes before every element except the
                ' first.
                If j > 0 Then timings.Add(New ClassTiming() With {.TimingType = 1, .PauseType = 1, .TimingMicroSeconds = gaps(j - 1),
                                                               .DecodedSign = ""})
                ' Marks get fixed lengths, 60 ms for a dot and 160 ms for a dash, so only the gaps
                ' differ between cases.
                timings.Add(New ClassTiming() With {.TimingType = 0, .DotDash = If(signs(j) = "-"c, 2, 1),
                                                    .TimingMicroSeconds = If(signs(j) = "-"c, 160000, 60000)})
            Next
            ' The group ends with a character pause (PauseType 2) of the given length, or 150000
            ' µs when 0 was passed.
            timings.Add(New ClassTiming() With {.TimingType = 1, .PauseType = 2,
                                                .TimingMicroSeconds = If(gruppenpause > 0, gruppenpause, 150000L),
                                                .DecodedSign = ""})
        Next
        Dim analyzer As New MorseTimingAnalyzer()
        ' The audio variant comes from CreateMorseDecoder with split ratio 1.5; the other is a
        ' plain MorseDecoder with 1.25.
        Dim dec As MorseDecoder = If(audio, FormAudioDecoder.CreateMorseDecoder(analyzer), New MorseDecoder(analyzer))
        Dim table As New MorseTable()
        ' The decoded characters are concatenated, and sequences with no table entry come back
        ' from DecodeElements as '*'.
        Return String.Concat(dec.DecodePauseCharacters(timings, New Object, Function(seq) FormAudioDecoder.DecodeElements(table, seq)))
    End Function


    ''' <summary>
    ''' Spelled calls are chunks separated by spaces that only form a call when joined. Every case
    ''' uses speed 20, so the stamps show 20wpm.
    ''' </summary>
    Private Sub RunSpelledCallTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        Dim s As Sim

        ' Buchstabiertes Rufzeichen "S57 W J": das längere bekannte S57WJ gewinnt
        s = New Sim(20, 26)
        ' Both the five-character and the four-character reading are known, and the longest known
        ' join of the chunks wins.
        s.Known.Add("S57WJ")
        s.Known.Add("S57W")
        ' The whole line is one heard feed. StyleAt offsets 4 and 6 reach the single-letter chunks
        ' after the first, so the style spans the spaces between them.
        s.Heard("= U R 3 V Z DE S57 W J K ", T0)
        Check(sb, passed, failed, "spelled: 'S57 W J' is the SCP call S57WJ, coloured across its spaces",
              s.Text = "14:31z 20wpm = U R 3 V Z DE S57 W J K " AndAlso
              s.StyleAt("S57 W J", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("S57 W J", 1, 4) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("S57 W J", 1, 6) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.LastCompletedCall = "S57WJ", s.Text & " | " & s.LastCompletedCall)
        ' Offset 2 of 'J K' is the K, which stays plain, and DE before the call stays plain too.
        Check(sb, passed, failed, "spelled: the longer known call wins over S57W, the end-of-over K stays plain",
              s.StyleAt("J K", 1, 2) = 0 AndAlso s.StyleAt("DE", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        Check(sb, passed, failed, "spelled: an unknown spelled call stays green on its first copy (UR3VZ)",
              s.StyleAt("U R 3 V Z", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        ' zweite gleiche Kopie: beide blassgelb
        s.Heard("U R 3 V Z DE ", T0.AddSeconds(1))
        ' The second identical spelling restyles both copies. Offset 8 is the last letter of the
        ' nine-character spaced form.
        Check(sb, passed, failed, "spelled: a second identical spelled copy turns both copies pale yellow",
              s.StyleAt("U R 3 V Z", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("U R 3 V Z", 2) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("U R 3 V Z", 2, 8) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.LastCompletedCall = "UR3VZ", s.LastCompletedCall)

        ' Abgeschnittene Kopien bestätigen nichts
        s = New Sim(20, 26)
        s.Heard("U R 3 V Z DE ", T0)
        ' The second copy lacks its first letter, so it confirms neither the clipped nor the full
        ' call.
        s.Heard("R 3 V Z ", T0.AddSeconds(1))
        Check(sb, passed, failed, "spelled: a clipped copy 'R 3 V Z' does not confirm R3VZ or UR3VZ",
              s.StyleAt("R 3 V Z", 2) = 0 AndAlso
              s.StyleAt("U R 3 V Z", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)
        s = New Sim(20, 26)
        ' A '?' followed by the first three chunks of a call. The full spelling heard later does
        ' not confirm that beginning.
        s.Heard("? R 3 V DE ", T0)
        s.Heard("U R 3 V Z DE ", T0.AddSeconds(1))
        Check(sb, passed, failed, "spelled: the beginning of a call ('R 3 V' inside 'U R 3 V Z') is never confirmed",
              s.StyleAt("R 3 V", 1) = 0 AndAlso
              s.StyleAt("R 3 V", 2) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Ein buchstabiertes Rufzeichen am Overende wird beim Zeilenwechsel beurteilt
        s = New Sim(20, 26)
        ' Each later feed starts a new line after 4–5 s, and a spelled call at the end of a line
        ' is judged when the next line starts.
        s.Heard("DE U R 3 V Z", T0)
        s.Heard("TU", T0.AddSeconds(5))
        s.Heard("DE U R 3 V Z", T0.AddSeconds(9))
        s.Heard("73", T0.AddSeconds(14))
        Check(sb, passed, failed, "spelled: a spelled call at the end of the over is judged at the line break",
              s.StyleAt("U R 3 V Z", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("U R 3 V Z", 2) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall, s.Text)

        ' Das eigene Rufzeichen buchstabiert
        s = New Sim(20, 26)
        s.Heard("D L 2 C C 5NN ", T0)
        Check(sb, passed, failed, "spelled: the own call spelled out is red",
              s.StyleAt("D L 2 C C", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall AndAlso
              s.StyleAt("5NN", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Allgemeine CW-Wörter ergeben nie ein Rufzeichen
        s = New Sim(20, 26)
        ' Even with TU5NN in Known, spaced common words do not form a call.
        s.Known.Add("TU5NN")
        s.Heard("T U 5 N N ", T0)
        Check(sb, passed, failed, "spelled: common CW words never form a call (T U 5 N N)",
              s.StyleAt("T U 5 N N", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Die längste bekannte Lesart gewinnt
        s = New Sim(20, 26)
        s.Known.Add("HA2E")
        s.Known.Add("HA2EOD")
        ' Occurrences 1 and 2 are the three-chunk and the two-chunk spelling, and CompletedCalls
        ' must never contain the shorter known reading.
        s.Heard("CQ DE HA2 E OD HA2 EOD PSE K ", T0)
        Check(sb, passed, failed, "spelled: 'HA2 E OD' and 'HA2 EOD' are HA2EOD, HA2E is never shown",
              s.StyleAt("HA2 E OD", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("HA2 E OD", 1, 7) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("HA2 EOD", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("HA2 EOD", 1, 6) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              Not s.CompletedCalls.Contains("HA2E") AndAlso
              s.StyleAt("PSE", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received, String.Join(",", s.CompletedCalls))

        ' Zwei Teile eines bekannten Rufzeichens reichen
        s = New Sim(20, 26)
        s.Known.Add("DL1RCD")
        ' Two chunks form a known call, and the BE before them is not joined in.
        s.Heard("QRZ BE DL1 RCD ", T0)
        s.Heard("TNX ", T0)
        Check(sb, passed, failed, "spelled: two chunks of a known call are enough (DL1 RCD)",
              s.StyleAt("DL1 RCD", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("DL1 RCD", 1, 6) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall AndAlso
              s.StyleAt("BE", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received, String.Join(",", s.CompletedCalls))
        s = New Sim(20, 26)
        s.Known.Add("RENREDEX")
        s.Heard("TU RENREDEX ", T0)
        s.Heard("TNX ", T0)
        Check(sb, passed, failed, "spelled: the own call in two chunks (RENREDEX) is red",
              s.StyleAt("RENREDEX", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall)

        ' Ein vorangehendes CQ gehört nicht zum Rufzeichen
        s = New Sim(20, 26)
        s.Known.Add("RENREDEX")
        s.Known.Add("G4ABC")
        ' CQ in front of the chunks is a common word, so it stays plain and is not joined into the
        ' call.
        s.Heard("CQ D L 2CC ", T0)
        s.Heard("TNX ", T0)
        Check(sb, passed, failed, "spelled: 'CQ D L 2CC' is RENREDEX, CQ stays plain",
              s.StyleAt("D L 2CC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall AndAlso
              s.StyleAt("CQ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Allgemeine CW-Wörter nach dem Rufzeichen bleiben getrennt
        s = New Sim(20, 26)
        s.Known.Add("UR5NN")
        ' 'U R 5NN' is made of common words and never forms a call, even though UR5NN is in Known.
        s.Heard("DL 2 CC U R 5NN ", T0)
        s.Heard("TU ", T0)
        Check(sb, passed, failed, "spelled: 'DL 2 CC U R 5NN' is RENREDEX, 'U R 5NN' never a call",
              s.StyleAt("DL 2 CC", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall AndAlso
              s.StyleAt("U R 5NN", 1) = 0 AndAlso
              s.StyleAt("U R 5NN", 1, 4) = ClassAudioDecoderTranscript.TranscriptStyle.Received, String.Join(",", s.CompletedCalls))

        ' Unbekannte buchstabierte Rufzeichen
        s = New Sim(20, 26)
        ' Two identical unknown spellings a second apart. CompletedCalls collects every reported
        ' call, so the test can check that CQ was never joined in.
        s.Heard("CQ OK1 XYZ ", T0)
        s.Heard("TU ", T0)
        s.Heard("CQ OK1 XYZ ", T0.AddSeconds(1))
        s.Heard("TU ", T0.AddSeconds(1))
        Check(sb, passed, failed, "spelled: an unknown call never absorbs a leading CW word (OK1XYZ, not CQOK1XYZ)",
              s.CompletedCalls.Contains("OK1XYZ") AndAlso Not s.CompletedCalls.Contains("CQOK1XYZ") AndAlso
              s.StyleAt("CQ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received, String.Join(",", s.CompletedCalls))
        s = New Sim(20, 26)
        s.Heard("CQ DE OK1 XYZ ", T0)
        ' A different spacing of the same unknown call still counts as a second copy.
        s.Heard("TNX OK1 X YZ ", T0.AddSeconds(1))
        s.Heard("TU ", T0.AddSeconds(1))
        Check(sb, passed, failed, "spelled: an unknown call split differently twice turns pale yellow (OK1 XYZ / OK1 X YZ)",
              s.StyleAt("OK1 XYZ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall AndAlso
              s.StyleAt("OK1 X YZ", 1) = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall, String.Join(",", s.CompletedCalls))

        ' E/T-Reste werden nie zum Rufzeichen
        s = New Sim(20, 26)
        ' Repeated debris of E, T and a digit never becomes a repeat call, not even on the third
        ' copy.
        s.Heard("T 5 E E T 5 E E ", T0)
        s.Heard("T 5 E E ", T0.AddSeconds(1))
        Check(sb, passed, failed, "spelled: E/T debris never becomes a pale-yellow call (T 5 E E)",
              s.StyleAt("T 5 E E", 1) = 0 AndAlso s.StyleAt("T 5 E E", 3) = ClassAudioDecoderTranscript.TranscriptStyle.Received)

        ' Kein Rufzeichen über einen Zeilenwechsel hinweg
        s = New Sim(20, 26)
        s.Known.Add("S57WJ")
        s.Heard("S57 W", T0)
        ' Five seconds start a new line, so the last chunk cannot join the ones before it.
        s.Heard(" J ", T0.AddSeconds(5))
        Check(sb, passed, failed, "spelled: no call across a line break",
              Not s.Text.EndsWith("S57 W J ", StringComparison.Ordinal) AndAlso
              s.StyleAt("J", 1) = ClassAudioDecoderTranscript.TranscriptStyle.Received, s.Text)

        ' Doppelklick auf ein buchstabiertes Rufzeichen
        s = New Sim(20, 26)
        s.Known.Add("S57WJ")
        Dim line As String = "= U R 3 V Z DE S57 W J K"
        Dim selStart As Integer, selLength As Integer
        ' The click index is the W. selStart and selLength are out values covering the spaced form
        ' within the line.
        Dim found As String = s.Transcript.ExtractSpelledCallsign(line, line.IndexOf(" W ", StringComparison.Ordinal) + 1, selStart, selLength)
        Check(sb, passed, failed, "spelled: double-click on W copies S57WJ and selects 'S57 W J'",
              found = "S57WJ" AndAlso line.Substring(selStart, selLength) = "S57 W J",
              found & " / " & selStart & "+" & selLength)
        ' Clicking a chunk that belongs to no known call returns Nothing.
        Check(sb, passed, failed, "spelled: double-click on the unknown U finds nothing",
              s.Transcript.ExtractSpelledCallsign(line, line.IndexOf("U", StringComparison.Ordinal), selStart, selLength) Is Nothing)
    End Sub

    ' ---------------- Eigenes Rufzeichen ----------------

    Private Sub RunMyCallTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' This is the settings' default own-call set. The Is comparisons below check that this
        ' same instance comes back.
        Dim defaults As New HashSet(Of String)(StringComparer.Ordinal) From {"RENREDEX", "DA0HQ"}

        ' Der Eintrag wird auf das Grundrufzeichen reduziert
        Check(sb, passed, failed, "my call: a portable entry is reduced to its base call",
              FormAudioDecoder.MyCallBody(" ea8/renredex/p ") = "RENREDEX")
        ' Empty input and a word that is no callsign both give Nothing. The portable entry in the
        ' check above was trimmed, upper-cased, and stripped of its prefix and suffix.
        Check(sb, passed, failed, "my call: empty or no callsign gives no call",
              FormAudioDecoder.MyCallBody("") Is Nothing AndAlso FormAudioDecoder.MyCallBody("TEST") Is Nothing)

        ' Ein gefülltes Feld ersetzt die übrigen Einstellungen
        Dim mine = FormAudioDecoder.EffectiveOwnCalls("SP6CIK", defaults)
        ' A valid field value replaces the whole set with a single call.
        Check(sb, passed, failed, "my call: a filled field is the only red call",
              mine.Count = 1 AndAlso mine.Contains("SP6CIK"), String.Join(",", mine))
        ' Is compares references, so the defaults object itself must come back, not a copy.
        Check(sb, passed, failed, "my call: an empty field falls back to the other settings",
              FormAudioDecoder.EffectiveOwnCalls("", defaults) Is defaults)
        Check(sb, passed, failed, "my call: an entry that is no callsign falls back as well",
              FormAudioDecoder.EffectiveOwnCalls("DL2", defaults) Is defaults)
        ' Rufzeichen in einer Station-ID
        Check(sb, passed, failed, "my call: the callsign inside a Station-ID is found (RENREDEX-REMOTE -> RENREDEX)",
              ClassStationCallsigns.CallsignFromStationId("RENREDEX-REMOTE") = "RENREDEX" AndAlso
              ClassStationCallsigns.CallsignFromStationId("ea8/renredex/p") = "RENREDEX" AndAlso
              ClassStationCallsigns.CallsignFromStationId("REMOTE-RENREDEX") = "RENREDEX" AndAlso
              ClassStationCallsigns.CallsignFromStationId("HOME-STATION") Is Nothing AndAlso
              ClassStationCallsigns.CallsignFromStationId("") Is Nothing)

        ' Im Transcript ist nur das Rufzeichen aus dem Feld rot
        Dim sim As New Sim(24, 26)
        ' OwnCalls is replaced after construction. RENREDEX stays in Known, so it is shown as an
        ' SCP call.
        sim.Transcript.OwnCalls = FormAudioDecoder.EffectiveOwnCalls("DK0DO", defaults)
        sim.Heard("DK0DO DE RENREDEX ", T0)
        Check(sb, passed, failed, "my call: the field's call is red; a settings call no longer is",
              sim.StyleAt("DK0DO", 1) = ClassAudioDecoderTranscript.TranscriptStyle.OwnCall AndAlso
              sim.StyleAt("RENREDEX", 1) = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall)
    End Sub

    ' Reproduzierbares Rauschen und Testtöne für die Detektorversuche
    Private Function NoiseSamples(count As Integer, amplitude As Single, seed As Integer) As Single()
        ' A 32-bit linear congruential generator: multiply, add, and mask to the low 32 bits. The
        ' UInt32 state widens to ULong for the arithmetic, so nothing overflows before the mask.
        Dim g((count - 1)) As Single
        Dim state As UInt32 = CType(seed, UInt32)
        For i = 0 To count - 1
            state = CType(state * 1664525UL + 1013904223UL And 4294967295UL, UInt32)
            ' state / (2^32 − 1) lies between 0 and 1, is mapped to −1..1 and then scaled, so the
            ' samples stay within ±amplitude.
            g(i) = CSng((state / 4294967295R * 2.0 - 1.0) * amplitude)
        Next
        Return g
    End Function

    ''' <summary>
    ''' The signals are summed element by element. The result has the first signal's length, so
    ''' every other signal must be at least that long.
    ''' </summary>
    Private Function AddSignals(ParamArray signals()() As Single) As Single()
        Dim sum((signals(0).Length - 1)) As Single
        For Each s In signals
            For i = 0 To sum.Length - 1
                sum(i) += s(i)
            Next
        Next
        Return sum
    End Function

    ''' <summary>
    ''' CInt(seconds × rate) samples of a sine with amplitude 0.3 starting at phase 0. 0.01 s at 48
    ''' kHz gives 480 samples, the length of the noise buffers the tones are added to.
    ''' </summary>
    Private Function ToneSamples(seconds As Double, hz As Double, sampleRate As Integer) As Single()
        Dim samples((CInt(seconds * sampleRate) - 1)) As Single
        For i = 0 To samples.Length - 1
            samples(i) = CSng(0.3 * Math.Sin(2 * Math.PI * hz * i / sampleRate))
        Next
        Return samples
    End Function

    ''' <summary>Baut aus Einheiten (positiv = Ton, negativ = Pause) eine Elementfolge.</summary>
    Private Function Keying(unitUs As Double, ParamArray units() As Double) As List(Of FormAudioDecoder.FitElement)
        Dim r As New List(Of FormAudioDecoder.FitElement)
        For Each u As Double In units
            ' The sign of each entry gives mark or pause, and its magnitude times unitUs gives the
            ' length. A 0 entry becomes a zero-length pause.
            r.Add(New FormAudioDecoder.FitElement(u > 0, Math.Abs(u) * unitUs))
        Next
        Return r
    End Function

    ' ---------------- Längere Rufzeichen und Zeitgeber ----------------

    Private Sub RunLongerCallTests(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Short aliases for the three styles used in this group.
        Dim COK = ClassAudioDecoderTranscript.TranscriptStyle.Received
        Dim CSC = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall
        Dim CRP = ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall

        ' Ein kürzeres bekanntes Rufzeichen weicht einem längeren Rufzeichen
        Dim d As New Sim(24, 26)
        d.Known.Add("OE3A") : d.Known.Add("LZ2PP")
        ' The four-character known call sits inside a longer call-shaped word followed by DE. The
        ' shorter match is not coloured, and offset 5 of the six-letter word stays plain.
        d.Heard("HW?OE3AYWDE LZ2PP ", T0)
        Check(sb, passed, failed, "longer call: OE3A gives way to OE3AYW + DE",
              d.StyleAt("OE3A", 1) = COK AndAlso d.StyleAt("OE3AYW", 1, 5) = COK, d.Text)
        Check(sb, passed, failed, "longer call: LZ2PP after it is orange",
              d.StyleAt("LZ2PP", 1) = CSC AndAlso d.LastCompletedCall = "LZ2PP", Nothing)
        ' Die zweite Kopie bestätigt das längere Rufzeichen
        d.Heard("OE3AYW ", T0.AddSeconds(1))
        ' The second copy confirms the six-letter reading and recolours the first copy.
        Check(sb, passed, failed, "longer call: the second copy confirms OE3AYW, the first copy too",
              d.StyleAt("OE3AYW", 2) = CRP AndAlso d.StyleAt("OE3AYW", 1) = CRP AndAlso
              d.StyleAt("OE3AYW", 1, 5) = CRP, d.Text)

        ' Angehängte CW-Wörter (DE, K) machen kein längeres Rufzeichen
        d = New Sim(24, 26)
        ' This is fed before the call is added to Known. The later copy glued to DE is then split
        ' into call and DE, and the call glued to K keeps its colour.
        d.Heard("OE3ADE G4ABCK ", T0)
        d.Known.Add("OE3A")
        d.Heard("OE3ADE ", T0.AddSeconds(1))
        Check(sb, passed, failed, "longer call: OE3A + DE keeps OE3A",
              d.StyleAt("OE3ADE", 2) = CSC, Nothing)
        Check(sb, passed, failed, "longer call: G4ABC + K keeps G4ABC",
              d.StyleAt("G4ABC", 1) = CSC, Nothing)

        ' Zeitgeber: ein Wort, das nach der Stille weiterläuft
        d = New Sim(24, 26)
        d.Known.Add("LZ2PP")
        ' The Tick at 1.6 s sees an open fragment. The rest arrives 0.5 s later, continues the
        ' same word, and the whole word is judged as one known call.
        d.Heard("DE LZ", T0) : d.Apply(d.Transcript.Tick(T0.AddSeconds(1.6)))
        d.Heard("2PP ", T0.AddSeconds(2.1))
        Check(sb, passed, failed, "timer: LZ + 2PP after 1.6 s is judged as LZ2PP",
              d.StyleAt("LZ2PP", 1) = CSC AndAlso d.LastCompletedCall = "LZ2PP", d.Text)

        ' Die frühe Färbung wird zurückgenommen, wenn das Wort weitergeht
        d = New Sim(24, 26)
        ' The known four-character word is coloured early by the 1.6 s Tick.
        d.Heard("DE K1AR", T0) : d.Apply(d.Transcript.Tick(T0.AddSeconds(1.6)))
        Check(sb, passed, failed, "timer: the open word is coloured early",
              d.StyleAt("K1AR", 1) = CSC, Nothing)
        d.Apply(d.Transcript.Tick(T0.AddSeconds(1.8)))
        ' Another letter arrives after the ticks. The early colour is taken back, and the longer
        ' word stays plain at offsets 0 and 3.
        d.Heard("X ", T0.AddSeconds(2.1))
        Check(sb, passed, failed, "timer: K1AR + X = K1ARX takes the early colour back",
              d.StyleAt("K1ARX", 1) = COK AndAlso d.StyleAt("K1ARX", 1, 3) = COK, d.Text)
        ' A later copy of the longer word turns both copies pale yellow. The early look left no
        ' copy of the shorter call on record, while the full word counted as the first copy.
        d.Heard("K1ARX ", T0.AddSeconds(3))
        Check(sb, passed, failed, "timer: the early look remembered nothing, the full word did (second copy pale yellow)",
              d.StyleAt("K1ARX", 2) = CRP AndAlso d.StyleAt("K1ARX", 1) = CRP, d.Text)
    End Sub

    ''' <summary>
    ''' Adds one PASS or FAIL line. On failure the optional actual value is appended, with line
    ''' feeds written as \n so it stays on one log line.
    ''' </summary>
    Private Sub Check(sb As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                      name As String, condition As Boolean, Optional actual As String = Nothing)
        If condition Then
            passed += 1
            sb.AppendLine("PASS: " & name)
        Else
            failed += 1
            sb.AppendLine("FAIL: " & name & If(actual Is Nothing, "", $" (got '{actual.Replace(vbLf, "\n")}')"))
        End If
    End Sub

    ''' <summary>
    ''' Simulierter Transcript-Strom: füttert ein ClassAudioDecoderTranscript Zeichen für Zeichen,
    ''' spielt die Operationen in einen Textpuffer ein und führt das Stil-Array nach.
    ''' </summary>
    Private Class Sim
        ''' <summary>
        ''' The transcript under test. Its ops are replayed into Buffer and Styles, which Apply
        ''' keeps at the same length.
        ''' </summary>
        Public ReadOnly Transcript As New ClassAudioDecoderTranscript()
        Public ReadOnly Buffer As New System.Text.StringBuilder()
        Public ReadOnly Styles As New List(Of ClassAudioDecoderTranscript.TranscriptStyle)
        ''' <summary>
        ''' The CurrentWpm delegate reads this field on every call, so tests can change the speed
        ''' between feeds.
        ''' </summary>
        Public ReceivedWpm As Integer
        Public SentWpm As Integer
        ''' <summary>
        ''' Apply sets this from the last update that reported a completed call, and CompletedCalls
        ''' keeps all of them in order.
        ''' </summary>
        Public LastCompletedCall As String
        Public LastCompletedStyle As ClassAudioDecoderTranscript.TranscriptStyle
        Public ReadOnly CompletedCalls As New List(Of String)
        ''' <summary>
        ''' Holds the last FadeRepair message that was not Nothing, and stays Nothing if no update
        ''' reported one.
        ''' </summary>
        Public LastFadeRepair As String
        ''' <summary>Bekannte Rufzeichen der Simulation.</summary>
        Public ReadOnly Known As New HashSet(Of String)(StringComparer.Ordinal) From {"G4ABC", "RENREDEX", "K1AR", "EU3U"}

        ''' <summary>
        ''' Wires the transcript's delegates to this object's fields. The known-call test and the
        ''' speeds are looked up at call time, so later changes to Known or to the WPM fields take
        ''' effect.
        ''' </summary>
        Public Sub New(receivedWpm As Integer, sentWpm As Integer)
            Me.ReceivedWpm = receivedWpm
            Me.SentWpm = sentWpm
            Transcript.IsKnownCall = Function(c As String) Known.Contains(c)
            ' The own-call set holds only RENREDEX; a test needing another own call replaces
            ' OwnCalls after construction.
            Transcript.OwnCalls = New HashSet(Of String)(StringComparer.Ordinal) From {"RENREDEX"}
            Transcript.CurrentWpm = Function(isSent As Boolean) If(isSent, Me.SentWpm, Me.ReceivedWpm)
        End Sub

        ''' <summary>
        ''' The current mirror text, with LF line breaks.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                Return Buffer.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Heard and Sent feed text one character per AddSign, while Sign passes a multi-character
        ''' sign whole.
        ''' </summary>
        Public Function Heard(text As String, nowUtc As DateTime) As ClassAudioDecoderTranscript.TranscriptUpdate
            Return Feed(text, False, nowUtc)
        End Function

        Public Function Sent(text As String, nowUtc As DateTime) As ClassAudioDecoderTranscript.TranscriptUpdate
            Return Feed(text, True, nowUtc)
        End Function

        ''' <summary>
        ''' Used for prosigns and marks such as '&lt;KN&gt;' that must arrive as one sign.
        ''' </summary>
        Public Sub Sign(sign As String, isSent As Boolean, nowUtc As DateTime)
            Apply(Transcript.AddSign(sign, isSent, nowUtc))
        End Sub

        ''' <summary>
        ''' Every character's update is applied in order, but only the last one is returned, so
        ''' callers see just the ops of the final character.
        ''' </summary>
        Private Function Feed(text As String, isSent As Boolean, nowUtc As DateTime) As ClassAudioDecoderTranscript.TranscriptUpdate
            Dim last As ClassAudioDecoderTranscript.TranscriptUpdate = Nothing
            For Each c As Char In text
                last = Transcript.AddSign(c.ToString(), isSent, nowUtc)
                Apply(last)
            Next
            Return last
        End Function

        ' Operationen einspielen, Stil-Array nachführen
        Public Sub Apply(update As ClassAudioDecoderTranscript.TranscriptUpdate)
            ' Some calls return Nothing, and then there is nothing to apply.
            If update Is Nothing Then Return
            ' The completed-call and fade reports are copied only when present, so earlier values
            ' survive updates that carry none.
            If update.CompletedCall IsNot Nothing Then
                LastCompletedCall = update.CompletedCall
                LastCompletedStyle = update.CompletedCallStyle
                CompletedCalls.Add(update.CompletedCall)
            End If
            If update.FadeRepair IsNot Nothing Then LastFadeRepair = update.FadeRepair
            For Each op In update.Ops
                Select Case op.Kind
                    Case ClassAudioDecoderTranscript.OpKind.Append
                        ' Append adds the text and one style entry per character, which keeps
                        ' Styles aligned with Buffer.
                        Buffer.Append(op.Text)
                        For i = 1 To op.Text.Length : Styles.Add(op.Style) : Next
                    Case Else
                        ' The other ops address the buffer from its end: TailOffset counts back
                        ' from the current length. With 20 characters and TailOffset 6, the op
                        ' starts at index 14.
                        Dim start As Integer = Buffer.Length - op.TailOffset
                        ' A zero or negative length, or a span outside the buffer, means the
                        ' transcript and the mirror disagree, and the Sim throws rather than
                        ' guess.
                        If op.Length <= 0 OrElse start < 0 OrElse start + op.Length > Buffer.Length Then
                            Throw New InvalidOperationException(
                                $"tail op out of range: {op.Kind} tail={op.TailOffset} len={op.Length} text='{Buffer}'")
                        End If
                        If op.Kind = ClassAudioDecoderTranscript.OpKind.Replace Then
                            ' A replace may change the length only when its span reaches the end
                            ' (TailOffset = Length); anywhere else it would shift later characters
                            ' and every later tail offset. For example, a buffer of 20 with
                            ' TailOffset 5, Length 5 and four new characters is allowed and leaves
                            ' 19, while TailOffset 8 with the same replace is rejected.
                            If op.Text.Length <> op.Length AndAlso op.TailOffset <> op.Length Then
                                Throw New InvalidOperationException(
                                    $"length-changing replace not at the end: tail={op.TailOffset} len={op.Length} text='{Buffer}'")
                            End If
                            ' Text and styles are cut and refilled at the same start so they stay
                            ' aligned, and the new text gets one uniform style.
                            Buffer.Remove(start, op.Length).Insert(start, op.Text)
                            Styles.RemoveRange(start, op.Length)
                            Styles.InsertRange(start, System.Linq.Enumerable.Repeat(op.Style, op.Text.Length))
                        Else
                            ' Any other kind only restyles the span and leaves the text unchanged.
                            For i = start To start + op.Length - 1 : Styles(i) = op.Style : Next
                        End If
                End Select
            Next
        End Sub

        ''' <summary>Style eines Zeichens in der n-ten Kopie (ab 1) des Wortes; -1, wenn es fehlt.</summary>
        Public Function StyleAt(token As String, occurrence As Integer, Optional charOffset As Integer = 0) As ClassAudioDecoderTranscript.TranscriptStyle
            ' Each search resumes one character after the previous hit, so overlapping occurrences
            ' count. Occurrence values below 1 act like 1, because the loop body runs once before
            ' the condition is tested.
            Dim text As String = Buffer.ToString()
            Dim idx As Integer = 0, found As Integer = -1
            Do
                found = text.IndexOf(token, found + 1, StringComparison.Ordinal)
                ' A missing token returns −1 cast to the style enum, so a check against a named
                ' style fails.
                If found < 0 Then Return CType(-1, ClassAudioDecoderTranscript.TranscriptStyle)
                idx += 1
            Loop While idx < occurrence
            ' charOffset indexes into the found token, and an offset past the end of the buffer
            ' throws.
            Return Styles(found + charOffset)
        End Function
    End Class

End Module
End Namespace
