Partial Module Engine

    ''' <summary>
    ''' Runs one window statement: w sub-operation (550 to 613), then its operands, and calls the
    ''' ZeusForm member of the same name. The first window statement shows the form (SetForm).
    ''' 550/554/555 button/label/text box: v item, v left, v top, v width, v height, s text.
    ''' 552 cls, 553 new form (resetform), 567/568 UpdateAuto 1/0, 569 BlitScreen: no operands.
    ''' 556 DrawText, 570 DrawText2: s text, v x, v y. 557/558/565/566 background, text, pen and
    ''' brush colour: v r, v g, v b. 559 font: s name, f size (pixels), v style (FontStyle).
    ''' 560..564 line, rectangle, fill rectangle, ellipse, fill ellipse: v x, v y, v x2 or width,
    ''' v y2 or height. 571 load bitmap: v item, s file, then, when the file is not the last
    ''' operand (cmdstat 0), v targX, v targY, v targW, v targH and likewise v srcX, v srcY, v srcW,
    ''' v srcH. 572 DrawBitmap: v item, v x, v y; 583 the same onto a bitmap: v img, v item, v x,
    ''' v y. 573 bitmap colour: v item, v r, v g, v b; 574 clear it: v item. 575/576 source/target:
    ''' v item, v x, v y, v w, v h. 580 update bitmap (BlitScreen of an area): v x, v y, v w, v h.
    ''' 581 text-box settings: w codes until 0 (1/2 word wrap on/off, 3/4/5 align left/centre/
    ''' right, 6/7 multiline on/off, 8..11 scroll none/horizontal/vertical/both). 582 menu: v n,
    ''' s text; n 1..20 puts MIn under MiYourMenu with the text and shows it, 21..24 show New, Open,
    ''' Save and SaveAs, 25 lets the program count Quit and closing; each n is enabled in
    ''' ZeusMenuFlags for the menu-state expression. 584..588 bitmap line, rectangle, fill
    ''' rectangle, ellipse, fill ellipse: v img, then as 560..564. 589 bitmap text: v img, s text,
    ''' v x, v y. 590 create bitmap: v item, v width, v height. 591 bitmap fill: v img, v r, v g,
    ''' v b. 597 resolution: v width, v height (SetRes, then the window size). 598 window
    ''' position: v left, v top. 599 save bitmap: v img (-1 the canvas), s file, v type (0..5
    ''' Bmp, Gif, Icon, Jpeg, Tiff, Wmf). 600 text-box selection: v item, v start, v length.
    ''' 601 create polygon: v poly. 602 add point: v poly, v x, v y. 603/604 draw/fill polygon:
    ''' v poly, then, when that is not the last operand, v x, v y (offset). 605/606 the same onto
    ''' a bitmap: v img, v poly [, v x, v y]. 607/608 polygon pen/brush colour: v poly, v r, v g,
    ''' v b. 613 bitmap from a resource: v item, s assembly, s file. Other codes read nothing.
    ''' </summary>
    Public Sub runwindow(ByVal curprog As EngineObj.progdef)
        Dim op As Integer = curprog.getcodeinc
        Dim i, x, y, w, h As Integer
        Dim s, s2 As String
        If FormFlag = 0 Then
            SetForm()
        End If
        Select Case op
            Case 550, 554, 555
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                If op = 550 Then ZWinForm.ZeusAddButton(i, x, y, w, h, s)
                If op = 554 Then ZWinForm.ZeusAddLabel(i, x, y, w, h, s)
                If op = 555 Then ZWinForm.ZeusAddTextBox(i, x, y, w, h, s)
            Case 552
                ZWinForm.cls()
            Case 553
                resetform()
            Case 556
                s = getstringvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawText(s, x, y)
            Case 570
                s = getstringvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawText2(s, x, y)
            Case 557
                ZWinForm.FormBGColor = getcolor(curprog)
            Case 558
                ZWinForm.FormTextColor = getcolor(curprog)
            Case 565
                ZWinForm.FormPenColor = getcolor(curprog)
            Case 566
                ZWinForm.FormBrushColor = getcolor(curprog)
            Case 559
                s = getstringvalue(curprog, 0)
                Dim size As Single = getfloatvalue(curprog, 0)
                Dim style As Integer = getvalue(curprog, 0)
                ZWinForm.curfont = New Drawing.Font(s, size, CType(style, FontStyle), GraphicsUnit.Pixel)
            Case 560 To 564, 584 To 588
                If op >= 584 Then i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                Select Case op
                    Case 560
                        ZWinForm.Line(x, y, w, h)
                    Case 561
                        ZWinForm.Rectangle(x, y, w, h)
                    Case 562
                        ZWinForm.FillRectangle(x, y, w, h)
                    Case 563
                        ZWinForm.Ellipse(x, y, w, h)
                    Case 564
                        ZWinForm.FillEllipse(x, y, w, h)
                    Case 584
                        ZWinForm.Line(i, x, y, w, h)
                    Case 585
                        ZWinForm.Rectangle(i, x, y, w, h)
                    Case 586
                        ZWinForm.FillRectangle(i, x, y, w, h)
                    Case 587
                        ZWinForm.Ellipse(i, x, y, w, h)
                    Case 588
                        ZWinForm.FillEllipse(i, x, y, w, h)
                End Select
            Case 567
                ZWinForm.UpdateAuto = 1
            Case 568
                ZWinForm.UpdateAuto = 0
            Case 569
                ZWinForm.BlitScreen()
            Case 571
                i = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                If curprog.cmdstat <> 0 Then
                    ZWinForm.ZeusAddBitmap(i, s)
                    Exit Sub
                End If
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                If curprog.cmdstat <> 0 Then
                    ZWinForm.ZeusAddBitmap(i, x, y, w, h, s)
                    Exit Sub
                End If
                ZWinForm.ZeusAddBitmap(i, x, y, w, h, getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0), s)
            Case 572
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawBitmap(i, x, y)
            Case 583
                h = getvalue(curprog, 0)
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawBitmap(h, i, x, y)
            Case 573
                i = getvalue(curprog, 0)
                Dim c As Color = getcolor(curprog)
                ZWinForm.SetBitmapColor(i, c.R, c.G, c.B)
            Case 574
                ZWinForm.ClearBitmapColor(getvalue(curprog, 0))
            Case 575, 576, 580
                If op <> 580 Then i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                If op = 575 Then ZWinForm.SetBitmapSource(i, x, y, w, h)
                If op = 576 Then ZWinForm.SetBitmapTarget(i, x, y, w, h)
                If op = 580 Then ZWinForm.BlitScreen(x, y, w, h)
            Case 581
                Do
                    Select Case curprog.getcodeinc
                        Case 0
                            Exit Do
                        Case 1
                            ZWinForm.tWordWrap = True
                        Case 2
                            ZWinForm.tWordWrap = False
                        Case 3
                            ZWinForm.tAlign = HorizontalAlignment.Left
                            ZWinForm.tAlignL = ContentAlignment.TopLeft
                        Case 4
                            ZWinForm.tAlign = HorizontalAlignment.Center
                            ZWinForm.tAlignL = ContentAlignment.TopCenter
                        Case 5
                            ZWinForm.tAlign = HorizontalAlignment.Right
                            ZWinForm.tAlignL = ContentAlignment.TopRight
                        Case 6
                            ZWinForm.tMultiLine = True
                        Case 7
                            ZWinForm.tMultiLine = False
                        Case 8
                            ZWinForm.tScroll = ScrollBars.None
                        Case 9
                            ZWinForm.tScroll = ScrollBars.Horizontal
                        Case 10
                            ZWinForm.tScroll = ScrollBars.Vertical
                        Case 11
                            ZWinForm.tScroll = ScrollBars.Both
                    End Select
                Loop
            Case 582
                i = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                Dim items() As MenuItem = {ZeusWindowForm.MI1, ZeusWindowForm.MI2, ZeusWindowForm.MI3, ZeusWindowForm.MI4, ZeusWindowForm.MI5,
                    ZeusWindowForm.MI6, ZeusWindowForm.MI7, ZeusWindowForm.MI8, ZeusWindowForm.MI9, ZeusWindowForm.MI10,
                    ZeusWindowForm.MI11, ZeusWindowForm.MI12, ZeusWindowForm.MI13, ZeusWindowForm.MI14, ZeusWindowForm.MI15,
                    ZeusWindowForm.MI16, ZeusWindowForm.MI17, ZeusWindowForm.MI18, ZeusWindowForm.MI19, ZeusWindowForm.MI20,
                    ZeusWindowForm.MiNew, ZeusWindowForm.MiOpen, ZeusWindowForm.MiSave, ZeusWindowForm.MiSaveas}
                Select Case i
                    Case 1 To 20
                        ZeusMenuFlags(i) = 1
                        items(i - 1).Text = s
                        If Not ZeusWindowForm.MiYourMenu.MenuItems.Contains(items(i - 1)) Then ZeusWindowForm.MiYourMenu.MenuItems.Add(items(i - 1))
                        ZeusWindowForm.MiYourMenu.Visible = True
                    Case 21 To 24
                        ZeusMenuFlags(i) = 1
                        items(i - 1).Visible = True
                        ZeusWindowForm.MiSep2.Visible = True
                    Case 25
                        ZeusMenuFlags(25) = 1
                End Select
            Case 589
                i = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawText2(i, s, x, y)
            Case 590
                i = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                ZWinForm.ZeusCreateBitMap(i, w, h)
            Case 591
                i = getvalue(curprog, 0)
                Dim c As Color = getcolor(curprog)
                ZWinForm.BitmapFill(i, c.R, c.G, c.B)
            Case 597
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                ZWinForm.SetRes(w, h)
                ZeusWindowForm.ClientSize = New Size(ZWinForm.sizex, ZeusWindowForm.ClientSize.Height)
                ZeusWindowForm.Height = ZWinForm.sizey + 52
            Case 598
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZeusWindowForm.Location = New Point(x, y)
            Case 599
                i = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                ZWinForm.SaveBitMap(i, procpath(s), getvalue(curprog, 0))
            Case 600
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                ZWinForm.ZeusTextBoxArray(i).SelectionStart = x
                ZWinForm.ZeusTextBoxArray(i).SelectionLength = w
            Case 601
                ZWinForm.ZeusCreatePoly(getvalue(curprog, 0))
            Case 602
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.ZeusAddPoint(i, x, y)
            Case 603 To 606
                If op >= 605 Then h = getvalue(curprog, 0)
                i = getvalue(curprog, 0)
                Dim offset As Boolean = curprog.cmdstat = 0
                If offset Then
                    x = getvalue(curprog, 0)
                    y = getvalue(curprog, 0)
                End If
                Select Case op
                    Case 603
                        If offset Then ZWinForm.DrawPoly(i, x, y) Else ZWinForm.DrawPoly(i)
                    Case 604
                        If offset Then ZWinForm.DrawfillPoly(i, x, y) Else ZWinForm.DrawfillPoly(i)
                    Case 605
                        If offset Then ZWinForm.BitMapDrawPoly(h, i, x, y) Else ZWinForm.BitMapDrawPoly(h, i)
                    Case 606
                        If offset Then ZWinForm.BitMapDrawfillPoly(h, i, x, y) Else ZWinForm.BitMapDrawfillPoly(h, i)
                End Select
            Case 607
                i = getvalue(curprog, 0)
                ZWinForm.PolyPenColor(i) = getcolor(curprog)
            Case 608
                i = getvalue(curprog, 0)
                ZWinForm.PolyBrushColor(i) = getcolor(curprog)
            Case 613
                i = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                s2 = getstringvalue(curprog, 0)
                ZWinForm.ZeusAddBitmap(i, s, s2)
        End Select
    End Sub

    ''' <summary>
    ''' Operands: v red, v green, v blue (0 to 255 each). The colour they make.
    ''' </summary>
    Private Function getcolor(ByVal curprog As EngineObj.progdef) As Color
        Dim r As Integer = getvalue(curprog, 0)
        Dim g As Integer = getvalue(curprog, 0)
        Dim b As Integer = getvalue(curprog, 0)
        Return Color.FromArgb(r, g, b)
    End Function

End Module
