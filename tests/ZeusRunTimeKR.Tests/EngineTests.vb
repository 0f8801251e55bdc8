''' <summary>
''' Runs hand-assembled code-word programs through the real engine with RunProgram, then checks the
''' console box text or the globals left in EngineObj.prog. String and float literals come from the
''' pools passed with each run, indexed from 0, and prog is read right after the run that filled it.
''' </summary>
Public Class EngineTests

    <Fact>
    Public Sub PrintWritesTextAndComputedNumber()
        Dim code() As Integer = {
            23, 5, 0, 0, 35,                          ' print "Hello"
            23, 36, 33, 11, 6, 0, 11, 7, 3, 0, 0, 35, ' print 6 * 7
            0}                                        ' end
        Assert.Equal("Hello" & vbCrLf & "42" & vbCrLf, RunProgram(code, {"Hello"}))
    End Sub

    <Fact>
    Public Sub AssignmentsOfEachKindAndArrays()
        Dim code() As Integer = {
            1, 0, 11, 7, 0, 11, 3, 2, 11, 2, 3, 0,    ' i0 = (7 - 3) * 2, left to right
            25, 0, 18, 0, 0, 11, 2, 4, 0,             ' f0 = 1.5 / 2
            32, 0, 5, 0, 0, 5, 1, 1, 0,               ' s0 = "ab" & "cd"
            39, 4, 11, 2, 0, 0, 11, 99, 0, 0,         ' i4(2) = 99
            23, 2, 0, 0, 35,                          ' print i0
            23, 19, 0, 0, 35,                         ' print f0
            23, 23, 0, 0, 35,                         ' print s0
            23, 21, 4, 11, 2, 0, 0, 0, 35,            ' print i4(2)
            0}                                        ' end
        ' Left to right, (7 - 3) * 2 gives 8. Float literal 0, 1.5, over 2 gives 0.75, and string
        ' literals 0 and 1 join to abcd.
        Assert.Equal("8" & vbCrLf & "0.75" & vbCrLf & "abcd" & vbCrLf & "99" & vbCrLf, RunProgram(code, {"ab", "cd"}, {1.5F}))
        ' Element 2 of array i4 is found at integer global slot 6 (4 + 2), so the array lives in
        ' the flat intvarbs store.
        Assert.Equal(99, EngineObj.prog.intvarbs(6))
    End Sub

    <Fact>
    Public Sub StringFunctions()
        Dim code() As Integer = {
            32, 0, 41, 61, 5, 0, 0, 0, 11, 2, 0, 0, 11, 3, 0, 0, 0, 0, ' s0 = Mid$("abcdef", 2, 3)
            23, 41, 96, 23, 0, 0, 0, 0, 35,                       ' print UCase$(s0)
            23, 36, 33, 41, 60, 5, 0, 0, 0, 11, 1, 0, 0, 5, 1, 0, 0, 0, 0, 0, 35, ' print InStr("abcdef", 1, "de")
            0}                                                    ' end
        ' Mid$ from position 2 for 3 characters gives "bcd", upper-cased to "BCD". "de" starts at
        ' the fourth character of "abcdef", so InStr prints 4.
        Assert.Equal("BCD" & vbCrLf & "4" & vbCrLf, RunProgram(code, {"abcdef", "de"}))
    End Sub

    <Fact>
    Public Sub ParseValueTakesOneCharacterValueAtTheEnd()
        Dim code() As Integer = {
            23, 41, 104, 5, 0, 0, 0, 11, 1, 0, 0, 5, 1, 0, 0, 5, 2, 0, 0, 0, 35, ' print ParseValue("a=1&z=9", 1, "z=", "&")
            23, 41, 104, 5, 3, 0, 0, 11, 1, 0, 0, 5, 1, 0, 0, 5, 2, 0, 0, 0, 35, ' print ParseValue("a=1&z=", 1, "z=", "&")
            0}                                                                    ' end
        ' With "z=9" last, the value 9 is taken up to the end of the text. With "z=" last there is
        ' no value, and an empty line prints.
        Assert.Equal("9" & vbCrLf & vbCrLf, RunProgram(code, {"a=1&z=9", "z=", "&", "a=1&z="}))
    End Sub

    <Fact>
    Public Sub EndsWithIsTestedAtTheEndInEveryEvaluator()
        Dim code() As Integer = {
            23, 41, 102, 5, 0, 0, 0, 5, 1, 0, 0, 0, 35,           ' print EndsWith("abc", "c")
            32, 0, 41, 102, 5, 0, 0, 0, 5, 1, 0, 0, 0, 0,         ' s0 = EndsWith("abc", "c")
            25, 0, 41, 102, 5, 0, 0, 0, 5, 1, 0, 0, 0, 0,         ' f0 = EndsWith("abc", "c")
            1, 0, 41, 102, 5, 0, 0, 0, 5, 2, 0, 0, 0, 0,          ' i0 = EndsWith("abc", "a")
            23, 23, 0, 0, 35,                                     ' print s0
            23, 19, 0, 0, 35,                                     ' print f0
            23, 2, 0, 0, 35,                                      ' print i0
            0}                                                    ' end
        ' "abc" ends with "c", so print and the string, float and integer assignments each give 1,
        ' while the integer test with "a" gives 0.
        Assert.Equal("1" & vbCrLf & "1" & vbCrLf & "1" & vbCrLf & "0" & vbCrLf, RunProgram(code, {"abc", "c", "a"}))
    End Sub

    <Fact>
    Public Sub TimerCountsFromItsClear()
        Dim code() As Integer = {
            8, 11, 300, 0, 0,                  ' pause 300 ms
            135, 11, 1, 0, 0,                  ' clear timer 1
            41, 11, 100, 0, 0,                 ' sleep 100 ms
            1, 0, 135, 11, 1, 0, 0, 0, 0,      ' i0 = timer 1
            1, 1, 135, 11, 2, 0, 0, 0, 0,      ' i1 = timer 2 (from the start)
            0}                                 ' end
        RunProgram(code)
        ' Timer 1 is cleared after the 300 ms pause, so it reads only the 100 ms sleep; a bound
        ' under 300 catches a timer that was not cleared.
        Assert.InRange(EngineObj.prog.intvarbs(0), 100, 299)
        ' Timer 2 is never cleared and counts from the start, past 300 + 100 ms; 5000 leaves room
        ' for a slow run.
        Assert.InRange(EngineObj.prog.intvarbs(1), 400, 5000)
    End Sub

    <Fact>
    Public Sub BitsAreSetWrittenAndRead()
        Dim code() As Integer = {
            123, 0, 11, 3, 0, 0, 11, 1, 0, 0,                  ' bitset i0, bit 3, on
            131, 0, 11, 0, 0, 0, 11, 1, 0, 0,                  ' writebit i0, bit 0, on
            123, 0, 11, 3, 0, 0, 11, 0, 0, 0,                  ' bitset i0, bit 3, off
            1, 1, 132, 0, 11, 0, 0, 0, 0, 0,                   ' i1 = readbit(i0, bit 0)
            1, 2, 124, 11, 9, 0, 0, 11, 3, 0, 0, 0, 0,         ' i2 = bitget(9, bit 3)
            1, 3, 123, 11, 0, 0, 0, 11, 4, 0, 0, 11, 1, 0, 0, 0, 0, ' i3 = bitset(0, bit 4, on)
            0}                                                 ' end
        RunProgram(code)
        ' i0 goes 8 (bit 3), then 9 (bit 0), then 1 (bit 3 off). Bit 0 of 1 reads 1, bit 3 of 9
        ' (binary 1001) is 1, and bit 4 set in 0 gives 16.
        Assert.Equal({1, 1, 1, 16}, EngineObj.prog.intvarbs.Take(4).ToArray())
    End Sub

    <Fact>
    Public Sub IncAndDecOnEachKind()
        Dim code() As Integer = {
            125, 0, 125, 0, 126, 0,           ' inc i0, inc i0, dec i0
            25, 1, 125, 0, 0, 0,              ' f1 = inc f0
            32, 0, 5, 0, 0, 0,                ' s0 = "41"
            23, 125, 0, 0, 35,                ' print inc s0
            0}                                ' end
        Assert.Equal("42" & vbCrLf, RunProgram(code, {"41"}))
        ' i0 goes 1, 2, 1. inc f0 from its zero start puts 1.0 in f1, and inc on s0 both prints
        ' "42" and stores it back.
        Assert.Equal(1, EngineObj.prog.intvarbs(0))
        Assert.Equal(1.0F, EngineObj.prog.floatvarbs(1))
        Assert.Equal("42", EngineObj.prog.stringvarbs(0))
    End Sub

    <Fact>
    Public Sub FloatBitsGoThroughAnInteger()
        Dim code() As Integer = {
            140, 0, 18, 0, 0, 0,              ' fromfloat i0, 1.5
            25, 0, 139, 2, 0, 0, 0, 0, 0,     ' f0 = tofloat(i0)
            0}                                ' end
        RunProgram(code, Nothing, {1.5F})
        ' &H3FC00000 is the IEEE 754 single-precision bit pattern of 1.5, and tofloat turns it
        ' back into 1.5 unchanged.
        Assert.Equal(&H3FC00000, EngineObj.prog.intvarbs(0))
        Assert.Equal(1.5F, EngineObj.prog.floatvarbs(0))
    End Sub

    <Fact>
    Public Sub ClipboardTextComesBack()
        Dim code() As Integer = {
            127, 5, 0, 0, 0,                  ' clipset "zeus clip"
            32, 0, 128, 0, 0,                 ' s0 = clipget
            0}                                ' end
        ' The text goes through the system clipboard, which needs the STA window thread that
        ' RunProgram runs on.
        RunProgram(code, {"zeus clip"})
        Assert.Equal("zeus clip", EngineObj.prog.stringvarbs(0))
    End Sub

    <Fact>
    Public Sub ConsoleClearEmptiesTheBox()
        Dim code() As Integer = {
            23, 5, 0, 0, 35,                  ' print "first"
            3,                                ' cls
            23, 5, 1, 0, 35,                  ' print "second"
            0}                                ' end
        Assert.Equal("second" & vbCrLf, RunProgram(code, {"first", "second"}))
    End Sub

    <Fact>
    Public Sub PowerRaisesAndPiIsPi()
        Dim code() As Integer = {
            1, 0, 11, 2, 0, 11, 3, 9, 0,      ' i0 = 2 ^ 3
            25, 0, 18, 0, 0, 11, 3, 9, 0,     ' f0 = 1.5 ^ 3
            25, 1, 41, 94, 0, 0,              ' f1 = pi
            0}                                ' end
        RunProgram(code, Nothing, {1.5F})
        ' 2 ^ 3 gives 8 and 1.5 ^ 3 gives 3.375, both exact in single precision; pi is compared
        ' with Math.PI rounded to Single.
        Assert.Equal(8, EngineObj.prog.intvarbs(0))
        Assert.Equal(3.375F, EngineObj.prog.floatvarbs(0))
        Assert.Equal(CSng(Math.PI), EngineObj.prog.floatvarbs(1))
    End Sub

End Class
