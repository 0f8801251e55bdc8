Partial Module Engine

    '   ******************************************************************
    '   *                   floating point expression evaluator        *
    '   * cos(),acos(),sin(),asin(),tan(),atan() :radians not degrees   *
    '   ******************************************************************
    Function getfloatvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As Single
        Dim buf14, buf5, OPT As Integer
        Dim buf1 As Single
        Dim tnum As Single
        Dim cnt As Integer
        Dim stringvar As String
        Dim FOD As Integer
        Dim DS As String
        Dim StringHex As String
        Dim RVD As Integer
        Dim PS As Integer
        Dim A1 As Integer
        ' When the engine is stopped, this returns 0 without reading any code.
        If StopEngine = 1 Then Exit Function
        On Error GoTo badexit
        cnt = 0
        ' Cleared on entry, so a status left by an earlier call cannot leak into this result.
        curprog.cmdstat = 0
        buf1 = 0
        tnum = 0
        Do
            buf5 = curprog.getcodeinc
            cnt = cnt + 1
            Select Case buf5
                Case 141
                    stringvar = ""
                    Dim X1 As Integer
                    X1 = System.Environment.GetCommandLineArgs().Length
                    If X1 > 1 Then
                        ' Index 0 is the executable path, so only the first real argument is read.
                        ' CSng raises on text that is not a number. With no argument, buf1 is left
                        ' unchanged.
                        buf1 = CSng(Environment.GetCommandLineArgs(1))
                    End If
                    GoTo evalop
                Case Tokens.Runningtimer 'runningtimer
                    buf1 = doruntimer(curprog)
                    GoTo evalop
                Case Tokens.Bitread 'bitread
                    buf1 = runreadbit(curprog)
                    GoTo evalop
                Case Tokens.Bitwrite 'bitwrite
                    buf1 = runwritebit(curprog)
                    GoTo evalop
                Case Tokens.CLIPGET 'clipget
                    buf1 = runclipget(curprog)
                    GoTo evalop
                Case Tokens.reg 'reg function
                    GoTo REGROUTINE
                Case Tokens.Inc 'inc
                    buf1 = runincF(curprog)
                    GoTo evalop
                Case Tokens.dec 'dec
                    buf1 = rundecF(curprog)
                    GoTo evalop
                Case Tokens.tofloat 'tofloat
                    buf1 = runtofloat(curprog)
                    GoTo evalop
                Case Tokens.fromfloat 'from float
                    buf1 = runfromfloat(curprog)
                    GoTo evalop 'from float
                Case Tokens.bitget 'bitget
                    buf1 = runbitget(curprog)
                    GoTo evalop
                Case Tokens.KeyState
                    buf1 = runkeystate(getvalue(curprog, 0))
                    GoTo evalop
                Case Tokens.KeyDown
                    buf1 = runkeydown(getvalue(curprog, 0))
                    GoTo evalop
                Case 165 'sockets
                    GoTo SocketCommands
                Case Tokens.KRDB
                    buf1 = Val(runKRDB(curprog))
                    GoTo evalop
                Case Tokens.file 'file
                    buf1 = Val(runfile(curprog))
                    GoTo evalop
                Case Tokens.file2 'Local files
                    buf1 = runfile2(curprog)
                    GoTo evalop
                Case 151 'gps
                    GoTo GPSCOMMANDS
                Case Tokens.Com
                    buf1 = runcomS(curprog)
                    GoTo evalop
                Case 41
                    GoTo functions
                Case 44
                    GoTo formcommands
                Case Tokens.lval
                    ' Val takes the leading number and ignores the rest, for example "12abc" gives
                    ' 12. Text with no leading number gives 0.
                    buf1 = Val(curprog.readstringliteralvalue)
                    GoTo evalop
                Case Tokens.cend
                    curprog.cmdstat = 0
                    Return tnum
                Case Tokens.imm
                    buf1 = curprog.getcodeinc
                    GoTo evalop
                Case Tokens.fval
                    buf1 = curprog.readfloatliteralvalue
                    GoTo evalop
                Case Tokens.fvarb
                    buf1 = curprog.readfloatvarbvalue(0)
                    GoTo evalop
                Case Tokens.Sval
                    buf1 = Val(curprog.readstringvarbvalue(0))
                    GoTo evalop
                Case Tokens.varb
                    buf1 = curprog.readintvarbvalue(0)
                    GoTo evalop
                Case Tokens.exiterror
                    curprog.cmdstat = Tokens.exiterror
                    Return tnum
                Case Tokens.closebracket
                    curprog.cmdstat = 28
                    Return tnum
                ' Tokens 36 to 43 set a conversion mode for the next prefixopt operand only. They
                ' do not touch the total, and OPT goes back to 0 after that operand.
                Case 36
                    OPT = 1
                    Continue Do
                Case 37
                    OPT = 0
                    Continue Do
                Case 38
                    OPT = 2
                    Continue Do
                Case 39
                    OPT = 3
                    Continue Do
                Case 40
                    OPT = 4
                    Continue Do
                Case 43
                    OPT = 5
                    Continue Do
                Case Tokens.fvarbN
                    buf1 = curprog.readfloatvarbvalue(1)
                    GoTo evalop
                Case Tokens.varbN
                    buf1 = curprog.readintvarbvalue(1)
                    GoTo evalop
                Case Tokens.SvarbN
                    buf1 = Val(curprog.readstringvarbvalue(1))
                    GoTo evalop
                Case Tokens.varbm
                    buf1 = curprog.readintmvarbvalue
                    GoTo evalop
                Case Tokens.fvarbm
                    buf1 = curprog.readfloatmvarbvalue
                    GoTo evalop
                Case Tokens.Svarbm
                    buf1 = Val(curprog.readstringmvarbvalue)
                    GoTo evalop
                Case Tokens.callintfunc 'callintfunc
                    buf1 = runcallintfunc(curprog)
                    GoTo evalop
                Case Tokens.callfloatfunc 'callfloatfunc
                    buf1 = runcallfloatfunc(curprog)
                    GoTo evalop
                Case Tokens.callstringfunc 'callstringfunc
                    buf1 = Val(runcallstringfunc(curprog))
                    GoTo evalop
                Case Tokens.bracket 'for ()
                    curprog.cmdstat = Tokens.bracket
                    Return tnum
                Case Tokens.plcode 'plcode
                    ' Plcode ends the expression only when it is the first token or mode is 0. In
                    ' any other case, codepos steps back one, so the token just read is left for
                    ' the caller, and the total so far is returned with cmdstat 0.
                    If (cnt = 1) Or (mode = 0) Then
                        curprog.cmdstat = Tokens.plcode
                        Return tnum
                    Else
                        curprog.cmdstat = 0
                        curprog.codepos = curprog.codepos - 1
                        Return tnum
                    End If
                Case 35 'if an event button add operator it will try to convert value. 
                    ' Same step-back rule as plcode, but it ends the expression only when it is
                    ' the first token.
                    If cnt = 1 Then
                        curprog.cmdstat = 35
                        Return tnum
                    Else
                        curprog.cmdstat = 0
                        curprog.codepos = curprog.codepos - 1
                        Return tnum
                    End If
                Case Tokens.prefixopt 'prefix xxx operand 
                    ' Mode 2 keeps the low byte, for example 300 And 255 = 44. Mode 4 gives the
                    ' character code of the first character, and 0 for an empty string.
                    Select Case OPT
                        Case 0
                            buf1 = getfloatvalue(curprog, 0)
                        Case 1
                            buf1 = getvalue(curprog, 0)
                        Case 2
                            buf1 = getvalue(curprog, 0) And 255
                        Case 3
                            buf1 = Val(getstringvalue(curprog, 0))
                        Case 4
                            DS = getstringvalue(curprog, 0)
                            If DS.Length > 0 Then
                                buf1 = CSng(Asc(Mid(DS, 1, 1)).ToString)
                            Else
                                buf1 = 0
                            End If
                        Case 5
                            buf1 = Val(getstringvalue(curprog, 0))
                    End Select
                    OPT = 0
                    GoTo evalop
                Case Tokens.cquit 'cquit
                    Return tnum
                Case Else
                    Dim rtn As Integer
                    ' Choosing Cancel (result 2) sets StopEngine. This pass still carries on with
                    ' the next token, and later calls return 0 at once.
                    rtn = MsgBox("Unhandled getfloatvalue token " & buf5.ToString & " (getvalue)", MsgBoxStyle.OkCancel)
                    If rtn = 2 Then StopEngine = 1
            End Select
            Continue Do
' Each operand is followed by one operator token, and the operand is applied to the running total
' with that operator, strictly left to right with no precedence. Cend after an operand loads it
' instead. For example, imm 5, cend, imm 3, opsub, cend gives 5, then 5 - 3 = 2, and the final
' cend returns 2.
evalop:
            buf14 = curprog.getcodeinc
            Select Case buf14
                Case Tokens.cend
                    tnum = buf1
                    Continue Do
                Case Tokens.opsub
                    tnum = tnum - buf1
                    Continue Do
                Case Tokens.opadd
                    tnum = tnum + buf1
                    Continue Do
                Case Tokens.multi
                    tnum = tnum * buf1
                    Continue Do
                Case Tokens.divider
                    tnum = tnum / buf1
                    Continue Do
                Case Tokens.opand
                    ' CLng rounds to the nearest whole number, with halves going to the even
                    ' value, before the bitwise step. For example, 2.5 And 7 becomes 2 And 7 = 2.
                    tnum = CLng(tnum) And CLng(buf1)
                    Continue Do
                Case Tokens.opor
                    tnum = CLng(tnum) Or CLng(buf1)
                    Continue Do
                Case Tokens.opxor
                    tnum = CLng(tnum) Xor CLng(buf1)
                    Continue Do
                Case Tokens.remainder
                    tnum = tnum Mod buf1
                    Continue Do
                Case Tokens.power
                    tnum = tnum ^ buf1
                    Continue Do
                Case 10 'div
                    ' Both sides go through CLng first. A divisor that rounds to 0 raises a
                    ' divide-by-zero error, which is handled at badexit. Single "/" by zero gives
                    ' infinity instead and raises nothing.
                    tnum = CLng(tnum) \ CLng(buf1)
                    Continue Do
                ' An unknown operator token is consumed, and the operand before it does not change
                ' the total.
                Case Else
                    Continue Do
            End Select
' Every case in the blocks above ends in GoTo or Continue Do, so these labels are reached only by
' jumps. A new case that does neither would fall into the next block and read one more token.
functions:
            buf14 = curprog.getcodeinc
            Select Case buf14
                Case Tokens.strlookup
                    buf1 = runstrlookup(curprog)
                    GoTo evalop
                Case Tokens.strlookdown
                    buf1 = runstrlookdown(curprog)
                    GoTo evalop
                Case 36 'args
                    ' The total number of passed arguments across strings, integers and floats.
                    buf1 = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                    GoTo evalop
                Case 37 'argsi
                    buf1 = curprog.Passedints
                    GoTo evalop
                Case 38 'argsf
                    buf1 = curprog.Passedfloats
                    GoTo evalop
                Case 43 'argss
                    buf1 = curprog.Passedstrings
                    GoTo evalop
                Case 42 'Format(x,"param")
                    ' Val reads the formatted text back only up to the first character it cannot
                    ' parse. For example, the pattern "#,##0.00" on 1234.5 gives "1,234.50", which
                    ' Val turns into 1.
                    buf1 = Val(Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0)))
                    GoTo evalop
                Case 73
                    buf1 = System.Math.Abs(getfloatvalue(curprog, 0))
                    GoTo evalop
                Case 74
                    buf1 = CSng(System.Math.Acos(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 75
                    buf1 = CSng(System.Math.Asin(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 76
                    buf1 = CSng(System.Math.Atan(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 77
                    buf1 = CSng(System.Math.Atan2(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 78
                    buf1 = CSng(System.Math.Ceiling(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 79
                    buf1 = CSng(System.Math.Cos(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 80
                    buf1 = CSng(System.Math.Cosh(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 81
                    buf1 = CSng(System.Math.Exp(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 82
                    buf1 = CSng(System.Math.Floor(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 83
                    buf1 = CSng(System.Math.Log(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 84
                    buf1 = CSng(System.Math.Log10(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 85
                    ' VB evaluates arguments left to right, so the first nested expression in the
                    ' code is the first argument.
                    buf1 = System.Math.Max(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                    GoTo evalop
                Case 86
                    buf1 = System.Math.Min(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                    GoTo evalop
                Case 87
                    buf1 = CSng(System.Math.Pow(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 88
                    buf1 = CSng(System.Math.Round(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 89
                    buf1 = CSng(System.Math.Sin(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 90
                    buf1 = CSng(System.Math.Sinh(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 91
                    buf1 = CSng(System.Math.Tan(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 92
                    buf1 = CSng(System.Math.Tanh(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case 93
                    buf1 = CSng(System.Math.Sqrt(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case Tokens.plpi
                    buf1 = CSng(System.Math.PI)
                    GoTo evalop
                Case Tokens.runrandom
                    buf1 = runrandom(curprog)
                    GoTo evalop
                Case Tokens.lookup
                    buf1 = runlookup(curprog)
                    GoTo evalop
                Case Tokens.lookdown
                    buf1 = runlookdown(curprog)
                    GoTo evalop
                Case 54 'gettics
                    buf1 = rungettics(curprog)
                    GoTo evalop
                Case Tokens.peek
                    buf1 = runpeek(curprog)
                    GoTo evalop
                Case Tokens.getlabel 'getlabel
                    buf1 = rungetlabel(curprog)
                    GoTo evalop
                Case Tokens.mid
                    buf1 = Val(runmid(curprog))
                    GoTo evalop
                Case Tokens.Left
                    buf1 = Val(runleft(curprog))
                    GoTo evalop
                Case Tokens.Right
                    buf1 = Val(runright(curprog))
                    GoTo evalop
                Case Tokens.len
                    buf1 = runlen(curprog)
                    GoTo evalop
                Case Tokens.replace
                    buf1 = Val(runreplace(curprog))
                    GoTo evalop
                Case Tokens.instr
                    buf1 = runinstr(curprog)
                    GoTo evalop
                Case Tokens.getword
                    buf1 = rungetword(curprog)
                    GoTo evalop
                Case Tokens.upper
                    ' Assigning text to a Single converts it implicitly. Text that is not a number
                    ' raises, and that is handled at badexit.
                    buf1 = getstringvalue(curprog, 0).ToUpper
                    GoTo evalop
                Case Tokens.lower
                    buf1 = getstringvalue(curprog, 0).ToLower
                    GoTo evalop
                Case Tokens.proper
                    Dim Buffer As String
                    Buffer = getstringvalue(curprog, 0)
                    If Buffer.Length > 0 Then
                        ' The Mid statement overwrites the first character in place. The rest of
                        ' the string keeps its case.
                        Mid(Buffer, 1, 1) = Mid(Buffer, 1, 1).ToUpper
                    Else
                        Buffer = ""
                    End If
                    buf1 = Buffer
                    GoTo evalop
                Case 114
                    buf1 = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
                    GoTo evalop
                Case 115
                    buf1 = getowner()
                    GoTo evalop
                Case Tokens.trim 'trim
                    ' Trim mode: 0 trims both ends, 1 trims the left and 2 trims the right.
                    buf1 = runtrim(curprog, 0)
                    GoTo evalop
                Case 99 'ltrim
                    buf1 = runtrim(curprog, 1)
                    GoTo evalop
                Case 100 'rtrim
                    buf1 = runtrim(curprog, 2)
                    GoTo evalop
                Case Tokens.beginswith 'beginswith
                    buf1 = runbeginswith(curprog)
                    GoTo evalop
                Case Tokens.endswith 'endswith
                    buf1 = runendswith(curprog)
                    GoTo evalop
                Case Tokens.parse 'parsevalue
                    buf1 = runparsevalue(curprog)
                    GoTo evalop
                Case Tokens.insert 'insert
                    buf1 = runinsert(curprog)
                    GoTo evalop
                Case Tokens.overlay 'overlay
                    buf1 = runoverlay(curprog)
                    GoTo evalop
                Case 137 'colorbox
                    buf1 = doruncolorbox(curprog)
                    GoTo evalop
                Case 138 'getprocname
                    buf1 = dorunappinfo(curprog)
                    GoTo evalop
                Case 59 'inputbox
                    buf1 = Val(runinputbox(curprog))
                    GoTo evalop
                Case 58 'msgbox
                    buf1 = runmsgbox(curprog)
                    GoTo evalop
                Case Tokens.args
                    buf1 = Val(runargs(curprog))
                    GoTo evalop
                Case Tokens.gettime
                    buf1 = rungettime(curprog)
                    GoTo evalop
                Case Tokens.getdate
                    buf1 = rungetdate(curprog)
                    GoTo evalop
                Case Tokens.wild
                    buf1 = runwild(curprog)
                    GoTo evalop
                Case Tokens.hex
                    buf1 = runhex(curprog)
                    GoTo evalop
                Case Tokens.iff
                    ' Fix truncates toward zero, for example -2.7 gives -2.
                    buf1 = Fix(getfloatvalue(curprog, 0))
                    GoTo evalop
                Case Tokens.fuzzy
                    buf1 = runfuzzy(curprog)
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
formcommands:
            buf14 = curprog.getcodeinc
            Select Case buf14
                Case Tokens.btncount 'btncount
                    ' The old count is returned. A second argument of -1 leaves it unchanged, and
                    ' any other value replaces it. Both arguments are always read.
                    RVD = getvalue(curprog, 0)
                    buf1 = ZWinForm.ZeusButtonArray(RVD).counts
                    PS = getvalue(curprog, 0)
                    If PS = -1 Then
                        GoTo evalop
                    Else
                        ZWinForm.ZeusButtonArray(RVD).counts = PS
                    End If
                    GoTo evalop
                Case Tokens.boxval
                    RVD = getvalue(curprog, 0)
                    buf1 = Val(ZWinForm.ZeusTextBoxArray(RVD).Text)
                    GoTo evalop
                Case Tokens.mb
                    buf1 = ZWinForm.MDownFlag
                    GoTo evalop
                Case Tokens.mm
                    buf1 = ZWinForm.MMoveFlag
                    GoTo evalop
                Case Tokens.tmx 'tmx
                    buf1 = ZWinForm.tMMX
                    GoTo evalop
                Case Tokens.tmy 'tmy
                    buf1 = ZWinForm.tMMY
                    GoTo evalop
                Case Tokens.curx 'curx
                    buf1 = ZWinForm.MX
                    GoTo evalop
                Case Tokens.cury 'cury
                    buf1 = ZWinForm.MY
                    GoTo evalop
                ' With index 0, this scans menus 1 to 25 for the first enabled item with a pending
                ' value above 0 and returns that menu number. When the second argument is 0, that
                ' pending value is also cleared. If nothing is found, the range check below
                ' returns 0. MenuItems is indexed up to 25.
                Case Tokens.mcheck 'mcheck
                    RVD = getvalue(curprog, 0)
                    FOD = getvalue(curprog, 0)
                    If RVD = 0 Then
                        For A1 = 1 To 25
                            If ZeusMenuFlags(A1) = 1 And MenuItems(A1) > 0 Then
                                If FOD = 0 Then MenuItems(A1) = 0
                                buf1 = A1
                                GoTo evalop
                            End If
                        Next
                    End If
                    If RVD < 1 Or RVD > 25 Then
                        buf1 = 0
                        GoTo evalop
                    End If
                    If ZeusMenuFlags(RVD) = 0 Then
                        buf1 = 0
                        GoTo evalop
                    End If
                    ' Returns the stored value. A second argument of -1 leaves it unchanged, and
                    ' any other value overwrites it.
                    buf1 = MenuItems(RVD)
                    If FOD = -1 Then
                        GoTo evalop
                    Else
                        MenuItems(RVD) = FOD
                    End If
                    GoTo evalop
                Case Tokens.addimage 'addimage
                    StringHex = getstringvalue(curprog, 0)
                    ' The first slot with a ZeusImages flag of 0 is reused. If there is none, the
                    ' image goes at the index equal to the current length. The slot index is
                    ' returned.
                    For A1 = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(A1) = 0 Then
                            ZWinForm.ZeusAddBitmap(A1, StringHex)
                            buf1 = A1
                            GoTo evalop
                        End If
                    Next
                    A1 = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusAddBitmap(A1, StringHex)
                    buf1 = A1
                    GoTo evalop
                Case Tokens.bitmap
                    RVD = getvalue(curprog, 0)
                    FOD = getvalue(curprog, 0)
                    ' Same slot rule as addimage. The two integers are passed to ZeusCreateBitMap
                    ' in the order they are read.
                    For A1 = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(A1) = 0 Then
                            ZWinForm.ZeusCreateBitMap(A1, RVD, FOD)
                            buf1 = A1
                            GoTo evalop
                        End If
                    Next
                    A1 = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusCreateBitMap(A1, RVD, FOD)
                    buf1 = A1
                    GoTo evalop
                Case Tokens.allbutton
                    ' Reading this clears it, so a second read returns 0 until it is set again.
                    buf1 = AllButtons
                    AllButtons = 0
                    GoTo evalop
                Case Tokens.selval
                    RVD = getvalue(curprog, 0)
                    buf1 = Val(ZWinForm.ZeusTextBoxArray(RVD).SelectedText)
                    GoTo evalop
                Case Tokens.textheight 'textheight
                    buf1 = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
                    GoTo evalop
                Case Tokens.textwidth 'textwidth
                    buf1 = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
SocketCommands:
            buf14 = curprog.getcodeinc
            Select Case buf14
                Case 663
                    buf1 = procsockdata(curprog)
                    GoTo evalop
                Case 666
                    buf1 = procsockdata2(curprog, 666)
                    GoTo evalop
                Case 665
                    buf1 = procsockdata2(curprog, 665)
                    GoTo evalop
                Case 667
                    buf1 = procsockdata2(curprog, 667)
                    GoTo evalop
                Case 668 'stringmtcpread
                    ' A negative index is clamped to 0. An index above SocketIndex, or a slot
                    ' marked unused in SocketUsed, gives 0 without touching SocketsC.
                    RVD = getvalue(curprog, 0)
                    If RVD < 0 Then RVD = 0
                    If RVD > SocketIndex Then
                        buf1 = 0
                        GoTo evalop
                    End If
                    If SocketUsed(RVD) = 0 Then
                        buf1 = 0
                        GoTo evalop
                    End If
                    ' The input text is converted to a Single, so text that is not a number raises
                    ' and is handled at badexit.
                    buf1 = SocketsC(RVD).InputString
                    GoTo evalop
                Case 670
                    buf1 = procsockdata2(curprog, 670)
                    GoTo evalop
                Case 671
                    RVD = getvalue(curprog, 0)
                    If RVD < 0 Then RVD = 0
                    If RVD > SocketIndex Then
                        buf1 = 0
                        GoTo evalop
                    End If
                    If SocketUsed(RVD) = 0 Then
                        buf1 = 0
                        GoTo evalop
                    End If
                    buf1 = SocketsC(RVD).getbyte
                    GoTo evalop
                ' These subcommands are consumed and produce no value. The total is unchanged.
                Case 664, 669 'stringgo
                    Continue Do
                Case Else
                    Continue Do
            End Select
GPSCOMMANDS:
            buf14 = curprog.getcodeinc
            Select Case buf14
                Case 525
                    buf1 = GPSDecode.GPSstatus
                    GoTo evalop
                Case 527
                    buf1 = Val(GPSDecode.UTCTime)
                    GoTo evalop
                Case 528
                    buf1 = Val(GPSDecode.UTCDate)
                    GoTo evalop
                Case 529
                    buf1 = Val(GPSDecode.Latitude)
                    GoTo evalop
                Case 530
                    buf1 = Val(GPSDecode.Longitude)
                    GoTo evalop
                Case 532
                    buf1 = Val(GPSDecode.LatitudeHemisphere)
                    GoTo evalop
                Case 531
                    buf1 = Val(GPSDecode.LongitudeHemisphere)
                    GoTo evalop
                Case 533
                    buf1 = Val(GPSDecode.LocalTime)
                    GoTo evalop
                Case 534
                    buf1 = Val(GPSDecode.LocalDate)
                    GoTo evalop
                Case 535
                    buf1 = Val(GPSDecode.NumberOfSatellites)
                    GoTo evalop
                Case 536
                    buf1 = Val(GPSDecode.Altitude)
                    GoTo evalop
                Case 537
                    buf1 = Val(GPSDecode.CourseOverGround)
                    GoTo evalop
                Case 538
                    buf1 = Val(GPSDecode.SpeedOverGround)
                    GoTo evalop
                Case 539
                    buf1 = GPSDecode.GPSunitlat
                    GoTo evalop
                Case 540
                    buf1 = GPSDecode.GPSunitlong
                    GoTo evalop
                Case 541
                    buf1 = GPSDecode.GPSlatitudedec
                    GoTo evalop
                Case 542
                    buf1 = GPSDecode.GPSlongitudedec
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
REGROUTINE: 'registry commands
            buf14 = curprog.getcodeinc
            Select Case buf14
                Case 680
                    buf1 = runregcreate(curprog)
                    GoTo evalop
                Case 681
                    buf1 = runregdelete(curprog)
                    GoTo evalop
                Case 683
                    buf1 = runreggetvalue(curprog)
                    GoTo evalop
                Case 682
                    buf1 = runregsetvalue(curprog)
                    GoTo evalop
                Case 684
                    buf1 = runregdeletevalue(curprog)
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
        Loop
' procerror runs first. When lasterrorproc is 3, the same error number is raised again from inside
' the handler, so it passes to the caller. Otherwise Resume Next continues after the failing
' statement, and buf1 keeps whatever value it already had.
badexit:
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then
            Err.Raise(Err.Number)
        End If
        Resume Next
    End Function

End Module
