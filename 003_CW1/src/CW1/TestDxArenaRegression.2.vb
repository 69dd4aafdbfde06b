Imports CW1
Imports NAudio.Wave

Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestArenaBandReceiver()
        Dim rx As New ClassContestReceiver With {.CenterHz = 600.0, .BandwidthHz = 500, .VfoHz = 14025000L}
        ' A station 200 Hz up the band: at the VFO it sounds 200 Hz up the
        ' passband, where you hear it.
        Dim p As ISampleProvider = rx.CreateStage(New SineSource(800.0), 14025000L, 0, 0.0)
        ' 44100 samples is one second at the 44100 Hz rate every Goertzel call here uses.
        Dim a(44099) As Single
        p.Read(a, 0, a.Length) ' settle the VFO interpolation and the filter
        p.Read(a, 0, a.Length)
        Dim onTarget As Double = Goertzel(a, 800.0, 44100)
        Dim atCentre As Double = Goertzel(a, 600.0, 44100)
        ' The absolute floor of 0.01 keeps a silent output from passing the ratio test.
        Check("receiver: a station 200 Hz up sounds 200 Hz up", onTarget > 10.0 * atCentre AndAlso onTarget > 0.01)
        ' Tuning the VFO up 200 Hz animates the audio in live, like the band
        ' audio does. The glide must take effect at once — the station moves
        ' off the centre in the first milliseconds, and passes through the
        ' covered band in between, not by hopping over it.
        rx.VfoHz = 14025200L
        ' 2205 samples at 44100 Hz is 50 ms.
        Dim early(2204) As Single ' the first 50 ms after the tuning step
        p.Read(early, 0, early.Length)
        Dim earlyTarget As Double = Goertzel(early, 800.0, 44100)
        Dim earlyCentre As Double = Goertzel(early, 600.0, 44100)
        ' The loudest of three frequencies between 600 and 800 Hz stands for the glide passing
        ' through.
        Dim earlyBetween As Double = Math.Max(Goertzel(early, 650.0, 44100), Math.Max(Goertzel(early, 700.0, 44100), Goertzel(early, 750.0, 44100)))
        p.Read(a, 0, a.Length)
        p.Read(a, 0, a.Length)
        onTarget = Goertzel(a, 800.0, 44100)
        atCentre = Goertzel(a, 600.0, 44100)
        Check("receiver: tuning the VFO up 200 Hz moves the station onto the centre, live",
              atCentre > 10.0 * onTarget AndAlso atCentre > 0.01)
        ' In the early window, neither end may reach half the settled level yet. At least 3% of it
        ' must show somewhere between 650 and 750 Hz, which only a gradual move provides.
        Check($"receiver: the audio glides to the new step instead of hopping (first 50 ms: 800 Hz {earlyTarget:0.000}, between {earlyBetween:0.000}, 600 Hz {earlyCentre:0.000}; settled 600 Hz {atCentre:0.000})",
              earlyCentre < 0.5 * atCentre AndAlso earlyTarget < 0.5 * atCentre AndAlso earlyBetween > 0.03 * atCentre)
        ' A jump lands at once: the station is on the centre in the first
        ' 50 ms — while tuning the same 5 kHz at once is not there yet.
        rx.JumpVfo(14020200L)  ' give it a step behind, already settled
        ' One second after the first jump lets the receiver settle at the step behind, so the
        ' second jump starts from rest.
        p.Read(a, 0, a.Length)
        rx.JumpVfo(14025200L)  ' the new spot
        p.Read(early, 0, early.Length)
        Dim jumpCentre As Double = Goertzel(early, 600.0, 44100)
        Dim jumpBeside As Double = Math.Max(Goertzel(early, 700.0, 44100), Math.Max(Goertzel(early, 800.0, 44100), Goertzel(early, 1000.0, 44100)))
        ' Tuning away and then two seconds of reads put the glide back at rest before the same 5
        ' kHz is dialled by tuning.
        rx.VfoHz = 14020200L  ' tune away
        p.Read(a, 0, a.Length)
        p.Read(a, 0, a.Length) ' settled, beside the new spot
        rx.VfoHz = 14025200L  ' the same 5 kHz up, as tuning dials it
        p.Read(early, 0, early.Length)
        Dim tunedHit As Double = Goertzel(early, 600.0, 44100)
        p.Read(a, 0, a.Length) ' settle again
        ' tunedHit under 5% shows the glide has not covered 5 kHz within 50 ms. In the same span,
        ' the jump reaches more than half the settled level.
        Check($"receiver: a jump lands at once — the station is on the centre in the first 50 ms (600 Hz {jumpCentre:0.000} of {atCentre:0.000} settled, beside it {jumpBeside:0.000}); the same 5 kHz as tuning is not there yet ({tunedHit:0.000})",
              jumpCentre > 0.5 * atCentre AndAlso jumpBeside < 0.1 * atCentre AndAlso tunedHit < 0.05 * atCentre)
        ' A pitch-offset voice ignores the VFO: tuned, it is rendered with its
        ' own pitch in mind, in centre gear.
        Dim cpu As ISampleProvider = rx.CreateStage(New SineSource(800.0), 0L, 0, 0.0)
        cpu.Read(a, 0, a.Length)
        cpu.Read(a, 0, a.Length)
        Check("receiver: a pitch-offset voice ignores the VFO",
              Goertzel(a, 800.0, 44100) > 10.0 * Goertzel(a, 600.0, 44100))
        ' A caller 2 kHz up is four passband-spans above the centre at BW 500,
        ' and the filter holds it off — and once the VFO tunes it on, the
        ' audio follows like a real rig's.
        rx.VfoHz = 14025000L
        Dim far As ISampleProvider = rx.CreateStage(New SineSource(600.0), 14025000L, 2000, 600.0)
        far.Read(a, 0, a.Length)
        far.Read(a, 0, a.Length)
        Dim farInBand As Double = Goertzel(a, 2600.0, 44100)
        Dim atCentre2 As Double = Goertzel(a, 600.0, 44100)
        Check($"receiver: a voice 2 kHz above the VFO, rendered at the centre, is filtered to nothing (2600 Hz {farInBand:0.0000}, 600 Hz {atCentre2:0.0000})",
              farInBand < 0.002 AndAlso atCentre2 < 0.002)
        ' 14027000 is 2000 Hz above the stage's 14025000, matching its +2000. The two reads let
        ' the glide finish.
        rx.VfoHz = 14027000L ' tune by 2 kHz, as you would by ear
        far.Read(a, 0, a.Length)
        far.Read(a, 0, a.Length)
        Check("receiver: the VFO moved onto it — it sounds on the centre",
              Goertzel(a, 600.0, 44100) > 0.05 AndAlso Goertzel(a, 600.0, 44100) > 20.0 * Goertzel(a, 2600.0, 44100))
        rx.VfoHz = 14025000L
        Dim below As ISampleProvider = rx.CreateStage(New SineSource(600.0), 14025000L, -2000, 600.0)
        below.Read(a, 0, a.Length)
        below.Read(a, 0, a.Length)
        Check("receiver: a voice 2 kHz below the VFO is filtered to nothing",
              Goertzel(a, 600.0, 44100) < 0.002)
        ' This mirrors the case above, 2000 Hz below.
        rx.VfoHz = 14023000L ' tune 2 kHz down, as you would by ear
        below.Read(a, 0, a.Length)
        below.Read(a, 0, a.Length)
        Check("receiver: tuning down onto it — it sounds on the centre",
              Goertzel(a, 600.0, 44100) > 0.05)
        ' S-meter: with the band open and wide, the receiver reads the strength
        ' of the signal into the passband — a sine of amplitude 0.5 on the
        ' centre reads 0.5 — and visibly less for a station off to the side.
        rx.VfoHz = 14025000L
        ' The meter methods are on ContestReceiverSampleProvider, hence the cast.
        Dim meter As ContestReceiverSampleProvider = TryCast(rx.CreateStage(New SineSource(600.0), 0L, 0, 0.0), ContestReceiverSampleProvider)
        meter.Read(a, 0, a.Length)
        ' This first peak covers the settling second and is thrown away.
        meter.TakeMeterPeak()
        meter.Read(a, 0, a.Length)
        Dim onCentre As Double = meter.TakeMeterPeak()
        Check($"S-meter: a sine of 0.5 on the passband centre reads 0.5 ({onCentre:0.000})",
              Math.Abs(onCentre - 0.5) < 0.03)
        Check("S-meter: a reading resets the peak", meter.TakeMeterPeak() = 0.0)

        Dim sideMeter As ContestReceiverSampleProvider = TryCast(rx.CreateStage(New SineSource(900.0), 0L, 0, 0.0), ContestReceiverSampleProvider)
        sideMeter.Read(a, 0, a.Length)
        sideMeter.TakeMeterPeak()
        sideMeter.Read(a, 0, a.Length)
        Dim reading As Double = sideMeter.TakeMeterPeak()
        ' The 900 Hz tone sits 300 Hz above the 600 Hz centre. The expected reading is 0.5 scaled
        ' by the filter gain there, and staying below 0.45 requires that gain to be under 0.9.
        Dim sideGain As Double = rx.PassbandGain(300.0, 44100)
        Check($"S-meter: 300 Hz off at BW 500 reads the filter's share ({reading:0.000} vs 0.5 × {sideGain:0.00})",
              Math.Abs(reading - 0.5 * sideGain) < 0.05 AndAlso reading < 0.45)
        ' What one hears is what one meters: a tone keyed on and off still
        ' reads the same, over the longer windows of a band's traffic.
        Dim keyedMeter As ContestReceiverSampleProvider = TryCast(rx.CreateStage(New KeyedSineSource(600.0, 2205), 0L, 0, 0.0), ContestReceiverSampleProvider)
        keyedMeter.Read(a, 0, a.Length)
        keyedMeter.TakeMeterPeak()
        keyedMeter.Read(a, 0, a.Length)
        Dim keyedReading As Double = keyedMeter.TakeMeterPeak()
        Check($"S-meter: a keyed tone (50 ms on, 50 ms off) still peaks at its amplitude ({keyedReading:0.000})",
              Math.Abs(keyedReading - 0.5) < 0.05)

        ' The noise floor, always on the waterfall: with the AF volume at 0.8,
        ' the needle reads the noise's share of the filter; turned down, the
        ' reading stays where it was.
        Dim bandNoiseType = GetType(ClassContestBandAudio).GetNestedType("BandNoiseProvider",
                                                                         System.Reflection.BindingFlags.NonPublic)
        Dim n As Object = Activator.CreateInstance(bandNoiseType, True)
        bandNoiseType.GetProperty("BedGain").SetValue(n, 1.0F)
        bandNoiseType.GetProperty("Volume").SetValue(n, 0.8F)
        bandNoiseType.GetProperty("BandwidthHz").SetValue(n, 500)
        ' QRN and QRM are off, so the meter sees only the floor.
        bandNoiseType.GetProperty("QrnEnabled").SetValue(n, False)
        bandNoiseType.GetProperty("QrmEnabled").SetValue(n, False)
        Dim nRead = bandNoiseType.GetMethod("Read")
        Dim takeMeter = bandNoiseType.GetMethod("TakeMeterPower", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        nRead.Invoke(n, New Object() {a, 0, a.Length}) ' settle
        ' This discards the power gathered during the settling read.
        takeMeter.Invoke(n, Nothing)
        nRead.Invoke(n, New Object() {a, 0, a.Length})
        nRead.Invoke(n, New Object() {a, 0, a.Length})
        ' This reading is a mean square. For a sine of amplitude A that is A²/2, so the messages
        ' turn it back with sqrt(2 × power): for example 0.0008 gives 0.04.
        Dim loudNoise As Double = CDbl(takeMeter.Invoke(n, Nothing))
        bandNoiseType.GetProperty("Volume").SetValue(n, 0.2F) ' the knob turned way down
        nRead.Invoke(n, New Object() {a, 0, a.Length})
        nRead.Invoke(n, New Object() {a, 0, a.Length})
        Dim quietNoise As Double = CDbl(takeMeter.Invoke(n, Nothing))
        Check($"S-meter: the noise floor has power in the passband ({Math.Sqrt(2.0 * loudNoise):0.0000} as an amplitude)",
              loudNoise > 0.000001)
        ' The noise is random, so the 30% bound allows for fluctuation between seconds.
        Check($"S-meter: the AF volume does not move the noise reading ({quietNoise / loudNoise:0.00} of the loud reading)",
              Math.Abs(quietNoise - loudNoise) < 0.3 * loudNoise)
        ' The scale itself: S9 at −20 dB, 6 dB per S-unit, and invertible — the
        ' amplitude for an S-value reads back the same S.
        Dim sUnits As Func(Of Double, Double) = Function(amplitude As Double) ClassQsoContentGenerator.MeterSUnits(amplitude)
        ' Worked numbers from these expectations: 0.05 is about 6 dB under 0.1 and reads S3, and
        ' 0.0794 is 2 dB under and reads S7. 1.0 is 20 dB over and reads 29, shown as "S9+20".
        ' 0.001 would fall below S0 and clamps to 0.
        Check("S scale: the weakest caller reads S3, a solid one S7, S9 at −20 dB, full scale S9+20, nothing below S0",
              Math.Abs(sUnits(0.05) - 3.0) < 0.05 AndAlso Math.Abs(sUnits(0.0794) - 7.0) < 0.05 AndAlso
              Math.Abs(sUnits(0.1) - 9.0) < 0.001 AndAlso sUnits(1.0) = 29.0 AndAlso
              sUnits(0.001) = 0.0 AndAlso
              ClassQsoContentGenerator.SMeter(0.05) = "S3" AndAlso ClassQsoContentGenerator.SMeter(1.0) = "S9+20" AndAlso ClassQsoContentGenerator.SMeter(0.5) = "S9+14")
        Check("S scale: the inverse gives the amplitude back",
              Math.Abs(sUnits(ClassQsoContentGenerator.AmplitudeForSUnits(1.0)) - 1.0) < 0.001 AndAlso
              Math.Abs(sUnits(ClassQsoContentGenerator.AmplitudeForSUnits(17.0)) - 17.0) < 0.001)
        ' The needle at rest is its floor. From the noise meter's power (its
        ' amplitude squared over two is the mean square of the floor) to
        ' S-units: on the quiet band's measured floor the needle rests at S1,
        ' and a QRN crash four times the floor's power reads six S-units
        ' higher. Measured from a filtered render rather than constructed, so
        ' the filter's noise bandwidth and the S-unit scale are tied together —
        ' and the weakest caller, stacked on the noise, reads about S5.
        Dim referenceSigma As Double = ClassContestBandAudio.NoiseMeterAmplitude(loudNoise)
        Dim restS As Double = sUnits(referenceSigma)
        Check($"S-meter: the quiet band's floor rests at S1 (reads S{restS:0.0}; floor mean square {loudNoise:0.00000}, reference 0.0008)",
              restS > 0.5 AndAlso restS < 1.5)
        ' Four times the power doubles the amplitude, which is +6 dB, hence six units on this
        ' scale.
        Check("S-meter: a QRN crash at four times the floor's power lifts the needle by six S-units",
              Math.Abs(sUnits(ClassContestBandAudio.NoiseMeterAmplitude(4.0 * loudNoise)) - (restS + 6.0)) < 0.05)
        ' With a floor near the 0.0008 mean square named above, the floor amplitude is about 0.04.
        ' Powers add, so sqrt(0.05² + 0.04²) ≈ 0.064, about 4 dB under S9's 0.1, which reads near
        ' S5.
        Check("S-meter: the weakest caller over the floor reads about S5 — signal plus noise, as on a rig",
              Math.Abs(sUnits(Math.Sqrt(0.05 * 0.05 + referenceSigma * referenceSigma)) - 5.0) < 0.7)
        ' NOISE off means no noise of the field, "off" throughout: the needle
        ' reads zero, the hiss is gone from the audio.
        bandNoiseType.GetProperty("NoiseFloorEnabled").SetValue(n, False)
        ' One read and a discarded reading flush what was metered while the floor was still on.
        nRead.Invoke(n, New Object() {a, 0, a.Length})
        takeMeter.Invoke(n, Nothing)
        nRead.Invoke(n, New Object() {a, 0, a.Length})
        Dim noFloor As Double = CDbl(takeMeter.Invoke(n, Nothing))
        ' An amplitude of 0.0001 is well under the 0.001 that already clamps to S0.
        Check($"S-meter: NOISE off — the needle rests below S0 (filter residue {Math.Sqrt(2.0 * noFloor):0.0000000} as an amplitude)",
              Math.Sqrt(2.0 * noFloor) < 0.0001)
        ' A quiet band, read through the audio's own meter: the meter reads
        ' the band level, not what the ear hears.
        Using band As New ClassContestBandAudio()
            ' No StartNoise call has been made, so nothing has been metered.
            Check("S-meter: a quiet band audio reads zero", band.TakeMeterAmplitude() = 0F)
        End Using

    End Sub

    Private Sub TestQrmFollowsBandOpenness()
        ' QRM is a band of strong local stations, turned up and down by the
        ' band's openness like everything the antenna collects: at half
        ' openness they sit at half strength, in the audio and on the
        ' waterfall alike, on the same 0..1 scale the other band sliders use.
        Dim bandNoiseType = GetType(ClassContestBandAudio).GetNestedType("BandNoiseProvider",
                                                                         System.Reflection.BindingFlags.NonPublic)
        ' Each render replaces _rnd with Random(42), so full, half and dead level draw the same
        ' events and noise. Only then is the level the sole difference in the sample-by-sample
        ' comparison below.
        Dim rndField = bandNoiseType.GetField("_rnd", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        Dim spawn = bandNoiseType.GetMethod("StartQrmEvent", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        Dim read = bandNoiseType.GetMethod("Read")
        Dim carrier = bandNoiseType.GetMethod("QrmCarrier")
        Dim renderPair As Func(Of Integer, Single, (s As Single(), p As Double)) =
            Function(count As Integer, level As Single)
                Dim n As Object = Activator.CreateInstance(bandNoiseType, True)
                bandNoiseType.GetProperty("BedGain").SetValue(n, 1.0F)
                bandNoiseType.GetProperty("Volume").SetValue(n, 0.8F)
                bandNoiseType.GetProperty("BandwidthHz").SetValue(n, 500)
                bandNoiseType.GetProperty("QrnEnabled").SetValue(n, False)
                bandNoiseType.GetProperty("QrmEnabled").SetValue(n, True)
                rndField.SetValue(n, New Random(42)) ' the same draws, whatever the level
                For install As Integer = 1 To count
                    spawn.Invoke(n, New Object() {500F})
                Next
                ' The level is set after the events have started, so it must scale events already
                ' running.
                bandNoiseType.GetProperty("QrmLevel").SetValue(n, level)
                Dim s(16383) As Single
                read.Invoke(n, New Object() {s, 0, s.Length})
                Dim carrierHz As Double = CDbl(carrier.Invoke(n, Nothing))
                Return (s, carrierHz)
            End Function
        Dim gap As Double = 0.0        ' the deviation from exactly half
        Dim onSamples As Integer = 0   ' events carrying QRM, full level
        Dim carrierHolds As Boolean = True
        Dim deadSilent As Boolean = True
        ' Each render starts from a fresh instance with 1 to 12 events, so the loop covers growing
        ' event counts.
        For events As Integer = 1 To 12
            Dim full = renderPair(events, 1.0F)
            Dim half = renderPair(events, 0.5F)
            Dim dead = renderPair(events, 0.0F)
            ' At least one render must carry audible QRM, or half = 0.5 × full would pass on
            ' silence.
            If full.s.Max(Function(v As Single) Math.Abs(v)) > 0.001 Then onSamples += 1
            For i As Integer = 0 To full.s.Length - 1
                ' A tolerance of 1e-5 demands a plain linear scaling by the level, with no floor,
                ' curve or limiter on it.
                gap = Math.Max(gap, Math.Abs(half.s(i) - 0.5F * full.s(i)))
                ' Level 0 must be exactly zero, not merely quiet.
                If dead.s(i) <> 0.0F Then deadSilent = False
            Next
            ' The waterfall's carrier follows the level, too: at half strength
            ' the dial glides to the one spot halfway to the station.
            If full.p <= 0.0 OrElse Math.Abs(half.p - 0.5 * full.p) > 0.000001 OrElse dead.p <> 0.0 Then carrierHolds = False
        Next
        Check($"QRM level: half open plays every QRM sample at half strength ({onSamples} of 12 events in the filter, worst deviation {gap:0.0000000})",
              onSamples > 0 AndAlso gap < 0.00001)
        Check("QRM level: the waterfall's carrier follows the level too (half at 0.5, none at 0)", carrierHolds)
        Check("QRM level: a dead band (0) has no QRM in the audio", deadSilent)
        ' NaN counts as a dead band, and values outside 0..1 clamp.
        Check("QRM level: the band's openness as an amplitude share (0.82 → 0.82, dead → 0, clamped to 0..1)",
              Math.Abs(ClassArenaPropagation.QrmLevelFor(0.82) - 0.82F) < 0.0001 AndAlso ClassArenaPropagation.QrmLevelFor(0.0) = 0.0F AndAlso
              ClassArenaPropagation.QrmLevelFor(1.7) = 1.0F AndAlso ClassArenaPropagation.QrmLevelFor(-0.2) = 0.0F AndAlso ClassArenaPropagation.QrmLevelFor(Double.NaN) = 0.0F)
        ' The knob is one: SetBandNoise carries it over (QRN and band level), a
        ' run's start has the band at its full share, and a band without BANDS
        ' leaves it there.
        Using band As New ClassContestBandAudio()
            band.StartNoise(False, 1.0F, True, True, False, False, True)
            band.SetBandNoise(1.5F, 0.4F, 0.3F)
            Dim softQrm As Single = band.QrmLevel
            band.SetBandNoise(1.5F, 0.4F, 1.0F)
            Dim adaptiveFull As Single = band.QrmLevel
            ' The level is set to 0.2 just before StartNoise, to show that a new run brings it
            ' back to 1.0.
            band.SetBandNoise(1.5F, 0.4F, 0.2F)
            band.StartNoise(False, 1.0F, True, True, False, False, True)
            Dim resetFull As Single = band.QrmLevel
            Check($"QRM level: SetBandNoise carries it ({softQrm:0.00}), without BANDS it is full ({adaptiveFull:0.00}), a new run starts full ({resetFull:0.00})",
                  Math.Abs(softQrm - 0.3F) < 0.0001 AndAlso adaptiveFull = 1.0F AndAlso resetFull = 1.0F)
        End Using
    End Sub

    Private Sub TestArenaNoiseStrength()
        Using band As New ClassContestBandAudio()
            band.StartNoise(False, 1.0F, False, True, False, False, True)
            Dim output = band.HeadlessOutput
            ' _bandAgc is private, so it is read by name.
            Dim agc As BandAgcController = GetField(Of BandAgcController)(band, "_bandAgc")
            Dim noiseBuffer As Single() = New Single(44099) {}
            ' Readings at the same state, over a second of the noise's own
            ' random draws in between: measured noise seconds fluctuate, so the
            ' comparisons below stand on the transfer function, not on a
            ' reading's exactness.
            Dim rms As Func(Of Double) = Function()
                                             ' The first second and its reading are discarded, so
                                             ' the level settles after each SetSounding.
                                             output.Read(noiseBuffer, 0, noiseBuffer.Length)
                                             output.TakeMeterPower() ' settle (first phase gap: none)
                                             Dim sum As Double = 0.0
                                             ' Fifty one-second readings are averaged, because a
                                             ' single second of random noise fluctuates too much
                                             ' for the bounds below.
                                             For block As Integer = 1 To 50
                                                 output.Read(noiseBuffer, 0, noiseBuffer.Length)
                                                 sum += output.TakeMeterPower()
                                             Next
                                             Return sum / 50
                                         End Function
            Dim idle As Double = rms()
            ' Well above S3, the needle jumps to its new position before the
            ' filter follows and the hiss falls: each reading comes once the
            ' jump is done.
            agc.SetSounding("station", CSng(ClassQsoContentGenerator.AmplitudeForSUnits(3.0)))
            Dim s3 As Double = rms()
            agc.SetSounding("station", CSng(ClassQsoContentGenerator.AmplitudeForSUnits(9.0)))
            Dim s9 As Double = rms()
            agc.SetSounding("station", CSng(ClassQsoContentGenerator.AmplitudeForSUnits(19.0)))
            Dim s9p10 As Double = rms()
            agc.SetSounding("station", CSng(ClassQsoContentGenerator.AmplitudeForSUnits(29.0)))
            Dim s9p20 As Double = rms()
            ' A weak caller holds the idle noise: the RF-gain curve bottoms out
            ' exactly as if nothing were heard.
            Check($"noise AGC: a weak S3 keeps the idle noise ({s3 / idle:0.00} of idle)",
                  idle > 0.001 AndAlso s3 > idle * 0.85 AndAlso s3 < idle * 1.15)
            ' Every 10 dB over S9 lowers the hiss by about 10 dB — while S9
            ' itself keeps the full noise gain.
            Check($"noise AGC: S9+10 and S9+20 each lower the rendered hiss by about 10 dB (S9 {s9 / idle:0.000}, +10 {s9p10 / idle:0.000}, +20 {s9p20 / idle:0.000} of idle)",
                  s9p10 < s9 * 0.4 AndAlso s9p10 > s9 * 0.25 AndAlso
                  s9p20 < s9p10 * 0.4 AndAlso s9p20 > s9p10 * 0.25)
            ' The floor: at S9+20 the band's noise does not quite die — a small
            ' hiss stays, about 26 dB under the open noise.
            Check($"noise AGC: S9+20 keeps a small nonzero floor, about 26 dB below idle ({20.0 * Math.Log10(s9p20 / idle):0.0} dB)",
                  s9p20 > idle * 0.04 AndAlso s9p20 < idle * 0.065)
        End Using
    End Sub

    Private Sub TestArenaWaterfall()
        ' The context current on entry is restored in Finally, whatever the waterfall tests set,
        ' even when one of them throws.
        Dim previousContext As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current
        Try
            TestArenaWaterfallKeying()
            TestArenaWaterfallCore()
        Finally
            System.Threading.SynchronizationContext.SetSynchronizationContext(previousContext)
        End Try
    End Sub

    ' The demo host's contest pick: it lists every contest the menu offers,
    ' resolves each one to the Arena behaviour it calls for, and resolves
    ' nothing for an unknown id — so trying out the contest contexts from the
    ' demo menu, the WPX 0NN and the Pile-Up 5NN among them, keeps working.
    Private Sub TestDemoContestMenu()
        ' With ?. an id that resolves to Nothing compares as Nothing, which makes All fail.
        Check("demo menu: every contest on the menu resolves to an Arena contest (Pile-Up 5NN included) and CQ WW is the default",
              ClassSimHostController.DemoContests.All(Function(c As ClassSimHostController.DemoContest) ClassSimHostController.ResolveDemoContest(c.Id)?.Id = c.Id) AndAlso
                  ClassSimHostController.ResolveDemoContest("nosuch") Is Nothing AndAlso
                  ClassSimHostController.DemoContests.Any(Function(c As ClassSimHostController.DemoContest) c.Id = "cqww") AndAlso
                  ClassSimHostController.DemoContests.All(Function(c As ClassSimHostController.DemoContest) c.Name.Length > 0 AndAlso c.Hint.Length > 0))
        ' The menu frame — start, active contest and entries in one atomic
        ' blob — round-trips through the wire encoding, and a truncated blob
        ' is refused like every other frame.
        Dim entries As List(Of (Id As String, Name As String, Hint As String)) =
            ClassSimHostController.DemoContests.Select(Function(c As ClassSimHostController.DemoContest) (c.Id, c.Name, c.Hint)).ToList()
        Dim packed As Byte() = CW1.ClassScopeSweepFrame.PackDemoMenu("wpx", entries)
        Dim unpacked As (contestId As String, contests As List(Of (Id As String, Name As String, Hint As String)))? =
            CW1.ClassScopeSweepFrame.UnpackDemoMenu(packed)
        ' The first byte must be 9. Entries are compared in order as "Id|Name|Hint" strings.
        Check("demo menu: the TagDemoMenu frame round-trips with the active contest and every entry",
              packed(0) = 9 AndAlso unpacked IsNot Nothing AndAlso unpacked.Value.contestId = "wpx" AndAlso
              unpacked.Value.contests.Count = entries.Count AndAlso
              unpacked.Value.contests.Select(Function(c) c.Id & "|" & c.Name & "|" & c.Hint).SequenceEqual(entries.Select(Function(c) c.Id & "|" & c.Name & "|" & c.Hint)))
        ' New Byte(n − 3) has n − 2 elements, so the copy drops the last two bytes.
        Dim cut As Byte() = New Byte(packed.Length - 3) {}
        Array.Copy(packed, cut, cut.Length)
        Check("demo menu: a truncated frame is refused, an empty menu is not",
              CW1.ClassScopeSweepFrame.UnpackDemoMenu(cut) Is Nothing AndAlso
              CW1.ClassScopeSweepFrame.UnpackDemoMenu(CW1.ClassScopeSweepFrame.PackDemoMenu("", New List(Of (Id As String, Name As String, Hint As String)))).Value.Item2.Count = 0)
    End Sub

End Module
End Namespace
