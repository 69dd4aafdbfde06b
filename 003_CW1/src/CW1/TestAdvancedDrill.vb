' Tests a prompt builder that returns space-separated groups drawn from a charset, with some
' characters taken from a separate weak pool. Every check goes through one lambda that counts
' passes and throws on the first failure. CheckGroups verifies each prompt's shape before the
' specific checks examine the groups it returns. A Random subclass fixed to one position makes the
' output deterministic, so exact prompts can be compared across calls, resets and pool changes.
Namespace CW1
Module TestAdvancedDrill

    ''' <summary>
    ''' 40 characters in all, so removing a five-character weak pool leaves 35 normal ones.
    ''' </summary>
    Private Const FullCharset As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/=?."

    Private Const Letters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>
    ''' Returns the same proportion of any range on every call. Only Next(Integer) is overridden.
    ''' Value 0 always gives 0; 0.999 with maxValue 40 gives Floor(39.96) = 39, the last index.
    ''' </summary>
    Private Class FixedRandom
        Inherits Random
        Private ReadOnly _value As Double

        Public Sub New(ByVal value As Double)
            _value = value
        End Sub

        Public Overrides Function [Next](ByVal maxValue As Integer) As Integer
            Return CInt(Math.Floor(_value * maxValue))
        End Function
    End Class

    Public Function RunTests() As String
        Dim passed = 0
        ' A failing check throws InvalidOperationException with its label, so passed counts every
        ' check made, including those inside CheckGroups.
        Dim Check As Action(Of Boolean, String) = Sub(ok As Boolean, label As String)
                                                      If ok Then passed += 1 Else Throw New InvalidOperationException(label)
                                                  End Sub
        ' These values are passed as the group length, with ten groups per prompt.
        Dim lowestRandomGroupCounts = New Integer() {2, 5, 10}
        For Each groupCount In lowestRandomGroupCounts
            Dim builder = New ClassAdvancedDrillPromptBuilder(New FixedRandom(0))
            Dim groups = CheckGroups(builder.Build("=", FullCharset, 10, groupCount), 10, groupCount,
                FullCharset, Check)
            Check(groups.All(Function(g) g.Count(Function(ch) ch = "="c) = 1),
                  "Single weak = only once per group")
            ' With a generator that always picks position 0, ten distinct groups can only come
            ' from state the builder carries between groups.
            Check(groups.Distinct().Count() = 10, "Context rotates even with a constant RNG")
        Next

        Dim fairRandomValues = New Double() {0, 0.999}
        For Each randomValue In fairRandomValues
            Dim builder = New ClassAdvancedDrillPromptBuilder(New FixedRandom(randomValue))
            Dim promptCount = 0, weakCount = 0
            For promptNumber = 1 To 50
                Dim groups = CheckGroups(builder.Build("ABCDE", FullCharset, 3, 5), 3, 5,
                    FullCharset, Check)
                For Each group In groups
                    promptCount += group.Length
                    weakCount += group.Count(Function(ch) "ABCDE".Contains(ch))
                    ' Checked after every group, so five-character groups must add 3, then 2, then
                    ' 3 weak characters, giving running totals 3, 5, 8 after 5, 10, 15 characters.
                    ' One builder serves all 50 prompts, so 750 characters give 375.
                    Check(weakCount = (promptCount + 1) \ 2,
                          "Session-wide actual 50% across odd groups and prompts")
                Next
            Next
            Check(weakCount = 375, "Exactly half of 750 characters are weak")
        Next

        Dim b = New ClassAdvancedDrillPromptBuilder(New FixedRandom(0))
        Dim weakDraws = New List(Of Char)
        Dim normalDraws = New List(Of Char)
        For drawNumber = 1 To 35
            Dim prompt = b.Build("ABCDE", FullCharset, 1, 2)
            ' First throws if a two-character prompt lacks a weak or a normal character, so each
            ' prompt must hold one of each.
            weakDraws.Add(prompt.First(Function(ch) "ABCDE".Contains(ch)))
            normalDraws.Add(prompt.First(Function(ch) Not "ABCDE".Contains(ch)))
        Next
        ' Each window of five draws, starting at 0, 5, … 30, must cover the whole weak pool before
        ' any repeat.
        For start = 0 To 30 Step 5
            Check(weakDraws.Skip(start).Take(5).Distinct().Count() = 5,
              "Weak pool coverage")
        Next
        Check(normalDraws.Distinct().Count() = 35,
              "Normal pool coverage before repeats")

        ' All characters in a group must be distinct for every pool, group count and length
        Dim allCharsets = New String() {FullCharset, Letters}

        For Each batchCharset In allCharsets
            ' "!?" lies outside both charsets, so CheckGroups fails if any of its characters
            ' appears.
            Dim allWeakPools = New String() {"=", "ABZ9=", "!?", batchCharset}
            For Each batchChar In allWeakPools
                Dim batchBuilder = New ClassAdvancedDrillPromptBuilder(New FixedRandom(0))
                ' One builder serves all 90 length and count pairs for a pool, so carried state
                ' must keep these rules.
                For batchSet = 2 To 10
                    For batchCount = 1 To 10
                        CheckGroups(batchBuilder.Build(batchChar, batchCharset, batchCount, batchSet),
                        batchCount, batchSet, batchCharset, Check)
                    Next
                Next
            Next
        Next


        ' Active drill state must survive changed values, start a fresh drill on Reset,
        ' and switch to an empty state when there is no drill.
        Dim resetBuilder = New ClassAdvancedDrillPromptBuilder(New FixedRandom(0))
        Dim firstDrill = resetBuilder.Build("ABCDE", FullCharset, 1, 5)
        Check(resetBuilder.Build("ABCDE", FullCharset, 1, 5) <> firstDrill,
              "Next prompt retains selection state")
        resetBuilder.Reset()
        ' FixedRandom(0) is deterministic, so equality shows Reset restores the initial state.
        Check(resetBuilder.Build("ABCDE", FullCharset, 1, 5) = firstDrill,
              "New drill resets quotas and bags")
        resetBuilder.Build("Z", Letters, 1, 5)
        Check(resetBuilder.Build("ABCDE", FullCharset, 1, 5) = firstDrill,
              "Changed pool resets state")
        Check(resetBuilder.Build("", FullCharset, 1, 5) = "", "No drill remains empty")

        Return $"{passed} passed, 0 failed. Advanced drill uniqueness, session balance, coverage, A-Z and reset."
    End Function

    ''' <summary>
    ''' Splits at single spaces, then checks the group count, each group's length, that no character
    ''' repeats within a group and that every character comes from the charset; returns the groups
    ''' for further checks.
    ''' </summary>
    Private Function CheckGroups(ByVal prompt As String,
                                 ByVal count As Integer,
                                 ByVal length As Integer,
                                 ByVal charset As String,
                                 ByVal check As Action(Of Boolean, String)) As String()
        Dim groups = prompt.Split(" "c)
        check(groups.Length = count, "Requested group count")
        For Each group In groups
            check(group.Length = length, "Requested group length")
            check(group.Distinct().Count() = length,
                  "No repeated character anywhere in a group")
            check(group.All(Function(ch) charset.Contains(ch)),
                  "Allowed character pool")
        Next
        Return groups
    End Function

End Module
End Namespace
