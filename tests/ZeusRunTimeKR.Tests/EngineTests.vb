Public Class EngineTests

    <Fact>
    Public Sub PrintWritesTextAndComputedNumber()
        Dim code() As Integer = {
            23, 5, 0, 0, 35,                      ' print "Hello"
            23, 36, 33, 11, 6, 0, 11, 7, 3, 0, 0, 35, ' print 6 * 7
            0}                                    ' end
        Assert.Equal("Hello" & vbCrLf & "42" & vbCrLf, RunProgram(code, {"Hello"}))
    End Sub

End Class
