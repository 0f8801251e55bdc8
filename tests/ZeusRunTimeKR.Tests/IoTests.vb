Imports Microsoft.Win32

Public Class IoTests

    <Fact>
    Public Sub FileStreamWrittenThenReadLine()
        Dim code() As Integer = {
            160, 620, 1, 5, 0, 0, 0, 1,           ' fopen #1, "io_stream.txt", create
            160, 622, 1, 5, 1, 0, 0,              ' fwrite #1, "line one"
            160, 621, 1,                          ' fclose #1
            160, 620, 1, 5, 0, 0, 0, 0,           ' fopen #1, "io_stream.txt", read
            23, 159, 623, 1, 0, 35,               ' print freadline(#1)
            160, 621, 1,                          ' fclose #1
            160, 632, 5, 0, 0, 0,                 ' delete "io_stream.txt"
            0}                                    ' end
        Assert.Equal("line one" & vbCrLf, RunProgram(code, {"io_stream.txt", "line one"}))
        Assert.False(File.Exists("io_stream.txt"))
    End Sub

    <Fact>
    Public Sub WholeFileSavedAppendedThenLoaded()
        Dim code() As Integer = {
            160, 630, 5, 0, 0, 0, 5, 1, 0, 0,     ' savestring "io_whole.txt", "first"
            160, 631, 5, 0, 0, 0, 5, 2, 0, 0,     ' appendstring "io_whole.txt", "second"
            23, 159, 641, 5, 0, 0, 0, 0, 35,      ' print readfile("io_whole.txt")
            160, 632, 5, 0, 0, 0,                 ' delete "io_whole.txt"
            0}                                    ' end
        Dim nl As String = Environment.NewLine
        Assert.Equal("first" & nl & "second" & nl & vbCrLf, RunProgram(code, {"io_whole.txt", "first", "second"}))
        Assert.False(File.Exists("io_whole.txt"))
    End Sub

    <Fact>
    Public Sub RegistryValueSetReadAndDeleted()
        Const key As String = "Software\ZeusIoTest"
        Dim code() As Integer = {
            170, 680, 11, 1, 0, 0, 5, 0, 0, 0,                       ' regcreate HKCU, key
            170, 682, 11, 1, 0, 0, 5, 0, 0, 0, 5, 1, 0, 0, 5, 2, 0, 0, ' regsetvalue HKCU, key, "v", "hello"
            23, 170, 683, 11, 1, 0, 0, 5, 0, 0, 0, 5, 1, 0, 0, 0, 35,  ' print reggetvalue(HKCU, key, "v")
            170, 684, 11, 1, 0, 0, 5, 0, 0, 0, 5, 1, 0, 0,            ' regdeletevalue HKCU, key, "v"
            23, 170, 683, 11, 1, 0, 0, 5, 0, 0, 0, 5, 1, 0, 0, 0, 35,  ' print reggetvalue(HKCU, key, "v")
            170, 681, 11, 1, 0, 0, 5, 0, 0, 0,                       ' regdelete HKCU, key
            0}                                                       ' end
        Try
            Assert.Equal("hello" & vbCrLf & vbCrLf, RunProgram(code, {key, "v", "hello"}))
            Assert.Null(Registry.CurrentUser.OpenSubKey(key))
        Finally
            Registry.CurrentUser.DeleteSubKey(key, False)
        End Try
    End Sub

    <Fact>
    Public Sub GpsSentencesDecodedAndReadByEachEvaluator()
        Dim nmea As String =
            "$GPRMC,123519,A,4807.0380,N,01131.0000,E,022.4,084.4,230394,003.1,W*6A" & vbCrLf &
            "$GPGGA,123519,4807.0380,N,01131.0000,E,1,08,0.9,545.4,M,46.9,M,,*47" & vbCrLf
        Dim code() As Integer = {
            151, 526, 5, 0, 0, 0,                 ' gpsload sentences
            23, 36, 33, 151, 535, 0, 0, 0, 35,    ' print satellites (int)
            23, 36, 33, 151, 541, 0, 0, 0, 35,    ' print latitude in millionths (int)
            23, 37, 33, 151, 536, 0, 0, 0, 35,    ' print altitude (float)
            23, 33, 151, 529, 0, 0, 0, 35,        ' print latitude (string)
            0}                                    ' end
        Assert.Equal("8" & vbCrLf & "48117300" & vbCrLf & "545.4" & vbCrLf & "4807.0380" & vbCrLf,
                     RunProgram(code, {nmea}))
    End Sub

    <Fact>
    Public Sub ApplicationStartedWritesFile()
        Dim target As String = Path.Combine(Path.GetTempPath(), "zeus_io_app.txt")
        File.Delete(target)
        Dim code() As Integer = {
            10, 5, 0, 0, 0, 5, 1, 0, 0,           ' runapp "/bin/sh", "-c 'echo ran > target'"
            0}                                    ' end
        Try
            RunProgram(code, {"/bin/sh", "-c 'echo ran > " & target & "'"})
            Dim deadline As Date = Now.AddSeconds(10)
            Do Until File.Exists(target) AndAlso File.ReadAllText(target) = "ran" & vbLf OrElse Now > deadline
                Threading.Thread.Sleep(50)
            Loop
            Assert.Equal("ran" & vbLf, File.ReadAllText(target))
        Finally
            File.Delete(target)
        End Try
    End Sub

    <Fact>
    Public Sub OnErrorJumpsAfterDivisionByZero()
        Dim code() As Integer = {
            31, 1, 18,                            ' onerror goto 18
            1, 0, 11, 1, 0, 11, 0, 4, 0,          ' v0 = 1 / 0
            23, 5, 0, 0, 35,                      ' print "not reached"
            0,                                    ' end
            23, 5, 1, 0, 35,                      ' 18: print "handled"
            31, 2,                                ' onerror report (the default)
            0}                                    ' end
        Assert.Equal("handled" & vbCrLf, RunProgram(code, {"not reached", "handled"}))
        OnWindow(Sub()
                     Assert.Equal(6, EngineObj.progdata.lasterrornum)
                     Assert.Contains("overflow", EngineObj.progdata.lasterrormsg)
                 End Sub)
    End Sub

    <Fact>
    Public Sub OldReportedErrorDoesNotJumpToNewHandler()
        Dim code() As Integer = {
            31, 2,                                ' 0: onerror report
            1, 0, 11, 1, 0, 11, 0, 4, 0,          ' 2: v0 = 1 / 0, reported
            31, 1, 20,                            ' 11: onerror goto 20
            23, 5, 0, 0, 35,                      ' 14: print "went on"
            0,                                    ' 19: end
            23, 5, 1, 0, 35,                      ' 20: print "handled"
            31, 2,                                ' onerror report
            0}                                    ' end
        Assert.EndsWith(vbCrLf & "went on" & vbCrLf, RunProgram(code, {"went on", "handled"}))
    End Sub

    ''' <summary>
    ''' Runs code with the file given as string 0, after writing text to it; deletes it after.
    ''' </summary>
    Private Shared Function RunOnFile(ByVal text As String, ByVal code() As Integer) As String
        Dim target As String = Path.Combine(Path.GetTempPath(), "zeus_io_stream.txt")
        File.WriteAllText(target, text)
        Try
            Return RunProgram(code, {target, "D"})
        Finally
            File.Delete(target)
        End Try
    End Function

    <Fact>
    Public Sub SeekOnTextStreamIsSeenByNextReadLine()
        Assert.Equal("alpha" & vbCrLf & "alpha" & vbCrLf, RunOnFile("alpha" & vbLf & "beta 2" & vbLf, {
            160, 620, 1, 5, 0, 0, 0, 0,           ' fopen #1, file, read
            23, 159, 623, 1, 0, 35,               ' print freadline(#1)
            160, 626, 1, 11, 0, 0, 0,             ' fseek #1, 0
            23, 159, 623, 1, 0, 35,               ' print freadline(#1)
            160, 621, 1,                          ' fclose #1
            0}))                                  ' end
    End Sub

    <Fact>
    Public Sub AppendModeOpensReadWriteAtTheEnd()
        Assert.Equal("ABCD" & vbCrLf, RunOnFile("ABC", {
            160, 620, 1, 5, 0, 0, 0, 7,           ' fopen #1, file, read-write append
            160, 628, 1, 5, 1, 0, 0,              ' fwriteb #1, "D"
            160, 626, 1, 11, 0, 0, 0,             ' fseek #1, 0
            23, 159, 635, 1, 0, 35,               ' print the rest of #1
            160, 621, 1,                          ' fclose #1
            0}))                                  ' end
    End Sub

    <Fact>
    Public Sub RestOfBinaryStreamAfterReadHasNoPadding()
        Assert.Equal("BC" & vbCrLf, RunOnFile("ABC", {
            160, 620, 1, 5, 0, 0, 0, 5,           ' fopen #1, file, read-write
            1, 0, 160, 627, 1, 0, 0,              ' v0 = fread(#1)
            23, 159, 635, 1, 0, 35,               ' print the rest of #1
            160, 621, 1,                          ' fclose #1
            0}))                                  ' end
    End Sub

    <Fact>
    Public Sub SeekOnUnopenedSlotGivesMinusOne()
        Assert.Equal("-1" & vbCrLf, RunProgram({
            23, 160, 626, 4, 11, 0, 0, 0, 0, 35,  ' print fseek(#4, 0), a slot never opened
            0}))                                  ' end
    End Sub

    ''' <summary>
    ''' resource.txt is embedded in the test assembly as ZeusRunTimeKR.Tests.resource.txt.
    ''' </summary>
    <Fact>
    Public Sub EmbeddedResourceReadWithoutTrailingNul()
        Assert.Equal("ABC" & vbCrLf, RunProgram({
            23, 159, 647, 5, 0, 0, 0, 5, 1, 0, 0, 0, 35, ' print fileloadresource("ZeusRunTimeKR.Tests", "resource.txt")
            0}, {"ZeusRunTimeKR.Tests", "resource.txt"}))
    End Sub

    <Fact>
    Public Sub GpsBufferKeepsNewestTextWhenCapped()
        Dim code() As Integer = {
            151, 526, 5, 0, 0, 0,                 ' gpsload noise and a GPRMC sentence
            151, 526, 5, 1, 0, 0,                 ' gpsload a GPGGA sentence
            23, 36, 33, 151, 535, 0, 0, 0, 35,    ' print satellites (int)
            0}                                    ' end
        Assert.Equal("11" & vbCrLf, RunProgram(code, {
            New String("x"c, 2950) & "$GPRMC,123519,A,4807.0380,N,01131.0000,E,022.4,084.4,230394,003.1,W*6A" & vbCrLf,
            "$GPGGA,123519,4807.0380,N,01131.0000,E,1,11,0.9,545.4,M,46.9,M,,*47" & vbCrLf}))
    End Sub

    <Fact>
    Public Sub GpsPositionFromThreeMinuteDecimals()
        Dim code() As Integer = {
            151, 526, 5, 0, 0, 0,                 ' gpsload sentences
            23, 36, 33, 151, 541, 0, 0, 0, 35,    ' print latitude in millionths (int)
            23, 36, 33, 151, 542, 0, 0, 0, 35,    ' print longitude in millionths (int)
            0}                                    ' end
        Assert.Equal("48117300" & vbCrLf & "11516667" & vbCrLf, RunProgram(code, {
            "$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W*6A" & vbCrLf &
            "$GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,*47" & vbCrLf}))
    End Sub

    <Fact>
    Public Sub GpsPositionIsZeroBeforeTheFirstDecode()
        Dim gps As New GPSdecoder()
        Assert.Equal(0, gps.GPSlatitudedec)
        Assert.Equal(0, gps.GPSlongitudedec)
        Assert.Equal(0, gps.GPSunitlat)
    End Sub

    <Fact>
    Public Sub GpsSouthernFixGivesNegativeDecimalLatitude()
        Dim gps As New GPSdecoder()
        gps.GPSStream("$GPRMC,123519,A,4807.0380,S,01131.0000,W,022.4,084.4,230394,003.1,W*6A" & vbCrLf &
                      "$GPGGA,123519,4807.0380,S,01131.0000,W,1,08,0.9,545.4,M,46.9,M,,*47" & vbCrLf)
        Assert.Equal(-48.1173, gps.DecimalLatitude, 4)
    End Sub

End Class
