''' <summary>
''' Serial statements and functions on this machine, which has no kernel32: no port opens, and
''' every call must still read all its operands so the statement after it runs in step.
''' </summary>
Public Class SerialTests

    <Fact>
    Public Sub OpenGivesZeroAndStaysInStep()
        Dim code() As Integer = {
            145, 500, 11, 1, 0, 0, 1, 11, 3, 0, 0, 2, 11, 9600, 0, 0, 5, 18, 0, 0, 0, 0, ' comopen slot 1: COM3, 9600 baud, 1 stop bit
            23, 36, 33, 145, 500, 11, 2, 0, 0, 0, 0, 0, 0, 35, ' print comopen(slot 2)
            23, 5, 0, 0, 35,                      ' print "next"
            0}                                    ' end
        Assert.EndsWith("0" & vbCrLf & "next" & vbCrLf, RunProgram(code, {"next"}, {1.0F}))
    End Sub

    <Fact>
    Public Sub SettingsAndBreakOnClosedPortStayInStep()
        Dim code() As Integer = {
            145, 508, 11, 1, 0, 0, 1, 11, 4000, 0, 0, 4, 11, 20, 0, 0, 0, ' comsettings slot 1: rx buffer 4000, timeout 20
            145, 520, 11, 1, 0, 0, 11, 5, 0, 0,   ' combreak slot 1, 5 ms
            23, 36, 33, 11, 7, 0, 0, 0, 35,       ' print 7
            0}                                    ' end
        Assert.Equal("7" & vbCrLf, RunProgram(code))
    End Sub

    <Fact>
    Public Sub LineStatementsOnClosedPortStayInStep()
        Dim code() As Integer = {
            145, 509, 11, 1, 0, 0, 11, 1, 0, 0,   ' comdtr slot 1 on
            145, 510, 11, 1, 0, 0, 11, 0, 0, 0,   ' comrts slot 1 off
            145, 515, 11, 1, 0, 0, 11, 0, 0, 0,   ' comsuspend slot 1
            23, 36, 33, 11, 7, 0, 0, 0, 35,       ' print 7
            0}                                    ' end
        Assert.Equal("7" & vbCrLf, RunProgram(code))
    End Sub

    <Fact>
    Public Sub LinesSetWhileClosedAreKept()
        Dim code() As Integer = {
            145, 509, 11, 3, 0, 0, 11, 1, 0, 0,   ' comdtr slot 3 on
            145, 510, 11, 3, 0, 0, 11, 1, 0, 0,   ' comrts slot 3 on
            0}                                    ' end
        RunProgram(code)
        Assert.True(Engine.SerialIO(3).DTREnable)
        Assert.True(Engine.SerialIO(3).RTSEnable)
    End Sub

    <Fact>
    Public Sub OutputPurgeCloseOnClosedPortReturnOne()
        Dim code() As Integer = {
            23, 36, 33, 145, 511, 11, 1, 0, 0, 5, 0, 0, 0, 0, 0, 0, 35, ' print comoutput(1, "AT")
            23, 36, 33, 145, 512, 11, 1, 0, 0, 0, 0, 0, 35, ' print compurge(1)
            23, 36, 33, 145, 501, 11, 1, 0, 0, 0, 0, 0, 35, ' print comclose(1)
            0}                                    ' end
        Assert.Equal("1" & vbCrLf & "1" & vbCrLf & "1" & vbCrLf, RunProgram(code, {"AT"}))
    End Sub

End Class
