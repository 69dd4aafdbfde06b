Imports System.IO

Namespace CW1
''' <summary>
''' Finds and starts Hamlib's tools: the bundled copies under Dependencies\hamlib on Windows, the
''' installed ones in /usr/bin elsewhere.
''' </summary>
Public Module ClassRigctldProcessManager

    ''' <summary>The path of a Hamlib tool ("rigctld", "rigctl").</summary>
    Public Function HamlibToolPath(toolName As String) As String
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dependencies", "hamlib", toolName & ".exe")
        End If
        Return Path.Combine("/usr/bin", toolName)
    End Function

    ''' <summary>Starts rigctld with the given arguments (e.g. "-m 1 -T 127.0.0.1 -t 4532").</summary>
    Public Function StartRigctld(arguments As String) As Process
        Dim exePath = HamlibToolPath("rigctld")
        Return Process.Start(New ProcessStartInfo(exePath, arguments) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .WorkingDirectory = Path.GetDirectoryName(exePath)})
    End Function

    ''' <summary>
    ''' The settings of "rigctld -L": each "token: ..." line is followed by a tab line with
    ''' "Default: x, Value: y"; the effective value is y. Range, Combo and String lines are skipped.
    ''' </summary>
    Public Function ParseEffectiveConfig(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim token As String = Nothing
        For Each line In If(text, "").Split({ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
            If Not line.StartsWith(vbTab) AndAlso Not line.StartsWith(" ") Then
                Dim colon = line.IndexOf(":"c)
                token = If(colon > 0, line.Substring(0, colon).Trim(), Nothing)
                Continue For
            End If
            Dim valueAt = line.IndexOf("Value:", StringComparison.Ordinal)
            If token IsNot Nothing AndAlso valueAt >= 0 AndAlso line.TrimStart().StartsWith("Default:") Then
                result(token) = line.Substring(valueAt + 6).Trim()
                token = Nothing
            End If
        Next
        Return result
    End Function

End Module
End Namespace
