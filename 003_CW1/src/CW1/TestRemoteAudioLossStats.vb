' Exercises ClassRemoteAudioLossStats and the audio loss card text of FormRemoteConnect, then
' returns a pass/fail tally. Each case builds a fresh counter and feeds it its own sequence of
' received numbers, sent packets or reception reports. It then compares substrings of
' BuildSummaryLine, TakeIntervalLine and GetSnapshotAt with figures worked out by hand. Time
' reaches the counter only through SampleRecentAt and GetSnapshotAt, so the minute windows do not
' depend on the clock. The card checks turn snapshots, measured or built by hand, into six display
' strings per culture and measure the longest ones in pixels.
Namespace CW1
Module TestRemoteAudioLossStats

    ''' <summary>
    ''' A failed check does not stop the run, so the returned text holds one "FAIL:" line per
    ''' failure followed by the tally line.
    ''' </summary>
    Function RunTests() As String
        Dim passed = 0
        Dim failed = 0
        Dim log As New System.Text.StringBuilder

        ' The lambda changes the captured passed and failed counters. Labels of passing checks are
        ' dropped, and many labels append the actual text so that a failure shows what came out.
        Dim check As Action(Of Boolean, String) =
            Sub(ok As Boolean, label As String)
                If ok Then
                    passed += 1
                Else
                    failed += 1
                    log.AppendLine("FAIL: " & label)
                End If
            End Sub

        ' ------------------------------------------------------------
        ' A new counter starts empty
        ' ------------------------------------------------------------
        Dim counter As New ClassRemoteAudioLossStats
        check(counter.HasData = False, "A new counter has no data")

        ' ------------------------------------------------------------
        ' A clean stream: no gap, no loss, no late packets
        ' ------------------------------------------------------------
        For expected As Integer = 100 To 1099
            ' Gives the counter 1000 consecutive numbers from 100 to 1099, so nothing is missing
            ' or out of order.
            counter.OnPacketReceived(CUShort(expected))
        Next
        check(counter.HasData = True, "Packets count as data")
        ' The argument 3 is the interval length that appears in the line as "last 3 min", as the
        ' lossy case below shows.
        check(counter.TakeIntervalLine(3) = "", "A clean interval writes no line")
        check(counter.BuildSummaryLine().Contains("received 1000, lost 0 (0.00 %), late 0, longest gap 0"),
              "A clean stream sums up with zeros: " & counter.BuildSummaryLine())
        ' The clean counter never calls OnPacketSent, so the sent side of the summary is still
        ' empty.
        check(counter.BuildSummaryLine().Contains("no audio sent"), "Nothing sent: the summary says so")

        ' ------------------------------------------------------------
        ' Loss: the numbers 13 to 15 and 18 never arrive
        ' ------------------------------------------------------------
        Dim lossy As New ClassRemoteAudioLossStats
        ' The numbers span 10 to 20, which is 11 expected. 7 arrive and 13, 14, 15 and 18 are
        ' missing, giving 4 lost; the run 13 to 15 is the longest gap of 3.
        For Each expected As Integer In {10, 11, 12, 16, 17, 19, 20}
            lossy.OnPacketReceived(CUShort(expected))
        Next
        check(lossy.BuildSummaryLine().Contains("received 7, lost 4 (") AndAlso
              lossy.BuildSummaryLine().Contains("longest gap 3"), "Missing numbers count as lost: " & lossy.BuildSummaryLine())

        'The interval line covers the packets since the last line
        Dim intervalLine = lossy.TakeIntervalLine(3)
        check(intervalLine.Contains("last 3 min") AndAlso intervalLine.Contains("(4 of 11)"),
              "A lossy interval writes a line: " & intervalLine)
        ' Taking a line starts a new interval, so a second call with no new packets returns an
        ' empty string.
        check(lossy.TakeIntervalLine(3) = "", "The next interval starts anew")

        ' ------------------------------------------------------------
        ' A late packet is no loss
        ' ------------------------------------------------------------
        Dim lateCounter As New ClassRemoteAudioLossStats
        ' When 4 arrives, 3 looks missing. When 3 then arrives it is expected to count as late
        ' instead of lost, giving lost 0 and late 1.
        For Each expected As Integer In {1, 2, 4, 3, 5}
            lateCounter.OnPacketReceived(CUShort(expected))
        Next
        check(lateCounter.BuildSummaryLine().Contains("received 5, lost 0 (") AndAlso lateCounter.BuildSummaryLine().Contains("late 1"),
              "A late packet is not lost: " & lateCounter.BuildSummaryLine())

        ' ------------------------------------------------------------
        ' The sequence number wraps: 65535 then 0 is no gap
        ' ------------------------------------------------------------
        Dim wrapCounter As New ClassRemoteAudioLossStats
        ' The numbers are 16-bit, so 0 follows 65535 without a gap.
        For Each expected As Integer In {65533, 65534, 65535, 0, 1}
            wrapCounter.OnPacketReceived(CUShort(expected))
        Next
        check(wrapCounter.BuildSummaryLine().Contains("received 5, lost 0 ("),
              "The sequence wrap is no loss: " & wrapCounter.BuildSummaryLine())

        'A gap that spans the wrap point still counts its packets
        Dim wrapGapCounter As New ClassRemoteAudioLossStats
        ' Counting across the wrap, 65535 and 0 lie between 65534 and 1, so the expected loss is
        ' 2.
        For Each expected As Integer In {65534, 1}
            wrapGapCounter.OnPacketReceived(CUShort(expected))
        Next
        check(wrapGapCounter.BuildSummaryLine().Contains("lost 2 ("),
              "A gap across the wrap counts its packets: " & wrapGapCounter.BuildSummaryLine())

        'A large jump of the numbers counts as a restart
        Dim twoGapCounter As New ClassRemoteAudioLossStats
        ' The step from 501 to 40000 would mean 39498 missing numbers. The test expects such a
        ' jump to be read as a restart with no loss.
        For Each expected As Integer In {500, 501, 40000, 40001}
            twoGapCounter.OnPacketReceived(CUShort(expected))
        Next
        check(twoGapCounter.BuildSummaryLine().Contains("received 4, lost 0 ("),
              "A restart of the numbers is no loss: " & twoGapCounter.BuildSummaryLine())

        ' ------------------------------------------------------------
        ' Loss reported by the other side
        ' ------------------------------------------------------------
        Dim reported As New ClassRemoteAudioLossStats
        ' The first report only sets the starting highest number of 1000. The second report at
        ' 1500 makes 500 packets expected over 2 reports.
        reported.OnRemoteReceptionReport(0, 1000UI)          'nothing lost yet
        reported.OnRemoteReceptionReport(26, 1500UI)         'about 10 % of 500 packets lost
        check(reported.HasData = True, "Reports count as data")
        Dim reportedSummary = reported.BuildSummaryLine()
        check(reportedSummary.Contains("of 500, 2 reports"),
              "Reports give the packets expected: " & reportedSummary)
        ' The reported fraction is expected to become a count of 51 out of the 500 expected, which
        ' the interval line shows as 10.2 %.
        check(reportedSummary.Contains("(51 of 500"),
              "The lost fraction becomes a count: " & reportedSummary)

        Dim reportedLine = reported.TakeIntervalLine(3)
        check(reportedLine.Contains("other side reports 10.2 % lost (51 of 500)"),
              "Loss reported by the other side writes a line: " & reportedLine)

        ' ------------------------------------------------------------
        ' The reported highest number crosses 65536
        ' ------------------------------------------------------------
        Dim lossDrop As New ClassRemoteAudioLossStats
        lossDrop.OnRemoteReceptionReport(0, 65500UI)         'nothing lost yet
        ' The reported highest number goes past 16 bits: 65636 minus 65500 gives 136 expected, and
        ' no loss is reported.
        lossDrop.OnRemoteReceptionReport(0, 65636UI)         '136 packets expected, none lost
        check(lossDrop.BuildSummaryLine().Contains("(0 of 136, 2 reports)"),
              "The reported number wraps too: " & lossDrop.BuildSummaryLine())

        ' ------------------------------------------------------------
        ' Loss of a tenth of a percent is not worth a line
        ' ------------------------------------------------------------
        Dim slight As New ClassRemoteAudioLossStats
        For expected As Integer = 0 To 999
            ' Skipping only 500 loses 1 of 1000 packets, which is 0.10 %.
            If expected <> 500 Then slight.OnPacketReceived(CUShort(expected))
        Next
        ' The interval line stays empty for this loss, yet the summary line below still shows it.
        check(slight.TakeIntervalLine(3) = "", "0.1 % loss stays below the line threshold")
        check(slight.BuildSummaryLine().Contains("lost 1 (0.10 %)"),
              "The summary still shows it: " & slight.BuildSummaryLine())

        ' ------------------------------------------------------------
        ' The snapshot watches two time spans
        ' ------------------------------------------------------------
        Dim watchedCounter As New ClassRemoteAudioLossStats
        ' A fixed UTC start, with every reading given as an offset from it, keeps the window
        ' lengths exact.
        Dim startTime = New DateTime(2026, 11, 13, 12, 0, 0, DateTimeKind.Utc)

        'Nothing read yet: no minute figures, no minimum or maximum
        check(watchedCounter.GetSnapshotAt(startTime).ShortSeconds = 0 AndAlso
              watchedCounter.GetSnapshotAt(startTime).MaxLostPercent < 0,
              "No reading yet: no minute figures, no minimum or maximum")

        'A clean first minute: five readings, 3000 packets, nothing lost
        Dim lastNumber As Integer = 0
        ' The reading at the start time is the baseline. Five more readings follow, 12 seconds
        ' apart, so the last one falls at 60 s.
        watchedCounter.SampleRecentAt(startTime)
        For readingNo As Integer = 1 To 5
            For i As Integer = 1 To 600
                ' And &HFFFF keeps the value within UShort range, so CUShort cannot overflow. Here
                ' lastNumber stays below 6000, so no wrap happens.
                watchedCounter.OnPacketReceived(CUShort(lastNumber And &HFFFF))
                lastNumber += 1
            Next
            watchedCounter.SampleRecentAt(startTime.AddSeconds(12 * readingNo))
        Next
        Dim snapshot = watchedCounter.GetSnapshotAt(startTime.AddSeconds(60))
        check(snapshot.Received = 3000 AndAlso snapshot.Lost = 0, "The snapshot holds the totals")
        ' ShortSeconds of 60 means the one-minute window reaches back to the baseline reading,
        ' covering all 3000 packets.
        check(snapshot.ShortSeconds = 60 AndAlso snapshot.ShortReceived = 3000,
              "The last minute counts from the reading a minute ago")
        ' In the empty snapshot above, a negative MaxLostPercent stands for "no value yet". After
        ' one clean minute both the minimum and the maximum are 0.
        check(snapshot.MinLostPercent = 0 AndAlso snapshot.MaxLostPercent = 0, "A clean first minute: minimum and maximum 0 %")

        'The second minute loses every tenth packet
        For readingNo As Integer = 6 To 10
            For i As Integer = 1 To 600
                ' Skipping i values whose remainder is 5 drops 60 of every 600. Over five readings
                ' that is 300 lost and 2700 received.
                If i Mod 10 <> 5 Then watchedCounter.OnPacketReceived(CUShort(lastNumber And &HFFFF))
                lastNumber += 1
            Next
            watchedCounter.SampleRecentAt(startTime.AddSeconds(12 * readingNo))
        Next
        Dim lossySnapshot = watchedCounter.GetSnapshotAt(startTime.AddSeconds(120))
        ' The last minute expected 3000 numbers and lost 300, so 10 %. The 0.2 tolerance absorbs
        ' where the reading boundaries fall.
        check(Math.Abs(lossySnapshot.ShortLostPercent - 10) < 0.2, "The last minute shows its own loss (" & lossySnapshot.ShortLostPercent.ToString("0.00") & " %)")
        ' The two-minute stretch sees 300 lost of 6000 expected, so 5 %.
        check(Math.Abs(lossySnapshot.RecentLostPercent - 5) < 0.2 AndAlso lossySnapshot.RecentSeconds = 120, "The longer stretch covers both minutes (" & lossySnapshot.RecentLostPercent.ToString("0.00") & " %)")
        check(lossySnapshot.MinLostPercent = 0 AndAlso Math.Abs(lossySnapshot.MaxLostPercent - 10) < 0.2, "Minimum stays 0 %, maximum is the lossy minute (" & lossySnapshot.MaxLostPercent.ToString("0.00") & " %)")

        'The reports were never read
        check(lossySnapshot.MinReportedLostPercent < 0 AndAlso lossySnapshot.MaxReportedLostPercent < 0,
              "Without reports the sent direction has no minimum or maximum")

        'The longer stretch moves on and forgets the early minute
        For readingNo As Integer = 11 To 40
            ' Thirty readings with no packets move time to 480 s. The three-minute stretch then
            ' covers only empty readings, and the 180 to 192 s range allows one 12-second reading
            ' step.
            watchedCounter.SampleRecentAt(startTime.AddSeconds(12 * readingNo))
        Next
        Dim laterSnapshot = watchedCounter.GetSnapshotAt(startTime.AddSeconds(480))
        check(laterSnapshot.RecentLost = 0 AndAlso laterSnapshot.RecentSeconds >= 180 AndAlso laterSnapshot.RecentSeconds <= 192,
              "The 3-minute stretch moves on (" & laterSnapshot.RecentSeconds & " s)")
        ' The window has dropped the lossy minute, but the maximum of about 10 % is expected to
        ' stay.
        check(Math.Abs(laterSnapshot.MaxLostPercent - 10) < 0.2, "The maximum is kept")

        ' ------------------------------------------------------------
        ' Sent packets and reports from the other side
        ' ------------------------------------------------------------
        Dim skimSent As New ClassRemoteAudioLossStats
        check(skimSent.BuildSummaryLine().Contains("no audio sent"), "Nothing sent: the summary says so")
        For i As Integer = 1 To 500
            ' OnPacketSent only counts. Without reception reports no sent loss can be worked out.
            skimSent.OnPacketSent()
        Next
        check(skimSent.HasData = True AndAlso skimSent.GetSnapshotAt(startTime).Sent = 500, "Sent packets are counted")
        check(skimSent.BuildSummaryLine().Contains("no loss reports from the other side"),
              "Sent without reports: the summary says that")

        ' ------------------------------------------------------------
        ' The card texts of the audio loss card
        ' ------------------------------------------------------------
        Dim usCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        ' en-US groups digits with commas and uses a decimal point, while de-DE groups with dots
        ' and uses a decimal comma. Both checks compare against these forms.
        Dim deCulture = System.Globalization.CultureInfo.GetCultureInfo("de-DE")

        'No connection: every row says so
        Dim cardNone = FormRemoteConnect.FormatAudioLossCard(Nothing, usCulture)
        ' As the check labels below show, Item1 is the last minute row, Item2 the last 3 minutes,
        ' Item3 the minimum, Item4 the maximum, Item5 the received totals and Item6 the sent
        ' totals.
        check(cardNone.Item1 = "No connection" AndAlso cardNone.Item2 = "n/a" AndAlso
              cardNone.Item3 = "n/a" AndAlso cardNone.Item4 = "n/a" AndAlso
              cardNone.Item5 = "n/a" AndAlso cardNone.Item6 = "n/a",
              "No connection: the card says so")
        check(FormRemoteConnect.AudioLossCardTitle(False) = "Audio packet loss" AndAlso
              FormRemoteConnect.AudioLossCardTitle(True) = "Audio packet loss (previous session)",
              "Card title marks the previous session")

        'A fresh connection: the interesting rows say measuring
        Dim cardMeasuring = FormRemoteConnect.FormatAudioLossCard(
            New ClassRemoteAudioLossStats().GetSnapshotAt(startTime), usCulture)
        ' A snapshot taken before any reading has no window seconds, so the window and minimum
        ' rows read "Measuring".
        check(cardMeasuring.Item1 = "Measuring" AndAlso cardMeasuring.Item3 = "Measuring" AndAlso
              cardMeasuring.Item5 = "No audio received yet" AndAlso cardMeasuring.Item6 = "No audio sent yet",
              "A new connection: measuring, nothing yet")

        'Last minute: RX lossy, nothing sent
        Dim cardMinute = FormRemoteConnect.FormatAudioLossCard(lossySnapshot, usCulture)
        ' Comes from lossySnapshot: the last-minute RX loss is 10 % with one decimal. Sent is 0,
        ' so TX reads "nothing sent".
        check(cardMinute.Item1 = "RX 10.0 % lost, TX: nothing sent",
              "Last minute row with TX muted: " & cardMinute.Item1)
        ' The minimum and maximum reported percent are negative there, so the TX side shows "n/a".
        check(cardMinute.Item3 = "RX 0.0 % lost, TX: n/a" AndAlso cardMinute.Item4 = "RX 10.0 % lost, TX: n/a",
              "Min / Max rows with TX muted: " & cardMinute.Item3 & " / " & cardMinute.Item4)
        ' 300 lost out of 5700 received plus 300 lost gives 5.00 %. A gap of 1 takes the singular
        ' "packet".
        check(cardMinute.Item5 = "5,700 packets, 300 lost (5.00 %), longest gap 1 packet",
              "RX row, gap of one packet: " & cardMinute.Item5)
        check(cardMinute.Item6 = "No audio sent yet", "TX row with TX muted: " & cardMinute.Item6)

        'Host of a muted client: nothing comes in, reports tell the TX loss
        Dim hostSnapshot As New ClassRemoteAudioLossStats.Snapshot With {
            .Sent = 6000, .Reports = 20, .ReportedExpected = 5900, .ReportedLost = 59,
            .RecentSent = 6000, .RecentReportedExpected = 5900, .RecentReportedLost = 59, .RecentSeconds = 120,
            .ShortSent = 3000, .ShortReportedExpected = 3000, .ShortReportedLost = 30, .ShortSeconds = 60,
            .MinLostPercent = -1, .MaxLostPercent = -1,
            .MinReportedLostPercent = 0.5, .MaxReportedLostPercent = 1.5}
        ' A minimum and maximum RX percent of -1 mark "no value". The last-minute TX loss is 30 of
        ' 3000 reported expected, which is 1.0 %.
        Dim cardHost = FormRemoteConnect.FormatAudioLossCard(hostSnapshot, usCulture)
        check(cardHost.Item1 = "RX: nothing received, TX 1.0 % lost",
              "Host of a muted client, last minute: " & cardHost.Item1)
        check(cardHost.Item3 = "RX: n/a, TX 0.5 % lost" AndAlso cardHost.Item4 = "RX: n/a, TX 1.5 % lost",
              "Host of a muted client, Min / Max: " & cardHost.Item3 & " / " & cardHost.Item4)
        check(cardHost.Item5 = "No audio received yet", "Host of a muted client, RX row: " & cardHost.Item5)
        ' The packet count comes from Sent (6000), while the percent uses ReportedLost over
        ' ReportedExpected: 59 of 5900 is 1.00 %.
        check(cardHost.Item6 = "6,000 packets, 59 lost (1.00 %)", "Host TX row: " & cardHost.Item6)

        'Sent, but no reports yet
        Dim cardWaiting = FormRemoteConnect.FormatAudioLossCard(New ClassRemoteAudioLossStats.Snapshot With {
            .Sent = 500, .RecentSent = 500, .ShortSent = 500, .RecentSeconds = 60, .ShortSeconds = 60,
            .MinLostPercent = -1, .MaxLostPercent = -1,
            .MinReportedLostPercent = -1, .MaxReportedLostPercent = -1}, usCulture)
        ' Sent is above zero but the reported minimum and maximum are -1 with no reports, so TX
        ' reads "no reports" instead of a percent.
        check(cardWaiting.Item1 = "RX: nothing received, TX: no reports",
              "Sent without reports, last minute: " & cardWaiting.Item1)
        check(cardWaiting.Item6 = "500 packets, no reports from the other side yet",
              "Sent without reports, TX row: " & cardWaiting.Item6)

        'Large numbers, in the US and the German number format
        Dim bigSnapshot As New ClassRemoteAudioLossStats.Snapshot With {
            .Received = 12345678, .Lost = 123456, .LongestGap = 2999, .Sent = 12400000,
            .Reports = 5000, .ReportedExpected = 12345678, .ReportedLost = 123456,
            .RecentReceived = 9000, .RecentLost = 900, .RecentSent = 9000, .RecentReportedExpected = 9000, .RecentReportedLost = 900, .RecentSeconds = 180,
            .ShortReceived = 3000, .ShortLost = 3000, .ShortSent = 3000, .ShortReportedExpected = 3000, .ShortReportedLost = 3000, .ShortSeconds = 60,
            .MinLostPercent = 0, .MinReportedLostPercent = 0, .MaxLostPercent = 100, .MaxReportedLostPercent = 100}
        Dim cardBig = FormRemoteConnect.FormatAudioLossCard(bigSnapshot, usCulture)
        ' RX loss is lost over received plus lost: 123456 of 12469134 is 0.99 %. A gap above 1
        ' takes the plural "packets".
        check(cardBig.Item5 = "12,345,678 packets, 123,456 lost (0.99 %), longest gap 2,999 packets",
              "RX row with the unit of the gap: " & cardBig.Item5)
        ' TX loss is reported lost over reported expected: 123456 of 12345678 is 1.00 %, while the
        ' count shown is Sent.
        check(cardBig.Item6 = "12,400,000 packets, 123,456 lost (1.00 %)", "TX row: " & cardBig.Item6)
        ' Over the last 3 minutes, RX is 900 of 9900 (9.1 %) and TX is 900 of 9000 (10.0 %), which
        ' shows the two different denominators.
        check(cardBig.Item2 = "RX 9.1 % lost, TX 10.0 % lost", "Last 3 min row: " & cardBig.Item2)
        check(cardBig.Item4 = "RX 100.0 % lost, TX 100.0 % lost", "Max row: " & cardBig.Item4)

        Dim cardBigDe = FormRemoteConnect.FormatAudioLossCard(bigSnapshot, deCulture)
        check(cardBigDe.Item5 = "12.345.678 packets, 123.456 lost (0,99 %), longest gap 2.999 packets",
              "RX row in German number format: " & cardBigDe.Item5)
        check(cardBigDe.Item6 = "12.400.000 packets, 123.456 lost (1,00 %)", "TX row in German number format: " & cardBigDe.Item6)
        check(cardBigDe.Item2 = "RX 9,1 % lost, TX 10,0 % lost", "Percent in German number format: " & cardBigDe.Item2)
        ' Passing Nothing as the culture is expected to give the same text as the current culture.
        check(FormRemoteConnect.FormatAudioLossCard(bigSnapshot, Nothing).Item5 =
              FormRemoteConnect.FormatAudioLossCard(bigSnapshot, System.Globalization.CultureInfo.CurrentCulture).Item5,
              "The default is the user's own number format")

        'The longest rows fit the card column with the value font
        Using font As New System.Drawing.Font("Segoe UI", 13, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
            ' These rows carry the largest numbers and the longest wording in both formats. The
            ' Using block disposes the font after measuring.
            For Each row As String In {cardBig.Item1, cardBig.Item2, cardBig.Item3, cardBig.Item4, cardBig.Item5, cardBig.Item6,
                                       cardBigDe.Item5, cardBigDe.Item6,
                                       cardWaiting.Item1, cardWaiting.Item6,
                                       cardHost.Item1}
                ' TextRenderer.MeasureText returns the GDI-rendered size in pixels for this
                ' 13-pixel font. Each row must stay within 430 pixels.
                Dim width = System.Windows.Forms.TextRenderer.MeasureText(row, font).Width
                check(width <= 430, "Fits the value column (" & width & " px): " & row)
            Next
        End Using

        ' The tally goes last, after any "FAIL:" lines, so a caller can read the outcome from the
        ' final line.
        log.Append("TestRemoteAudioLossStats: " & passed & " passed, " & failed & " failed.")
        Return log.ToString
    End Function

End Module
End Namespace
