Imports System.Text.RegularExpressions

' Many self-tests time keying and audio in real time: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Checks the report string that a first-commit self-test module returns.</summary>
Friend Module SelfTestReport

    ''' <summary>Fails, showing the module's own report, unless it reads 'N passed, 0 failed'.</summary>
    Friend Sub AssertPassed(report As String)
        Dim m = Regex.Match(If(report, ""), "(\d+)\s+passed,\s+(\d+)\s+failed")
        Assert.True(m.Success, "No 'N passed, M failed' in the report:" & vbLf & report)
        Assert.True(CInt(m.Groups(2).Value) = 0 AndAlso CInt(m.Groups(1).Value) > 0, report)
    End Sub

    ''' <summary>Runs the window messages until the condition holds or the time is up; True when it held.</summary>
    Friend Function Pump(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim clock = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < timeoutMs
            Windows.Forms.Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(10)
        End While
        Return condition()
    End Function

    ''' <summary>Pumps the window's messages until the probe gives a value or the time is up; the last value it gave.</summary>
    Friend Function PumpFor(probe As Func(Of String), timeoutMs As Integer) As String
        Dim value As String = Nothing
        Pump(Function()
                 value = probe()
                 Return Not String.IsNullOrEmpty(value)
             End Function, timeoutMs)
        Return value
    End Function

    ''' <summary>Mono's Windows Forms serves one GUI thread: the first that touches it. This thread is
    ''' started before any test runs (TestCollectionOrder), and the window tests that need its
    ''' message loop run their bodies on it, one at a time.</summary>
    Private ReadOnly _uiWork As New Collections.Concurrent.BlockingCollection(Of Action)()

    Friend Sub StartUiThread()
        Dim ui As New Threading.Thread(Sub()
                                           Using probe As New Windows.Forms.Control()
                                               probe.CreateControl()
                                           End Using
                                           Threading.SynchronizationContext.SetSynchronizationContext(New Windows.Forms.WindowsFormsSynchronizationContext())
                                           For Each work In _uiWork.GetConsumingEnumerable()
                                               work()
                                           Next
                                       End Sub) With {.IsBackground = True}
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
    End Sub

    ''' <summary>Runs a window test's body on the GUI thread; fails after the timeout.</summary>
    Friend Sub OnOwnUiThread(body As Action, Optional timeoutSeconds As Integer = 180)
        Dim failure As Exception = Nothing
        Dim done As New Threading.ManualResetEventSlim()
        _uiWork.Add(Sub()
                        Try
                            body()
                        Catch ex As Exception
                            failure = ex
                        Finally
                            done.Set()
                        End Try
                    End Sub)
        If Not done.Wait(timeoutSeconds * 1000) Then Throw New TimeoutException("the window test did not finish")
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

End Module
