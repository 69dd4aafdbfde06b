Imports System.IO

Namespace CW1
    ' Recommends whether Hamlib should treat VFO A/B as real rig VFOs (VFO mode)
    ' for a given rig model. The answer comes from the model's caps dump in the
    ' bundled Hamlib ("rigctl -m <model> -u").
    Public Class ClassHamlibVfoModeAdvisor

        Public Structure Recommendation
            Public VfoMode As Boolean
            Public Reason As String
        End Structure

        ' Hamlib model number of the FlexRadio 6xxx (SmartSDR CAT). This model is
        ' answered directly, without running rigctl.
        Private Const FlexRadio6xxxModel As Integer = 2036

        Private Const RigctlTimeoutMs As Integer = 5000

        ' Pure decision over rigctl's "-u" dump: the line "Targetable features:"
        ' lists the features Hamlib can target directly; FREQ among them means
        ' VFO B's frequency can be set directly -> VFO mode. Without that line,
        ' or without caps text, nothing is recommended.
        Friend Shared Function RecommendFromCaps(modelId As Integer, capsText As String) As Recommendation?
            ' This check comes before the empty-caps test, so the "" passed for FlexRadio still
            ' gets an answer.
            If modelId = FlexRadio6xxxModel Then
                Return New Recommendation With {
                    .VfoMode = False,
                    .Reason = "FlexRadio (SmartSDR CAT): VFO B is read only while a split slice exists"}
            End If
            If String.IsNullOrWhiteSpace(capsText) Then Return Nothing
            For Each line In capsText.Split(ControlChars.Lf, StringSplitOptions.RemoveEmptyEntries)
                ' Trim also drops the CR left by splitting CRLF output on LF.
                Dim trimmed = line.Trim()
                ' Only the first "Targetable features:" line decides.
                If trimmed.StartsWith("Targetable features:", StringComparison.OrdinalIgnoreCase) Then
                    ' "Targetable features: FREQ MODE" gives {"FREQ","MODE"}, so VFO mode. A token
                    ' must equal FREQ exactly.
                    Dim features = trimmed.Substring("Targetable features:".Length) _
                        .Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    If features.Any(Function(f) String.Equals(f, "FREQ", StringComparison.OrdinalIgnoreCase)) Then
                        Return New Recommendation With {
                            .VfoMode = True,
                            .Reason = "Hamlib sets VFO B's frequency directly on this model"}
                    End If
                    ' A present line without FREQ, even an empty list, still advises against VFO
                    ' mode.
                    Return New Recommendation With {
                        .VfoMode = False,
                        .Reason = "Hamlib reaches VFO B on this model only by switching VFOs"}
                End If
            Next
            Return Nothing
        End Function

        ' Runs the bundled rigctl's "-u" dump for <modelId> and recommends a VFO
        ' mode. Returns Nothing when the model id is not positive, the rigctl
        ' executable is missing, the caps give no answer, or rigctl fails/times out.
        Public Shared Async Function RecommendAsync(modelId As Integer,
                Optional rigctlPath As String = Nothing) As Task(Of Recommendation?)
            ' FlexRadio is answered before the id and executable checks, so it gets advice even
            ' without rigctl.
            If modelId = FlexRadio6xxxModel Then Return RecommendFromCaps(modelId, "")
            If modelId <= 0 Then Return Nothing
            Dim exePath = If(rigctlPath, ClassRigctldProcessManager.HamlibToolPath("rigctl"))
            If Not File.Exists(exePath) Then Return Nothing
            ' WaitForExit blocks for up to 5 s, so it runs off the caller's thread.
            Return Await Task.Run(Of Recommendation?)(Function()
                                                          Try
                                                              Dim psi As New ProcessStartInfo(exePath, $"-m {modelId} -u") With {
                                                                  .UseShellExecute = False,
                                                                  .CreateNoWindow = True,
                                                                  .RedirectStandardOutput = True,
                                                                  .RedirectStandardError = True,
                                                                  .WorkingDirectory = Path.GetDirectoryName(exePath)
                                                              }
                                                              Using p = Process.Start(psi)
                                                                  ' Stdout is read before waiting for exit, so a long
                                                                  ' caps dump can't fill the pipe and hold rigctl open
                                                                  ' until the timeout.
                                                                  Dim outTask = p.StandardOutput.ReadToEndAsync()
                                                                  ' Stderr is drained only so rigctl can't stall on a
                                                                  ' full pipe. Its text is never used.
                                                                  p.StandardError.ReadToEndAsync()
                                                                  If Not p.WaitForExit(RigctlTimeoutMs) Then
                                                                      ' The process may exit between the timeout and Kill,
                                                                      ' so a failed Kill is ignored. A timeout still
                                                                      ' yields no advice.
                                                                      Try
                                                                          p.Kill()
                                                                      Catch
                                                                      End Try
                                                                      Return Nothing
                                                                  End If
                                                                  ' WaitForExit returned True, so rigctl has exited.
                                                                  ' Result waits for the remaining stdout.
                                                                  Return RecommendFromCaps(modelId, outTask.Result)
                                                              End Using
                                                          Catch ex As Exception
                                                              ' Start, read or parse failures give no advice
                                                              ' instead of an exception.
                                                              Return Nothing
                                                          End Try
                                                      End Function).ConfigureAwait(False)
        End Function

    End Class
End Namespace
