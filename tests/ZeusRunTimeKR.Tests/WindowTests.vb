Imports System.Drawing

''' <summary>
''' Window statements (155) through startmain. An operand "v n" is {11, n, 0, 0}, "s k" is
''' {5, k, 0, 0}; a last optional operand ends with 9 instead of 0.
''' </summary>
Public Class WindowTests

    ''' <summary>
    ''' The drawing form's canvas bitmap (a private field); call on the window thread only.
    ''' </summary>
    Private Shared Function Canvas() As Bitmap
        Return GetType(ZeusForm).GetField("bm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Engine.ZWinForm)
    End Function

    ''' <summary>
    ''' Queues click on the window thread; it runs in the first DoEvents of the next program (its
    ''' pause statement). Gives up after 10 s if no program runs.
    ''' </summary>
    Private Shared Sub ClickWhileRunning(ByVal click As Action)
        Dim deadline As Date = Now.AddSeconds(10)
        Dim attempt As MethodInvoker = Nothing
        attempt = Sub()
                      If Engine.EngineRunning = 1 Then
                          click()
                      ElseIf Now < deadline Then
                          Window.BeginInvoke(attempt)
                      End If
                  End Sub
        OnWindow(Sub() Window.BeginInvoke(attempt))
    End Sub

    <Fact>
    Public Sub FilledRectangleChangesCanvasPixels()
        RunProgram({
            155, 566, 11, 255, 0, 0, 11, 0, 0, 0, 11, 0, 0, 0,                 ' brush colour 255, 0, 0
            155, 562, 11, 10, 0, 0, 11, 20, 0, 0, 11, 30, 0, 0, 11, 40, 0, 0,  ' fill rectangle 10, 20, 30 x 40
            0})                                                                ' end
        OnWindow(Sub()
                     Assert.Equal(Color.Red.ToArgb(), Canvas.GetPixel(10, 20).ToArgb())
                     Assert.Equal(Color.Red.ToArgb(), Canvas.GetPixel(39, 59).ToArgb())
                     Assert.Equal(Color.White.ToArgb(), Canvas.GetPixel(40, 60).ToArgb())
                     Assert.Equal(Color.White.ToArgb(), Canvas.GetPixel(9, 20).ToArgb())
                 End Sub)
    End Sub

    <Fact>
    Public Sub AreaUpdateReachesTheScreen()
        RunProgram({
            155, 567, 155, 552,                                                ' update on, cls
            8, 11, 200, 0, 0,                                                  ' pause 200 ms: the window is painted white
            155, 568,                                                          ' update off
            155, 566, 11, 0, 0, 0, 11, 0, 0, 0, 11, 255, 0, 0,                 ' brush colour 0, 0, 255
            155, 562, 11, 10, 0, 0, 11, 20, 0, 0, 11, 30, 0, 0, 11, 40, 0, 0,  ' fill rectangle 10, 20, 30 x 40
            155, 580, 11, 10, 0, 0, 11, 20, 0, 0, 11, 30, 0, 0, 11, 40, 0, 0,  ' update that area
            0})                                                                ' end
        OnWindow(Sub()
                     Using shot As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(shot)
                         g.CopyFromScreen(Engine.ZWinForm.PointToScreen(New Point(25, 40)), Point.Empty, New Size(1, 1))
                         Assert.Equal(Color.Blue.ToArgb(), shot.GetPixel(0, 0).ToArgb())
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub LabelButtonAndTextBoxAreCreated()
        RunProgram({
            155, 554, 11, 1, 0, 0, 11, 5, 0, 0, 11, 6, 0, 0, 11, 70, 0, 0, 11, 20, 0, 0, 5, 0, 0, 0,     ' label 1 at 5, 6, 70 x 20, "Name"
            155, 550, 11, 2, 0, 0, 11, 10, 0, 0, 11, 40, 0, 0, 11, 80, 0, 0, 11, 25, 0, 0, 5, 1, 0, 0,   ' button 2 at 10, 40, 80 x 25, "OK"
            155, 555, 11, 3, 0, 0, 11, 10, 0, 0, 11, 80, 0, 0, 11, 100, 0, 0, 11, 22, 0, 0, 5, 2, 0, 0,  ' text box 3 at 10, 80, 100 x 22, "abc"
            0}, {"Name", "OK", "abc"})                                                                  ' end
        OnWindow(Sub()
                     Assert.Equal("Name", Engine.ZWinForm.ZeusLabelArray(1).Text)
                     Assert.Equal(New Rectangle(5, 6, 70, 20), Engine.ZWinForm.ZeusLabelArray(1).Bounds)
                     Assert.Equal("OK", Engine.ZWinForm.ZeusButtonArray(2).Text)
                     Assert.Equal(New Rectangle(10, 40, 80, 25), Engine.ZWinForm.ZeusButtonArray(2).Bounds)
                     Assert.Equal("abc", Engine.ZWinForm.ZeusTextBoxArray(3).Text)
                     Assert.Equal(New Rectangle(10, 80, 100, 22), Engine.ZWinForm.ZeusTextBoxArray(3).Bounds)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ButtonClickIsCountedByBothExpressions()
        ClickWhileRunning(Sub() Engine.ZWinForm.ZeusButtonArray(1).PerformClick())
        Assert.Equal("1" & vbCrLf & "1" & vbCrLf & "0" & vbCrLf, RunProgram({
            155, 550, 11, 1, 0, 0, 11, 10, 0, 0, 11, 10, 0, 0, 11, 80, 0, 0, 11, 25, 0, 0, 5, 0, 0, 0,  ' button 1 "OK"
            8, 11, 300, 0, 0,                                                                           ' pause 300 ms: the click comes
            23, 44, 5, 11, 1, 0, 0, 11, -1, 0, 0, 0, 35,                                               ' print button 1's count
            23, 44, 47, 0, 35,                                                                          ' print all buttons (and clear)
            23, 44, 47, 0, 35,                                                                          ' print all buttons again
            0}, {"OK"}))                                                                                ' end
    End Sub

    <Fact>
    Public Sub TextBoxTextIsReadBack()
        Assert.Equal("typed" & vbCrLf, RunProgram({
            155, 555, 11, 1, 0, 0, 11, 10, 0, 0, 11, 10, 0, 0, 11, 100, 0, 0, 11, 22, 0, 0, 5, 0, 0, 0,  ' text box 1 "typed"
            23, 44, 6, 11, 1, 0, 0, 0, 35,                                                               ' print text box 1's text
            0}, {"typed"}))                                                                              ' end
    End Sub

    <Fact>
    Public Sub BitmapIsCreatedFilledAndSaved()
        Dim file As String = Path.Combine(Path.GetTempPath(), "zeus-window-test.bmp")
        System.IO.File.Delete(file)
        RunProgram({
            155, 590, 11, 2, 0, 0, 11, 8, 0, 0, 11, 6, 0, 0,              ' create bitmap 2, 8 x 6
            155, 591, 11, 2, 0, 0, 11, 0, 0, 0, 11, 0, 0, 0, 11, 255, 0, 0, ' fill bitmap 2 with 0, 0, 255
            155, 599, 11, 2, 0, 0, 5, 0, 0, 0, 11, 0, 0, 0,               ' save bitmap 2 to the file as Bmp
            0}, {file})                                                   ' end
        Using saved As New Bitmap(file)
            Assert.Equal(New Size(8, 6), saved.Size)
            Assert.Equal(Color.Blue.ToArgb(), saved.GetPixel(7, 5).ToArgb())
        End Using
        System.IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub PolygonIsFilledAtItsOffset()
        RunProgram({
            155, 601, 11, 1, 0, 0,                                 ' create polygon 1
            155, 602, 11, 1, 0, 0, 11, 10, 0, 0, 11, 10, 0, 0,     ' add point 10, 10
            155, 602, 11, 1, 0, 0, 11, 50, 0, 0, 11, 10, 0, 0,     ' add point 50, 10
            155, 602, 11, 1, 0, 0, 11, 10, 0, 0, 11, 50, 0, 0,     ' add point 10, 50
            155, 608, 11, 1, 0, 0, 11, 0, 0, 0, 11, 128, 0, 0, 11, 0, 0, 0, ' polygon 1 brush 0, 128, 0
            155, 604, 11, 1, 0, 0, 11, 100, 0, 0, 11, 0, 0, 9,     ' fill polygon 1 offset by 100, 0
            0})                                                    ' end
        OnWindow(Sub()
                     Assert.Equal(Color.FromArgb(0, 128, 0).ToArgb(), Canvas.GetPixel(115, 15).ToArgb())
                     Assert.Equal(Color.White.ToArgb(), Canvas.GetPixel(145, 45).ToArgb())
                     Assert.Equal(Color.White.ToArgb(), Canvas.GetPixel(15, 15).ToArgb())
                 End Sub)
    End Sub

    <Fact>
    Public Sub MenuItemIsShownAndItsClickCounted()
        ClickWhileRunning(Sub() Window.MI3.PerformClick())
        Assert.Equal("1" & vbCrLf, RunProgram({
            155, 582, 11, 3, 0, 0, 5, 0, 0, 0,              ' menu item 3 "Third"
            8, 11, 300, 0, 0,                               ' pause 300 ms: the click comes
            23, 44, 33, 11, 3, 0, 0, 11, -1, 0, 0, 0, 35,   ' print menu item 3's count
            0}, {"Third"}))                                 ' end
        OnWindow(Sub()
                     Assert.True(Window.MiYourMenu.Visible)
                     Assert.Same(Window.MiYourMenu, Window.MI3.Parent)
                     Assert.Equal("Third", Window.MI3.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ResolutionResizesTheCanvas()
        RunProgram({
            155, 597, 11, 320, 0, 0, 11, 200, 0, 0,  ' resolution 320 x 200
            0})                                      ' end
        OnWindow(Sub()
                     Assert.Equal(New Size(320, 200), Canvas.Size)
                     Assert.Equal(New Size(320, 200), Engine.ZWinForm.Size)
                 End Sub)
    End Sub

    <Fact>
    Public Sub PolygonCreatedAgainStartsEmptyAndPointsToNoSlotAreIgnored()
        RunProgram({
            155, 601, 11, 2, 0, 0,                                 ' create polygon 2
            155, 602, 11, 2, 0, 0, 11, 10, 0, 0, 11, 10, 0, 0,     ' add point 10, 10
            155, 602, 11, 2, 0, 0, 11, 50, 0, 0, 11, 10, 0, 0,     ' add point 50, 10
            155, 601, 11, 2, 0, 0,                                 ' create polygon 2 again
            155, 602, 11, 2, 0, 0, 11, 5, 0, 0, 11, 6, 0, 0,       ' add point 5, 6
            155, 602, 11, 500, 0, 0, 11, 1, 0, 0, 11, 1, 0, 0,     ' add point to polygon 500, never created
            0})                                                    ' end
        OnWindow(Sub() Assert.Equal({New Point(5, 6)}, Engine.ZWinForm.ZeusPolyArray(2).ArrayPoints))
    End Sub

    <Fact>
    Public Sub BitmapFromAMissingFileIsSkippedWhenDrawn()
        Assert.Equal("drawn" & vbCrLf, RunProgram({
            155, 571, 11, 3, 0, 0, 5, 0, 0, 0, 11, 0, 0, 0, 11, 0, 0, 0, 11, 8, 0, 0, 11, 8, 0, 9,  ' load bitmap 3 at 0, 0, 8 x 8
            155, 571, 11, 4, 0, 0, 5, 0, 0, 0, 11, 0, 0, 0, 11, 0, 0, 0, 11, 8, 0, 0, 11, 8, 0, 0,
            11, 0, 0, 0, 11, 0, 0, 0, 11, 8, 0, 0, 11, 8, 0, 9,                                     ' load bitmap 4, source 0, 0, 8 x 8
            155, 572, 11, 3, 0, 0, 11, 5, 0, 0, 11, 5, 0, 0,                                        ' draw bitmap 3 at 5, 5
            155, 572, 11, 4, 0, 0, 11, 5, 0, 0, 11, 5, 0, 0,                                        ' draw bitmap 4 at 5, 5
            23, 5, 1, 0, 35,                                                                        ' print "drawn"
            0}, {Path.Combine(Path.GetTempPath(), "zeus-no-such-image.bmp"), "drawn"}))              ' end
    End Sub

End Class
