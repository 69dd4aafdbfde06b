Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports CW1

''' <summary>
''' The DX Arena regression pieces (the one module TestDxArenaRegression, split over
''' TestDxArenaRegression[.N].vb in CW1/ and CwArena/): a piece's Test* methods run on the GUI
''' thread, and the first failed Check throws and fails the piece.
''' </summary>
Public Class ArenaRegressionTests

    <Fact>
    Public Sub MainPiece()
        RunPiece("")
    End Sub

    <Fact>
    Public Sub Piece13()
        RunPiece("13")
    End Sub

    ''' <summary>Runs the Test* methods that the piece's built files declare and that no other
    ''' method there calls; one that takes a Boolean runs with False and then True. An Async one
    ''' is awaited while the GUI thread pumps its messages.</summary>
    Private Shared Sub RunPiece(piece As String)
        Dim src = SourceDir()
        Dim notBuilt = File.ReadAllText(Path.Combine(src, "NotYetBuilt.props"))
        Dim fileName = "TestDxArenaRegression" & If(piece = "", "", "." & piece) & ".vb"
        Dim text = String.Join(vbLf, {"CW1", "CwArena"}.
            Where(Function(d) File.Exists(Path.Combine(src, d, fileName)) AndAlso Not notBuilt.Contains($"""{d}/{fileName}""")).
            Select(Function(d) File.ReadAllText(Path.Combine(src, d, fileName))))
        Dim entries = Regex.Matches(text, "Private (?:Async )?(?:Sub|Function) (Test\w+)\(").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value).
            Where(Function(n) Regex.Matches(text, "\b" & n & "\b").Count = 1).ToList()
        Assert.NotEmpty(entries)
        Dim regression = GetType(ClassContestArenaEngine).Assembly.GetType("CW1.TestDxArenaRegression", True)
        Const Members = BindingFlags.NonPublic Or BindingFlags.Static
        regression.GetField("_output", Members).SetValue(Nothing, New Text.StringBuilder())
        SelfTestReport.OnOwnUiThread(
            Sub()
                For Each name In entries
                    Dim method = regression.GetMethod(name, Members)
                    Dim runs = If(method.GetParameters().Length = 0, {New Object() {}}, {New Object() {False}, New Object() {True}})
                    For Each args In runs
                        Try
                            Dim running = TryCast(method.Invoke(Nothing, args), Task)
                            While running IsNot Nothing AndAlso Not running.IsCompleted
                                Windows.Forms.Application.DoEvents()
                                Threading.Thread.Sleep(2)
                            End While
                            running?.GetAwaiter().GetResult()
                        Catch ex As TargetInvocationException
                            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                        End Try
                    Next
                Next
            End Sub, 600)
    End Sub

    ''' <summary>003_CW1/src of the checkout the tests run from.</summary>
    Private Shared Function SourceDir() As String
        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(root.FullName, "003_CW1", "src"))
            root = root.Parent
        End While
        Return Path.Combine(root.FullName, "003_CW1", "src")
    End Function

End Class
