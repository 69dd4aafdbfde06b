Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports CW1

''' <summary>The QRM stranger of a DX Arena run: a station that comes onto the user's frequency,
''' listens for an answer and leaves, through the caller pool the session runs.</summary>
Public Class ArenaQrmTests

    Private Const UserHz As Long = 14025000L

    ''' <summary>The job: with QRM on, a stranger opens on the user's frequency; a QSY sent into its
    ''' gap makes it apologize and leave.</summary>
    <Fact>
    Public Sub StrangerOpensOnTheUserFrequencyAndLeavesOnQsy()
        Dim log As New List(Of String)
        Using cts As New CancellationTokenSource(), audio As New ClassContestBandAudio() With {.VfoHz = UserHz}
            Dim pool = NewPool(cts.Token, audio, log)
            Dim episode = pool.RunQrmEpisodeAsync()
            Assert.True(WaitFor(Function() Lines(log, "RXh (QRM DL1QRM): ") > 0), String.Join(vbLf, log))
            Dim placed = Regex.Match(String.Join(vbLf, log), "OP QRM DL1QRM  ([+-]?\d+) HZ  S")
            Assert.True(placed.Success AndAlso Math.Abs(CInt(placed.Groups(1).Value)) <= 300, String.Join(vbLf, log))

            Assert.True(WaitFor(Function() Not Transmitting(pool)))
            pool.OnUserTxStateChanged(True)
            pool.OnUserTxStateChanged(False)
            pool.HandleUserOverAsync(QsoUserActionKind.Qsy, "QSY QSY").Wait(5000)

            Assert.True(episode.Wait(10000), String.Join(vbLf, log))
            Assert.Contains(log, Function(l) l.StartsWith("RXh (QRM DL1QRM): SRI"))
            Assert.Null(EpisodeOf(pool))
        End Using
    End Sub

    ''' <summary>A CQ keyed over the stranger's over is lost on it (it is deaf under the user's CQ)
    ''' and it sends again; the same CQ in its gap tells it the frequency is in use, and it moves on.</summary>
    <Fact>
    Public Sub StrangerIsDeafUnderTheUserCqAndMovesOnFromOneInItsGap()
        For Each covered In {True, False}
            Dim log As New List(Of String)
            Using cts As New CancellationTokenSource(), audio As New ClassContestBandAudio() With {.VfoHz = UserHz}
                Dim pool = NewPool(cts.Token, audio, log)
                pool.CallersSilenced = True
                Dim episode = pool.RunQrmEpisodeAsync()
                Assert.True(WaitFor(Function() Transmitting(pool)))
                If covered Then pool.OnUserTxStateChanged(True)
                Assert.True(WaitFor(Function() Not Transmitting(pool)))
                If Not covered Then pool.OnUserTxStateChanged(True)
                pool.OnUserTxStateChanged(False)
                pool.HandleUserOverAsync(QsoUserActionKind.Cq, "").Wait(5000)

                If covered Then
                    Assert.True(WaitFor(Function() Lines(log, "RXh (QRM DL1QRM): ") >= 2), String.Join(vbLf, log))
                    Assert.DoesNotContain(log, Function(l) l.Contains("MOVES ON"))
                Else
                    Assert.True(episode.Wait(10000), String.Join(vbLf, log))
                    Assert.Contains(log, Function(l) l.Contains("QRM DL1QRM HEARD THE FREQUENCY IN USE"))
                    Assert.Equal(1, Lines(log, "RXh (QRM DL1QRM): "))
                End If
                cts.Cancel()
                episode.Wait(5000)
            End Using
        Next
    End Sub

    ''' <summary>A pool on the user's frequency with QRM on, its log lines as "tag text", and a fast
    ''' stranger as the only bystander.</summary>
    Private Shared Function NewPool(ct As CancellationToken, audio As ClassContestBandAudio, log As List(Of String)) As ClassContestCallerPool
        Return New ClassContestCallerPool(
            New ContestPoolConfig With {.UserCall = "DL2CC", .MaxVoices = 2, .Vfo = New ClassArenaVfo(UserHz), .QrmEnabled = True, .QrmHeavy = True},
            audio, ct, Function() New QsoPersona With {.Callsign = "DL1QRM", .Wpm = 60},
            Nothing,
            Sub(tag, text)
                SyncLock log
                    log.Add(tag & " " & text)
                End SyncLock
            End Sub,
            Nothing, Nothing, Nothing)
    End Function

    Private Shared Function Lines(log As List(Of String), start As String) As Integer
        SyncLock log
            Return log.Where(Function(l) l.StartsWith(start)).Count()
        End SyncLock
    End Function

    Private Shared Function EpisodeOf(pool As ClassContestCallerPool) As Object
        Return GetType(ClassContestCallerPool).GetField("_qrmEpisode", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(pool)
    End Function

    Private Shared Function Transmitting(pool As ClassContestCallerPool) As Boolean
        Dim ep = EpisodeOf(pool)
        Return ep IsNot Nothing AndAlso CBool(ep.GetType().GetField("Transmitting").GetValue(ep))
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.UtcNow.AddSeconds(10)
        While DateTime.UtcNow < deadline
            If condition() Then Return True
            Thread.Sleep(10)
        End While
        Return condition()
    End Function

End Class
