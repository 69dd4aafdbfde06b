Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports CW1

''' <summary>
''' The N1MM+ link: the bridge (002_MorseRunnerStub, under the stand-in window manager of
''' stubs/user32) relays what N1MM+ sends to DX Arena's pipe server and reports its TX state back;
''' the installer puts the bridge in place of N1MM+'s Morse Runner.
''' </summary>
Public Class N1mmBridgeTests

    <Fact>
    Public Sub StubRelaysKeysAndCopyDataToThePipeAndReportsTx()
        Dim stubDir = StubOutputDir()
        Dim windowsDir = Path.Combine(Path.GetTempPath(), "openshack-windows-" & Guid.NewGuid().ToString("N"))
        Dim server = New ClassN1mmBridgeServer()
        Dim hello = New ManualResetEventSlim()
        Dim lines = New BlockingCollection(Of String)()
        AddHandler server.ClientConnected, Sub(radio) If radio = "r1" Then hello.Set()
        AddHandler server.CommandReceived, Sub(radio, verb, arg) lines.Add(verb & " " & arg)
        server.StartServer()
        Dim stub = StartProcess("mono", """" & Path.Combine(stubDir, "MorseRunnerStub.exe") & """ -r1", windowsDir)
        Try
            Assert.True(hello.Wait(20000), "the bridge did not say HELLO r1")
            Dim sender = Sub(args As String) Send(stubDir, windowsDir, args)
            sender("key F1 copy 32775 DL1ABC copy 32778 32 post 32771")
            Dim got = New List(Of String)()
            Dim line As String = Nothing
            While got.Count < 4 AndAlso lines.TryTake(line, 5000)
                got.Add(line)
            End While
            Assert.Equal({"KEY F1", "CALL DL1ABC", "WPM 32", "START CQWW"}, got.ToArray())

            server.SendTx(True)
            Thread.Sleep(300)
            Assert.Equal("1", Send(stubDir, windowsDir, "tx"))
            server.SendTx(False)
            Thread.Sleep(300)
            Assert.Equal("0", Send(stubDir, windowsDir, "tx"))
        Finally
            Try : Send(stubDir, windowsDir, "post 32797") : Catch : End Try
            If Not stub.WaitForExit(5000) Then stub.Kill()
            server.StopServer()
            Try : Directory.Delete(windowsDir, True) : Catch : End Try
        End Try
    End Sub

    <Fact>
    Public Sub InstallParksTheOriginalOnceAndTellsOutdatedFromInstalled()
        Dim dir = Path.Combine(Path.GetTempPath(), "openshack-n1mm-" & Guid.NewGuid().ToString("N"))
        Try
            Directory.CreateDirectory(dir)
            Assert.Equal(N1mmBridgeInstallState.UserDirNotFound, ClassN1mmBridgeInstaller.GetState(dir))
            Assert.NotEqual("", ClassN1mmBridgeInstaller.Install(dir))
            File.WriteAllText(Path.Combine(dir, "N1MM Logger.ini"), "[Settings]")
            Dim target = ClassN1mmBridgeInstaller.TargetPath(dir)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            Dim original = Text.Encoding.ASCII.GetBytes("another morse runner")
            File.WriteAllBytes(target, original)
            Assert.Equal(N1mmBridgeInstallState.NotInstalled, ClassN1mmBridgeInstaller.GetState(dir))

            Assert.Equal("", ClassN1mmBridgeInstaller.Install(dir))
            Assert.Equal(N1mmBridgeInstallState.Installed, ClassN1mmBridgeInstaller.GetState(dir))
            Assert.True(New FileInfo(target).Length >= 1000000)
            Using f = New FileStream(target, FileMode.Append)
                f.WriteByte(0)
            End Using
            Assert.Equal(N1mmBridgeInstallState.Outdated, ClassN1mmBridgeInstaller.GetState(dir))
            Assert.Equal("", ClassN1mmBridgeInstaller.Install(dir))
            Assert.Equal(N1mmBridgeInstallState.Installed, ClassN1mmBridgeInstaller.GetState(dir))
            Assert.Equal(original, File.ReadAllBytes(target & ".real"))
        Finally
            Try : Directory.Delete(dir, True) : Catch : End Try
        End Try
    End Sub

    ''' <summary>The stub's own build folder, where the stand-ins of stubs/ are built beside it.</summary>
    Private Shared Function StubOutputDir() As String
        Dim here = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim configuration = here.Parent.Name
        Dim root = here
        While Not Directory.Exists(Path.Combine(root.FullName, "002_MorseRunnerStub"))
            root = root.Parent
        End While
        Return Path.Combine(root.FullName, "002_MorseRunnerStub", "src", "bin", configuration)
    End Function

    Private Shared Function StartProcess(file As String, args As String, windowsDir As String) As Process
        Dim info = New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("OPENSHACK_WINDOWS_DIR") = windowsDir
        Return Process.Start(info)
    End Function

    ''' <summary>Runs the stand-in N1MM+ sender on the bridge's radio window; returns what it printed.</summary>
    Private Shared Function Send(stubDir As String, windowsDir As String, commands As String) As String
        Using p = StartProcess(Path.Combine(stubDir, "n1mm-sender"), """Morse Runner:  R1"" " & commands, windowsDir)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output.Trim()
        End Using
    End Function

End Class
