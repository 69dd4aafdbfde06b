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

End Module
