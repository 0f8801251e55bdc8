Public Class FlowTests

    <Fact>
    Public Sub GotoSkipsToTarget()
        Dim code() As Integer = {
            2, 7,                 ' 0: goto 7
            23, 5, 0, 0, 35,      ' 2: print "skipped"
            23, 5, 1, 0, 35,      ' 7: print "reached"
            0}                    ' 12: end
        Assert.Equal("reached" & vbCrLf, RunProgram(code, {"skipped", "reached"}))
    End Sub

    <Fact>
    Public Sub GosubReturnsAfterCall()
        Dim code() As Integer = {
            5, 8,                 ' 0: gosub 8
            23, 5, 1, 0, 35,      ' 2: print "back"
            0,                    ' 7: end
            23, 5, 0, 0, 35,      ' 8: print "sub"
            6}                    ' 13: return
        Assert.Equal("sub" & vbCrLf & "back" & vbCrLf, RunProgram(code, {"sub", "back"}))
    End Sub

    <Fact>
    Public Sub IntIfRunsThenOrSkips()
        Dim code() As Integer = {
            1, 0, 11, 4, 0, 0,                           ' 0: x = 4
            11, 0, 24, 2, 0, 0, 0, 2, 11, 3, 0, 0, 0,    ' 6: if x > 3 (else 24)
            23, 5, 0, 0, 35,                             ' 19: print "big"
            11, 0, 42, 2, 0, 0, 0, 0, 11, 3, 0, 0, 0,    ' 24: if x = 3 (else 42)
            23, 5, 1, 0, 35,                             ' 37: print "three"
            0}                                           ' 42: end
        Assert.Equal("big" & vbCrLf, RunProgram(code, {"big", "three"}))
    End Sub

    <Fact>
    Public Sub FloatIfTakesElse()
        Dim code() As Integer = {
            25, 0, 18, 0, 0, 0,                          ' 0: f = 3.5
            14, 0, 25, 19, 0, 0, 0, 1, 18, 1, 0, 0, 0,   ' 6: if f < 2.5 (else 25)
            23, 5, 0, 0, 35,                             ' 19: print "lt"
            0,                                           ' 24: end
            23, 5, 1, 0, 35,                             ' 25: print "ge"
            0}                                           ' 30: end
        Assert.Equal("ge" & vbCrLf, RunProgram(code, {"lt", "ge"}, {3.5F, 2.5F}))
    End Sub

    <Fact>
    Public Sub ForNextCountsOneToThree()
        Dim code() As Integer = {
            16, 11, 1, 0, 0, 0, 0, 11, 3, 0, 0, 11, 1, 0, 0, 23, ' 0: for i = 1 to 3 step 1 (exit 23)
            23, 2, 0, 0, 35,                                     ' 16: print i
            17, 5,                                               ' 21: next (header at 5)
            0}                                                   ' 23: end
        Assert.Equal("1" & vbCrLf & "2" & vbCrLf & "3" & vbCrLf, RunProgram(code))
    End Sub

    <Fact>
    Public Sub SelectMatchesCaseOrFallsToElse()
        Dim code() As Integer = {
            1, 0, 11, 2, 0, 0,        ' 0: x = 2
            5, 17,                    ' 6: gosub 17
            1, 0, 11, 7, 0, 0,        ' 8: x = 7
            5, 17,                    ' 14: gosub 17
            0,                        ' 16: end
            108, 2, 0, 0, 0,          ' 17: select x
            111, 11, 1, 0, 0, 34,     ' 22: case 1 (else 34)
            23, 5, 0, 0, 35,          ' 28: print "one"
            6,                        ' 33: return
            111, 11, 2, 0, 0, 46,     ' 34: case 2 (else 46)
            23, 5, 1, 0, 35,          ' 40: print "two"
            6,                        ' 45: return
            112,                      ' 46: case else
            23, 5, 2, 0, 35,          ' 47: print "other"
            6}                        ' 52: return
        Assert.Equal("two" & vbCrLf & "other" & vbCrLf, RunProgram(code, {"one", "two", "other"}))
    End Sub

    <Fact>
    Public Sub FunctionWithArgumentsReturnsValue()
        Dim code() As Integer = {
            23, 70, 18, 15, 2, 11, 7, 0, 0, 2, 11, 3, 0, 0, 0, ' 0: print f(7, 3) (func 18, resume 15)
            0, 35,                                             ' 15: (print) assign, newline
            0,                                                 ' 17: end
            18, 2, 0, 0,                                       ' 18: func f(a, b)
            20, 2, 0, 0, 2, 1, 2, 0}                           ' 22: endfunc, result a - b
        Assert.Equal("4" & vbCrLf, RunProgram(code))
    End Sub

    ''' <summary>
    ''' The float FOR loop runs in a called function, so its exits must move the function's
    ''' position, not the main program's. The if is a guard that ends the loop at n = 10 otherwise.
    ''' </summary>
    <Fact>
    Public Sub FloatForExitsInsideFunction()
        Dim code() As Integer = {
            23, 70, 8, 5, 0, 0, 35,                          ' 0: print f() (func 8, resume 5)
            0,                                               ' 7: end
            18, 1, 1, 0,                                     ' 8: func f
            67, 18, 0, 0, 0, 0, 0, 18, 1, 0, 0, 18, 0, 0, 0, 52, ' 12: for g = 1.0 to 3.0 step 1.0 (exit 52)
            1, 0, 2, 0, 0, 11, 1, 1, 0,                      ' 28: n = n + 1
            11, 0, 52, 2, 0, 0, 0, 4, 11, 9, 0, 0, 0,        ' 37: if n <= 9 (else 52)
            68, 17,                                          ' 50: next (header at 17)
            20, 2, 0, 0, 0}                                  ' 52: endfunc, result n
        Assert.Equal("3" & vbCrLf, RunProgram(code, Nothing, {1.0F, 3.0F}))
    End Sub

    ''' <summary>
    ''' A select that no case matches, with no case else, run 60 times: each pass must take its
    ''' level off the select stack, whose slots go up to 50.
    ''' </summary>
    <Fact>
    Public Sub UnmatchedSelectInLoopLeavesNoLevel()
        Dim code() As Integer = {
            108, 2, 0, 0, 0,                              ' 0: select i0
            111, 11, -1, 0, 0, 11,                        ' 5: case -1 (else 11)
            1, 0, 2, 0, 0, 11, 1, 1, 0,                   ' 11: i0 = i0 + 1
            11, 0, 35, 2, 0, 0, 0, 1, 11, 60, 0, 0, 0,    ' 20: if i0 < 60 (else 35)
            2, 0,                                         ' 33: goto 0
            23, 2, 0, 0, 35,                              ' 35: print i0
            0}                                            ' 40: end
        Assert.Equal("60" & vbCrLf, RunProgram(code))
    End Sub

End Class
