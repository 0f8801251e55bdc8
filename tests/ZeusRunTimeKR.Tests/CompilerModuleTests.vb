''' <summary>
''' Checks compiler-module routines in two ways. Code-word programs run through RunProgram and are
''' judged by their console text, and docheckconversion is called directly under a chosen policy.
''' </summary>
Public Class CompilerModuleTests

    <Fact>
    Public Sub WildPatternStopsAtTheEndOfTheSource()
        Dim code() As Integer = {
            23, 41, 129, 5, 0, 0, 0, 11, 1, 0, 0, 5, 1, 0, 0, 0, 35, ' print wild("ab", 1, "ab?")
            23, 41, 129, 5, 2, 0, 0, 11, 1, 0, 0, 5, 3, 0, 0, 0, 35, ' print wild("a.txt", 1, "*.txt")
            23, 41, 129, 5, 0, 0, 0, 11, 1, 0, 0, 5, 4, 0, 0, 0, 35, ' print wild("ab", 1, "ab*ab")
            0}                                                       ' end
        ' "ab?" and the text after "*" in "ab*ab" both need characters past the end of "ab", so
        ' both give 0, while "*.txt" against "a.txt" gives 2.
        Assert.Equal("0" & vbCrLf & "2" & vbCrLf & "0" & vbCrLf,
                     RunProgram(code, {"ab", "ab?", "a.txt", "*.txt", "ab*ab"}))
    End Sub

    <Fact>
    Public Sub CalcRpnModuloByZeroGivesZero()
        Dim code() As Integer = {
            23, 41, 114, 5, 0, 0, 0, 5, 1, 0, 0, 0, 35, ' print calcrpn("a", "c 0 % c +")
            0}                                          ' end
        Assert.Equal("00097" & vbCrLf, RunProgram(code, {"a", "c 0 % c +"}))
    End Sub

    <Fact>
    Public Sub FloatToStringConversionFollowsItsPolicy()
        ' cnvFLOATtoSTRING is shared state, so the Finally puts it back and later tests see the
        ' old policy.
        Dim saved As Integer = cnvFLOATtoSTRING
        cnvFLOATtoSTRING = 2
        Try
            Assert.Equal(0, docheckconversion(ctypefloat, ctypestring))
            Assert.Equal("Single to String Conversion Not Allowed", GErrtext)
        Finally
            cnvFLOATtoSTRING = saved
        End Try
    End Sub

End Class
