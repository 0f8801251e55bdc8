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
            Case tWINDOWBUTTON, tWINDOWLABEL, tWINDOWTEXTBOX
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                If op = tWINDOWBUTTON Then ZWinForm.ZeusAddButton(i, x, y, w, h, s)
                If op = tWINDOWLABEL Then ZWinForm.ZeusAddLabel(i, x, y, w, h, s)
                If op = tWINDOWTEXTBOX Then ZWinForm.ZeusAddTextBox(i, x, y, w, h, s)
            Case tFORMCLS
                ZWinForm.cls()
            Case tFORMNEW
                resetform()
            Case tFORMPRINT
                s = getstringvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawText(s, x, y)
            Case tFORMDRAWTEXT
                s = getstringvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawText2(s, x, y)
            Case tFORMBGCOLOR
                ZWinForm.FormBGColor = getcolor(curprog)
            Case tFORMTEXTCOLOR
                ZWinForm.FormTextColor = getcolor(curprog)
            Case tFORMPEN
                ZWinForm.FormPenColor = getcolor(curprog)
            Case tFORMBRUSH
                ZWinForm.FormBrushColor = getcolor(curprog)
            Case tFORMFONT
                s = getstringvalue(curprog, 0)
                Dim size As Single = getfloatvalue(curprog, 0)
                Dim style As Integer = getvalue(curprog, 0)
                ZWinForm.curfont = New Drawing.Font(s, size, CType(style, FontStyle), GraphicsUnit.Pixel)
            Case tFORMLINE To tFORMFILLELLIPSE, tBITMAPLINE To tBITMAPFILLELLIPSE
                If op >= tBITMAPLINE Then i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                Select Case op
                    Case tFORMLINE
                        ZWinForm.Line(x, y, w, h)
                    Case tFORMRECTANGLE
                        ZWinForm.Rectangle(x, y, w, h)
                    Case tFORMFILLRECTANGLE
                        ZWinForm.FillRectangle(x, y, w, h)
                    Case tFORMELLIPSE
                        ZWinForm.Ellipse(x, y, w, h)
                    Case tFORMFILLELLIPSE
                        ZWinForm.FillEllipse(x, y, w, h)
                    Case tBITMAPLINE
                        ZWinForm.Line(i, x, y, w, h)
                    Case tBITMAPRECTANGLE
                        ZWinForm.Rectangle(i, x, y, w, h)
                    Case tBITMAPFILLRECTANGLE
                        ZWinForm.FillRectangle(i, x, y, w, h)
                    Case tBITMAPELLIPSE
                        ZWinForm.Ellipse(i, x, y, w, h)
                    Case tBITMAPFILLELLIPSE
                        ZWinForm.FillEllipse(i, x, y, w, h)
                End Select
            Case tFORMUPDATEAUTOON
                ZWinForm.UpdateAuto = 1
            Case tFORMUPDATEAUTOOFF
                ZWinForm.UpdateAuto = 0
            Case tFORMUPDATE
                ZWinForm.BlitScreen()
            Case tFORMLOADBITMAP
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
            Case tFORMDRAWBITMAP
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawBitmap(i, x, y)
            Case tBITMAPDRAWBITMAP
                h = getvalue(curprog, 0)
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawBitmap(h, i, x, y)
            Case tFORMBITMAPCOLOR
                i = getvalue(curprog, 0)
                Dim c As Color = getcolor(curprog)
                ZWinForm.SetBitmapColor(i, c.R, c.G, c.B)
            Case tFORMBITMAPCOLORCLEAR
                ZWinForm.ClearBitmapColor(getvalue(curprog, 0))
            Case tFORMBITMAPSOURCE, tFORMBITMAPTARGET, tFORMUPDATEBITMAP
                If op <> tFORMUPDATEBITMAP Then i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                If op = tFORMBITMAPSOURCE Then ZWinForm.SetBitmapSource(i, x, y, w, h)
                If op = tFORMBITMAPTARGET Then ZWinForm.SetBitmapTarget(i, x, y, w, h)
                If op = tFORMUPDATEBITMAP Then ZWinForm.BlitScreen(x, y, w, h)
            Case tFORMSETTINGS
                Do
                    Select Case curprog.getcodeinc
                        Case twinendargs
                            Exit Do
                        Case twordwrapon
                            ZWinForm.tWordWrap = True
                        Case twordwrapoff
                            ZWinForm.tWordWrap = False
                        Case talignleft
                            ZWinForm.tAlign = HorizontalAlignment.Left
                            ZWinForm.tAlignL = ContentAlignment.TopLeft
                        Case taligncenter
                            ZWinForm.tAlign = HorizontalAlignment.Center
                            ZWinForm.tAlignL = ContentAlignment.TopCenter
                        Case talignright
                            ZWinForm.tAlign = HorizontalAlignment.Right
                            ZWinForm.tAlignL = ContentAlignment.TopRight
                        Case tmultilineon
                            ZWinForm.tMultiLine = True
                        Case tmultilineoff
                            ZWinForm.tMultiLine = False
                        Case tscrollnone
                            ZWinForm.tScroll = ScrollBars.None
                        Case tscrollhoriz
                            ZWinForm.tScroll = ScrollBars.Horizontal
                        Case tscrollvert
                            ZWinForm.tScroll = ScrollBars.Vertical
                        Case tscrollboth
                            ZWinForm.tScroll = ScrollBars.Both
                    End Select
                Loop
            Case tFORMMENU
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
            Case tBITMAPDRAWTEXT
                i = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.DrawText2(i, s, x, y)
            Case tFORMCREATEBITMAP
                i = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                ZWinForm.ZeusCreateBitMap(i, w, h)
            Case tBITMAPFILL
                i = getvalue(curprog, 0)
                Dim c As Color = getcolor(curprog)
                ZWinForm.BitmapFill(i, c.R, c.G, c.B)
            Case tFORMRES
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                ZWinForm.SetRes(w, h)
                ZeusWindowForm.ClientSize = New Size(ZWinForm.sizex, ZeusWindowForm.ClientSize.Height)
                ZeusWindowForm.Height = ZWinForm.sizey + 52
            Case tFORMPOS
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZeusWindowForm.Location = New Point(x, y)
            Case tFORMBITMAPSAVE
                i = getvalue(curprog, 0)
                s = getstringvalue(curprog, 0)
                ZWinForm.SaveBitMap(i, procpath(s), getvalue(curprog, 0))
            Case tFORMTEXTBOXSELECTION
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                ZWinForm.ZeusTextBoxArray(i).SelectionStart = x
                ZWinForm.ZeusTextBoxArray(i).SelectionLength = w
            Case tFORMCREATEPOLY
                ZWinForm.ZeusCreatePoly(getvalue(curprog, 0))
            Case tFORMADDPOINT
                i = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                ZWinForm.ZeusAddPoint(i, x, y)
            Case tFORMDRAWPOLY To tBITMAPDRAWFILLPOLY
                If op >= tBITMAPDRAWPOLY Then h = getvalue(curprog, 0)
                i = getvalue(curprog, 0)
                Dim offset As Boolean = curprog.cmdstat = 0
                If offset Then
                    x = getvalue(curprog, 0)
                    y = getvalue(curprog, 0)
                End If
                Select Case op
                    Case tFORMDRAWPOLY
                        If offset Then ZWinForm.DrawPoly(i, x, y) Else ZWinForm.DrawPoly(i)
                    Case tFORMDRAWFILLPOLY
                        If offset Then ZWinForm.DrawfillPoly(i, x, y) Else ZWinForm.DrawfillPoly(i)
                    Case tBITMAPDRAWPOLY
                        If offset Then ZWinForm.BitMapDrawPoly(h, i, x, y) Else ZWinForm.BitMapDrawPoly(h, i)
                    Case tBITMAPDRAWFILLPOLY
                        If offset Then ZWinForm.BitMapDrawfillPoly(h, i, x, y) Else ZWinForm.BitMapDrawfillPoly(h, i)
                End Select
            Case tPOLYPEN
                i = getvalue(curprog, 0)
                ZWinForm.PolyPenColor(i) = getcolor(curprog)
            Case tPOLYBRUSH
                i = getvalue(curprog, 0)
                ZWinForm.PolyBrushColor(i) = getcolor(curprog)
            Case tFORMLOADBITMAPR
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
