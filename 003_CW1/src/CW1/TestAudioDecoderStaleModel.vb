Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Reflection

Namespace CW1
''' <summary>
''' Self-verifying tests for the decoder's stale speed model
''' (FormAudioDecoder.StaleModelReadsDotsAsDashes and its use).
'''
''' The model that decodes the current code must be the one of the current
''' sender.  A model left over from another station behaves like a speed
''' change: its border between dots and dashes lies below the new sender's
''' dots, so the dots read as dashes.  Such a model is replaced by the current
''' clusters, as long as they are clearly separated and above Min WPM.  A model
''' whose border lies above the dots is kept, and a really slow station stays
''' under Min WPM.
''' </summary>
Module TestAudioDecoderStaleModel

    ''' <summary>
    ''' Private instance members only; a misspelt or renamed member makes GetField or GetMethod
    ''' return Nothing, and the call on it then throws.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Function RunTests() As String
        Dim savedContext As LicenseContext = LicenseManager.CurrentContext
        Dim Log As New System.Text.StringBuilder()
        Dim PassCount As Integer
        ' A failing check throws at once, so the later checks never run and the summary line is
        ' never written.
        Dim CheckPass As Action(Of Boolean, String) =
            Sub(ok As Boolean, message As String)
                If Not ok Then Throw New InvalidOperationException(message)
                PassCount += 1
                Log.AppendLine("PASS " & message)
            End Sub

        Try
            ' Restored in Finally, so a failing check does not leave the process in the
            ' design-time license context.
            LicenseManager.CurrentContext = New DesigntimeLicenseContext()

            ' Pure threshold tests with Min WPM 17.
            CheckPass(FormAudioDecoder.StaleModelReadsDotsAsDashes(50001, 85557, 85000, 207500, 17),
                   "RU1AQ live: a 50/86 ms model (border 68 ms) under his 85 ms dots is stale; unit 61 ms = 20 WPM")
            ' Border (66 + 209) / 2 = 137.5 ms, above the 85 ms dots.
            CheckPass(Not FormAudioDecoder.StaleModelReadsDotsAsDashes(66000, 209000, 85000, 207500, 17),
                   "A model whose border (137 ms) lies above the dots is kept")
            ' The clusters are clearly separated (255 / 85 = 3), but 1200 / 85 ms is about 14 WPM,
            ' under the minimum of 17.
            CheckPass(Not FormAudioDecoder.StaleModelReadsDotsAsDashes(50000, 85000, 85000, 255000, 17),
                   "A really slow station (85/255 ms, unit 85 ms = 14 WPM) stays under Min WPM")
            ' 200 / 120 is about 1.67, below the 2x separation.
            CheckPass(Not FormAudioDecoder.StaleModelReadsDotsAsDashes(50000, 85000, 120000, 200000, 17),
                   "Clusters less than 2x apart (long noise marks) do not replace the model")
            ' No model yet: the first clearly separated clusters may serve as
            ' the initial model, but not for a station under Min WPM.
            CheckPass(FormAudioDecoder.StaleModelReadsDotsAsDashes(0, 0, 80000, 180000, 17),
                   "16:54:18z live: an empty model takes the first clearly separated clusters (unit 50 ms = 24 WPM)")
            CheckPass(Not FormAudioDecoder.StaleModelReadsDotsAsDashes(0, 0, 85000, 255000, 17),
                   "An empty model still refuses a really slow station (unit 85 ms = 14 WPM)")

            ' End to end through the real decoder, once with a stale
            ' 50/86 ms model and once with no model at all.
            Dim decoded As String = DecodeMeasured(".-. ..- .---- .- --.-", 50001, 85557)
            ' Spaces are removed and only the end is compared, so spacing or earlier output in the
            ' buffer does not fail the check.
            CheckPass(decoded.Replace(" ", "").EndsWith("RU1AQ", StringComparison.Ordinal),
                   $"RU1AQ behind a stale 50/86 ms model decodes as RU1AQ (live: O O 0 M <CH>; got '{decoded.Trim()}')")
            decoded = DecodeMeasured(".-. ..- .---- .- --.-", 0, 0)
            CheckPass(decoded.Replace(" ", "").EndsWith("RU1AQ", StringComparison.Ordinal),
                   $"The same call with no speed model yet decodes as RU1AQ (an empty model reads every mark as a dash; got '{decoded.Trim()}')")
        Finally
            LicenseManager.CurrentContext = savedContext
        End Try

        ' "0 failed" is fixed text, since any failure has already thrown.
        Log.Insert(0, $"Audio Decoder stale speed model tests: {PassCount} passed, 0 failed.{vbCrLf}")
        Return Log.ToString()
    End Function

    ''' <summary>Feeds the code as measured timings into the real decoder's
    ''' timings list and runs the decoder's own timing step with a simulated
    ''' runtime state at the given speed model.</summary>
    Private Function DecodeMeasured(code As String, modelDotUs As Long, modelDashUs As Long) As String
        Using form As New FormAudioDecoder()
            ' This is the form's own list, so the timings added here are the ones the decoder
            ' reads.
            Dim timingList As List(Of ClassTiming) = GetValue(Of List(Of ClassTiming))(form, "LocalTimingList")
            Dim words() As String = code.Split(" "c)
            Dim index As Integer = 0

            ' Dashes of 210/220 ms, dots of 85 to 95 ms, element gaps of 35 ms
            ' and character gaps of 110 to 160 ms.
            For wi As Integer = 0 To words.Length - 1
                Dim word As String = words(wi)
                For i As Integer = 0 To word.Length - 1
                    Dim isDash As Boolean = word(i) = "-"c
                    timingList.Add(New ClassTiming() With {
                        .TimingType = 0,
                        .TimingMicroSeconds = If(isDash, 210000L + (index Mod 2) * 10000L, 85000L + (index Mod 3) * 5000L)
                    })
                    index += 1
                    ' Every element but the last of the code gets a following gap.
                    If wi <> words.Length - 1 OrElse i <> word.Length - 1 Then
                        timingList.Add(New ClassTiming() With {
                            .TimingType = 1,
                            .TimingMicroSeconds = If(i = word.Length - 1, 110000L + (wi Mod 3) * 25000L, 35000L)
                        })
                    End If
                Next
            Next

            ' Runtime state: the given speed model, Min/Max WPM 17/38 and
            ' 1.5 s since the last state change.
            SetValue(form, "LastDotLength", modelDotUs)
            SetValue(form, "LastDashLength", modelDashUs)
            SetValue(form, "_filterMinWpm", 17)
            SetValue(form, "_filterMaxWpm", 38)
            SetValue(form, "_ignoreFirstPause", False)
            SetValue(form, "_lastStateChangeTime", DateTime.UtcNow.AddSeconds(-1.5))
            SetValue(form, "_lastDetectorUtc", DateTime.UtcNow)

            For i As Integer = 1 To 3
                CallMethod(form, "DecodePendingTimings")
            Next

            Return GetValue(Of System.Text.StringBuilder)(form, "decodedBuffer").ToString()
        End Using
    End Function

    Private Function GetValue(Of T)(form As FormAudioDecoder, name As String) As T
        Return DirectCast(GetType(FormAudioDecoder).GetField(name, Flags).GetValue(form), T)
    End Function

    Private Sub SetValue(form As FormAudioDecoder, name As String, value As Object)
        GetType(FormAudioDecoder).GetField(name, Flags).SetValue(form, value)
    End Sub

    Private Sub CallMethod(form As FormAudioDecoder, name As String, ParamArray args() As Object)
        GetType(FormAudioDecoder).GetMethod(name, Flags).Invoke(form, args)
    End Sub

End Module
End Namespace
