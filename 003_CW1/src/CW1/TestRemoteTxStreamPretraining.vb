Imports System.Text

Namespace CW1
    ''' <summary>Tests for ClassRemoteTxStreamDecoder pretraining on keying
    ''' speeds reported by the keyer.</summary>
    Module TestRemoteTxStreamPretraining
        Private Const KeyerShowReply As String = _
            "<KEYER SPK=80 HP=100 PADDLE=3 ORIENT=L WPM=32 FARN=OFF " & _
            "SWPT=65/45 WGT=50 RATIO=300 COMP=0ms WDOG=30s UPRIO=LAST " & _
            "ASPAC=OFF PMEM=ON TONE=620Hz 1STEXT=0ms keyout=ON " & _
            "output=ACTIVE-LOW DIRTY=0 AUTOSAVE=ON>"

        ''' <summary>Runs every pretraining test and reports the results.</summary>
        ''' <returns>A pass/fail summary with one line per test.</returns>
        Public Function RunTests() As String
            Dim sb As New Text.StringBuilder()
            Dim passed As Integer = 0
            Dim failed As Integer = 0
            RunParserLineTests(sb, passed, failed)
            RunPretrainingTests(sb, passed, failed)
            RunSendSeedTests(sb, passed, failed)
            RunProsignTests(sb, passed, failed)
            RunQueryTests(sb, passed, failed)
            ' The summary goes first, but its counts are only known after every test has run.
            sb.Insert(0, "RemoteTxStream pretraining tests: " & passed & _
                      " passed, " & failed & " failed." & vbCrLf & vbCrLf)
            Return sb.ToString()
        End Function

        Private Sub RunParserLineTests(ByVal sb As Text.StringBuilder, _
                                       ByRef passed As Integer, ByRef failed As Integer)
            Dim lines As New List(Of String)
            Dim parser As New ClassListenTxEdgeParser()
            ' Lines the parser does not consume as edges or PTT lines are collected here.
            AddHandler parser.OtherLine, AddressOf lines.Add
            parser.Push(Encoding.ASCII.GetBytes( _
                "TX:1 1 60000" & vbLf & _
                "PTT:SET:ON" & vbLf & _
                KeyerShowReply & vbLf & _
                "<SEND queued wpm=25>" & vbLf))
            ' Four lines are pushed. Only the keyer reply and the SEND reply may reach OtherLine.
            Check(sb, passed, failed, "OtherLine skips TX: and PTT:SET: lines", _
                  lines.Count = 2)
            ' Count is checked again so that a wrong count fails the test instead of the index
            ' throwing.
            Check(sb, passed, failed, "OtherLine carries the box reply verbatim", _
                  lines.Count = 2 AndAlso lines(0) = KeyerShowReply AndAlso _
                  lines(1) = "<SEND queued wpm=25>")
        End Sub

        Private Sub RunPretrainingTests(ByVal sb As Text.StringBuilder, _
                                        ByRef passed As Integer, ByRef failed As Integer)
            Dim h As New Harness()

            ' KEYER:SHOW reply pretrains the speed.
            h.Line(KeyerShowReply)
            Check(sb, passed, failed, "KEYER:SHOW reply pretrains from WPM=32", _
                  h.Decoder.IsPretrainedFromKeyer AndAlso h.Decoder.BoxKeyerWpm = 32 AndAlso _
                  h.Decoder.CurrentWpm = 32)

            ' A pretrained guess lets a short character decode immediately.
            h.Key("DE", 32)
            ' The second of idle lets the decoder close the last character and the word, which is
            ' why the expected text ends with a space.
            h.Idle(1.0)
            Check(sb, passed, failed, "pretrained: DE at 32 WPM decodes as DE", _
                  h.Text = "DE ", h.Text)

            ' A KEYER:WPM:SHOW reply pretrains by itself.
            h = New Harness()
            h.Line("<KEYER wpm 35>")
            h.Key("TE", 35)
            h.Idle(1.0)
            Check(sb, passed, failed, "pretrained (KEYER:WPM:SHOW form): TE at 35 WPM decodes as TE", _
                  h.Text = "TE ", h.Text)

            ' No report arrives: the shortest-element safety net must pick up
            ' the speed.
            h = New Harness()
            h.Key("DE", 32)
            h.Idle(1.0)
            Check(sb, passed, failed, "no report: shortest-element safety net decodes DE at 32 WPM", _
                  h.Text = "DE ", h.Text)

            ' Lower speed without any report.
            h = New Harness()
            h.Key("DE TU", 18)
            h.Idle(1.0)
            Check(sb, passed, failed, "no report: DE TU at 18 WPM", _
                  h.Text = "DE TU ", h.Text)

            ' A speed-button event applied after the report re-seeds.
            h = New Harness()
            h.Line(KeyerShowReply)
            h.Line("<KEYER WPM=36>")
            Check(sb, passed, failed, "speed-button event re-seeds", _
                  h.Decoder.BoxKeyerWpm = 36 AndAlso h.Decoder.CurrentWpm = 36)

            ' Straight key: the report is skipped and the keying stream drives
            ' the speed.
            h = New Harness()
            ' Only PADDLE changes. WPM=32 is still present and must be ignored for a straight key.
            h.Line(KeyerShowReply.Replace("PADDLE=3", "PADDLE=1"))
            ' A CurrentWpm of 0 means no speed has been seeded.
            Check(sb, passed, failed, "straight key is not seeded from the keyer speed", _
                  Not h.Decoder.IsPretrainedFromKeyer AndAlso h.Decoder.CurrentWpm = 0)

            ' Switching to straight key drops an earlier keyer-driven seed.
            h = New Harness()
            h.Line(KeyerShowReply)
            h.Line("<KEYER mode=STRAIGHT PADDLE=1 ORIENT=L>")
            Check(sb, passed, failed, "switching to straight key drops an earlier keyer seed", _
                  Not h.Decoder.IsPretrainedFromKeyer AndAlso h.Decoder.CurrentWpm = 0)

            ' A reset keeps the pretrained seed.
            h = New Harness()
            h.Line(KeyerShowReply)
            ' Reset must keep the keyer seed.
            h.Decoder.Reset()
            Check(sb, passed, failed, "Reset keeps the keyer seed", _
                  h.Decoder.IsPretrainedFromKeyer AndAlso h.Decoder.CurrentWpm = 32)

            ' Acknowledgments, touch-panel config lines and SENDNT replies are
            ' no speed references and must not seed the decoder.
            h = New Harness()
            h.Line("<KEYER wpm updated>")
            h.Line("<TOUCH SHOW orientation=L wpm=30 paddle=B pausemem=1 spdot=65 spdah=45>")
            h.Line("<SENDNT queued wpm=40>")
            Check(sb, passed, failed, "acks, touch config and SENDNT replies do not seed", _
                  h.Decoder.CurrentWpm = 0)
        End Sub

        Private Sub RunSendSeedTests(ByVal sb As Text.StringBuilder, _
                                     ByRef passed As Integer, ByRef failed As Integer)
            ' A SEND reply carries the queued text's own speed.
            Dim h As New Harness()
            h.Line(KeyerShowReply.Replace("WPM=32", "WPM=20"))
            h.Line("<SEND queued wpm=30>")
            Check(sb, passed, failed, "SEND reply seeds the typed-text speed", _
                  h.Decoder.CurrentWpm = 30)
            h.Key("TEST", 30)
            h.Idle(0.5)
            Check(sb, passed, failed, "SEND text decodes at its own speed", _
                  h.Text = "TEST ", h.Text)
            ' Together with the earlier 0.5 s, 3.5 s pass after the SEND keying, and then the
            ' keyer's 20 WPM must apply again.
            h.Idle(3.0)
            Check(sb, passed, failed, "keyer seed returns after the SEND transmission", _
                  h.Decoder.CurrentWpm = 20)

            ' An unkeyed SEND seed expires in favor of the keyer seed.
            h = New Harness()
            h.Line(KeyerShowReply.Replace("WPM=32", "WPM=22"))
            h.Line("<SEND queued wpm=30 freq=600Hz>")
            ' No keying follows the SEND reply, so only elapsed time can end its seed.
            h.Idle(61.0)
            Check(sb, passed, failed, "an unkeyed SEND seed expires", _
                  h.Decoder.CurrentWpm = 22)
        End Sub

        Private Sub RunProsignTests(ByVal sb As Text.StringBuilder, _
                                    ByRef passed As Integer, ByRef failed As Integer)
            ' Sent prosigns must decode as their own combination, so a typed
            ' <KN> keeps reading as <KN>.
            Dim h As New Harness()
            h.Line(KeyerShowReply)
            h.Key("TU <KN>", 32)
            h.Idle(1.0)
            Check(sb, passed, failed, "sent <KN> survives", _
                  h.Text = "TU <KN> ", h.Text)

            ' A sent <AR> must read as "+" in the decode view, while <SK>
            ' survives as sent.
            h = New Harness()
            h.Line(KeyerShowReply)
            h.Key("73 <AR> <SK>", 32)
            h.Idle(1.0)
            Check(sb, passed, failed, "sent AR reads as + like the received decoder; <SK> survives", _
                  h.Text = "73 + <SK> ", h.Text)
        End Sub

        Private Sub RunQueryTests(ByVal sb As Text.StringBuilder, _
                                  ByRef passed As Integer, ByRef failed As Integer)
            Dim h As New Harness()

            ' No remote-audio decoding running: no query goes out.
            h.Idle(0.2)
            Check(sb, passed, failed, "no query before remote-audio decoding asks for one", _
                  h.QueryCount = 0)

            ' Armed: first attempt within a tick.
            h.Decoder.RequestKeyerSettings()
            ' The request was armed at 0.2 s, so this tick at 0.4 s must send.
            h.Idle(0.2)
            Check(sb, passed, failed, "armed query goes out on the next tick", _
                  h.QueryCount = 1)

            ' A given query is never repeated within 5 s.
            h.Idle(1.0)
            Check(sb, passed, failed, "no repeat within 5 s", h.QueryCount = 1)

            ' After 5 s without a reply it is sent again.
            h.Idle(5.0)
            Check(sb, passed, failed, "repeat after 5 s without a reply", h.QueryCount = 2)

            ' The first keyer report ends the query.
            h.Line(KeyerShowReply)
            ' Two more 5 s ticks would each allow a resend if the report had not ended the query.
            h.Idle(5.0)
            h.Idle(5.0)
            Check(sb, passed, failed, "a keyer report ends the query", h.QueryCount = 2)

            ' At most three unanswered sends.
            h = New Harness()
            h.Decoder.RequestKeyerSettings()
            ' Six ticks 5 s apart leave room for six sends, so a count of 3 shows the cap.
            For i As Integer = 1 To 6
                h.Idle(5.0)
            Next
            Check(sb, passed, failed, "at most 3 sent queries without a reply", _
                  h.QueryCount = 3)

            ' A query that could not go out (channel down) is not an attempt,
            ' and goes out as soon as the channel comes back up.
            h = New Harness()
            h.QueryResult = False
            h.Decoder.RequestKeyerSettings()
            ' Four failed attempts followed by one success give 5 calls but only 1 send. A failed
            ' attempt is retried on the next tick and does not use up the three-send budget.
            For i As Integer = 1 To 4
                h.Idle(5.0)
            Next
            h.QueryResult = True
            h.Idle(5.0)
            Check(sb, passed, failed, "unsent attempts do not use up the budget", _
                  h.QueryCount = 5 AndAlso h.SentCount = 1)

            ' Cancel stops the query.
            h = New Harness()
            h.Decoder.RequestKeyerSettings()
            ' Cancelling before any tick must prevent even the first send.
            h.Decoder.CancelKeyerSettingsRequest()
            h.Idle(5.0)
            Check(sb, passed, failed, "a cancelled request sends nothing", h.QueryCount = 0)
        End Sub

        Private Sub Check(ByVal sb As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, _
                          ByVal name As String, ByVal condition As Boolean, _
                          Optional ByVal actual As String = Nothing)
            If condition Then
                passed += 1
                sb.AppendLine("PASS: " & name)
            Else
                failed += 1
                sb.AppendLine("FAIL: " & name & If(actual Is Nothing, "", " (got '" & actual & "')"))
            End If
        End Sub

        ''' <summary>Replays Morse into a decoder at an exact, timing-controlled
        ''' speed under a controllable runtime clock, capturing decoded text
        ''' and keyer-settings queries.</summary>
        Private Class Harness
            Public ReadOnly Decoder As New ClassRemoteTxStreamDecoder()
            Public ReadOnly Output As New StringBuilder()
            ''' <summary>
            ''' The start instant is fixed so clock readings repeat from run to run.
            ''' </summary>
            Public NowUtc As DateTime = New DateTime(2026, 10, 3, 12, 0, 0, DateTimeKind.Utc)
            Public QueryCount As Integer = 0
            Public SentCount As Integer = 0
            Public QueryResult As Boolean = True
            Private _seq As Integer = 0

            Public Sub New()
                ' The decoder reads harness time, so Key and Idle move time without real waiting
                ' and each run sees the same timings.
                Decoder.Clock = Function() NowUtc
                AddHandler Decoder.SignDecoded, Sub(s As String) Output.Append(s)
                ' QueryCount counts every attempt and SentCount only those reported as sent. The
                ' return value tells the decoder whether the query went out.
                Decoder.KeyerSettingsQuery = Function()
                                                 QueryCount += 1
                                                 If QueryResult Then SentCount += 1
                                                 Return QueryResult
                                             End Function
            End Sub

            Public ReadOnly Property Text() As String
                Get
                    Return Output.ToString()
                End Get
            End Property

            ''' <summary>A relayed listen-stream response line.</summary>
            Public Sub Line(ByVal text As String)
                ' The parser frames on LF, so each relayed line needs its terminator.
                Decoder.PushEdgesRaw(Encoding.ASCII.GetBytes(text & vbLf))
            End Sub

            ''' <summary>A relayed TX:seq timing_type duration_us edge line.</summary>
            Private Sub Edge(ByVal timingType As Integer, ByVal durationUs As Double)
                ' The clock moves before the line is pushed, so the decoder sees each edge at its
                ' end time. One tick is 100 ns, so each µs is 10 ticks.
                NowUtc = NowUtc.AddTicks(CLng(durationUs * 10))
                _seq += 1
                ' CLng rounds the reported duration to whole µs. The clock uses the unrounded tick
                ' count, so the two can differ by under 1 µs at speeds like 18 WPM.
                Line("TX:" & _seq & " " & timingType & " " & _
                     CLng(durationUs))
            End Sub

            ''' <summary>Keys the text at the given WPM: an initial word gap,
            ''' then the elements with the usual element, letter and word
            ''' gaps.</summary>
            Public Sub Key(ByVal text As String, ByVal wpm As Integer)
                ' One unit is a dot length in microseconds, taken as 1.2 s divided by the WPM. At
                ' 32 WPM that is 37,500 µs, and at 18 WPM it is about 66,667 µs.
                Dim unit As Double = 1200000 / wpm
                ' The leading 500,000 µs gap is longer than a 7-unit word gap at every speed keyed
                ' here (7 units at 18 WPM is about 466,667 µs), so the first letter starts
                ' cleanly.
                Edge(1, 500000.0)
                Dim first As Boolean = True
                For Each word As String In text.Split(" "c)
                    Dim afterWordGap As Boolean = Not first
                    For Each lit As String In Tokens(word)
                        ' This gap goes before every letter except the very first, whose gap was
                        ' already keyed. A letter starting a later word gets 7 units, and any
                        ' other letter gets 3.
                        If Not first Then Edge(1, If(afterWordGap, 7.0, 3.0) * unit)
                        afterWordGap = False
                        first = False
                        Dim pattern As String = ClassCwMorseCode.PatternForChar(lit)
                        For n As Integer = 0 To pattern.Length - 1
                            ' Elements inside one letter are separated by a 1-unit gap.
                            If n > 0 Then Edge(1, unit)
                            ' Timing type 0 carries the element itself: a dot is 1 unit and a dash
                            ' is 3. Every gap above uses type 1.
                            Edge(0, If(pattern(n) = "."c, 1.0, 3.0) * unit)
                        Next
                    Next
                Next
            End Sub

            ''' <summary>Passes time on the runtime clock, then runs the
            ''' decoder's tick work.</summary>
            Public Sub Idle(ByVal seconds As Double)
                NowUtc = NowUtc.AddSeconds(seconds)
                Decoder.Tick()
            End Sub

            ''' <summary>Splits a word into one token per letter, keeping an
            ''' angle-bracketed prosign as a single token.</summary>
            Private Shared Function Tokens(ByVal word As String) As List(Of String)
                Dim out As New List(Of String)()
                Dim n As Integer = 0
                While n < word.Length
                    If word(n) = "<"c Then
                        ' Every "<" in keyed text must have a closing ">". The whole bracketed
                        ' prosign becomes one token for PatternForChar.
                        Dim gt As Integer = word.IndexOf(">"c, n)
                        out.Add(word.Substring(n, gt - n + 1))
                        n = gt + 1
                    Else
                        out.Add(word(n).ToString())
                        n += 1
                    End If
                End While
                Return out
            End Function
        End Class
    End Module
End Namespace
