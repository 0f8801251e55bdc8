' Integer expression evaluator for the engine's token code. getvalue pulls tokens from a progdef
' through getcodeinc, turns each operand token into a number, then reads an operator token that
' folds that number into the running result, and loops until a terminator token makes it return.
' Operand tokens cover literals, variables, cast prefixes, user function calls and many built-in
' functions, several of which read a second token to pick the exact function. Arguments are nested
' getvalue, getfloatvalue or getstringvalue calls that consume the same stream, so they are read
' left to right. Runtime errors go to procerror, which records them in progdata before evaluation
' resumes or the error is raised again.
Imports System.Math

Imports ZeusRunTime.KR.EngineObj

Partial Module Engine

    ''' <summary>
    ''' Reads operand and operator pairs from curprog's code position until a terminator token. The
    ''' function's return value is also the accumulator, so an early Exit Function returns whatever
    ''' has been built up. mode matters only for Tokens.plcode: with the default 0 that token always
    ''' ends the call with plcode as the status, while a nonzero mode pushes it back unless it is
    ''' the first operand read.
    ''' </summary>
    Public Function getvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As Integer
        'returns an integer value giving the value of an intval or expression

        Dim temp, temp2, pos, cou As Integer
        Dim tstr As String
        Dim arg1, arg2 As Integer
        Dim x1, y1, x2, y2 As Integer
        ' Cast mode for the next prefixopt operand: 0 float, 1 integer (the default), 2 low byte,
        ' 3 and 5 Val of a string, 4 character code of a string's first character. The tFORCE
        ' tokens set it.
        Dim castmode As Integer = 1

        ' Once the engine is stopping, every call returns 0 at once without consuming any tokens.
        If StopEngine = 1 Then Exit Function
        ' Any runtime error in the body, such as a failed conversion or a zero divisor, jumps to
        ' the handler at the end of the function.
        On Error GoTo prograisedexeception
        ' pos counts the operand tokens read in this call; the plcode and 35 cases use pos = 1 to
        ' tell whether that token opened this expression.
        pos = 0
        ' cmdstat tells the caller why evaluation stopped. It stays 0 unless a bracket, close
        ' bracket, exit-error, plcode or 35 token ends the call.
        curprog.cmdstat = 0
        temp = 0
        getvalue = 0
2:      temp2 = curprog.getcodeinc
        pos = pos + 1
        Select Case temp2
            Case tAPPARGS
                tstr = ""

                If Environment.GetCommandLineArgs.Length > 1 Then
                    ' Index 0 holds the application path, so the first user argument is at index
                    ' 1. CSng parses it and the Integer assignment rounds it, so an argument of
                    ' 2.6 gives 3; with no arguments temp stays 0.
                    temp = CSng(Environment.GetCommandLineArgs(1)) '0 is application name
                End If

            Case Tokens.Runningtimer
                temp = doruntimer(curprog)
            Case Tokens.Bitread
                temp = runreadbit(curprog)
            Case Tokens.Bitwrite
                temp = runwritebit(curprog)
            Case Tokens.CLIPGET
                temp = runclipget(curprog)
            Case Tokens.reg
                ' Registry operations share one token and use a second token to choose the action.
                GoTo getwithpeekg
            Case Tokens.Inc     'spec GetValue
                temp = runinc(curprog)
            Case Tokens.dec     'spec GetValue
                temp = rundec(curprog)
            Case Tokens.tofloat
                temp = runtofloat(curprog)
            Case Tokens.fromfloat
                temp = runfromfloat(curprog)
            Case tBITSET
                temp = runbitset(curprog, 1)
            Case Tokens.bitget
                temp = runbitget(curprog)
            Case Tokens.KeyState
                ' The key code is a nested expression that is evaluated before the key is queried.
                temp = runkeystate(getvalue(curprog))
            Case Tokens.KeyDown
                temp = runkeydown(getvalue(curprog))
            Case tSOCK
                GoTo getwithpeekf
            Case Tokens.KRDB
                ' Val keeps only the leading numeric part of the returned text and gives 0 when
                ' there is none, so "12abc" gives 12.
                temp = Val(runKRDB(curprog))
            Case Tokens.file
                temp = Val(runfile(curprog))
            Case Tokens.file2
                temp = runfile2(curprog)
            Case tGPS
                GoTo getwithpeekf1
            Case Tokens.Com
                temp = runcomI(curprog)
                'these opcodes need to peep ahead for possible string command
            Case tACOMMAND
                ' tACOMMAND and tAWCOMMAND lead to different second-token tables. Both continue at
                ' the operator read once the sub-token is recognised.
                GoTo getintwithpeek
            Case tAWCOMMAND
                GoTo getwithpeek
            Case Tokens.lval
                ' The literal's text goes through Val, so non-numeric text contributes 0.
                temp = Val(curprog.readstringliteralvalue)
            Case Tokens.cend
                'this is for expressions without closing bracket or end token
                curprog.cmdstat = 0
                ' Leaves cmdstat at 0 and returns the value accumulated so far.
                Exit Function
            Case Tokens.imm
                ' The code word after imm is the constant itself, so it is consumed here rather
                ' than being read as the operator.
                temp2 = curprog.getcodeinc 'a constant
                temp = temp2
            Case Tokens.fval
                ' The float literal is rounded when assigned to Integer using banker's rounding,
                ' so 2.5 becomes 2 and 3.5 becomes 4.
                temp = curprog.readfloatliteralvalue
            Case Tokens.fvarb
                temp = curprog.readfloatvarbvalue(0)
            Case Tokens.Sval
                temp = Val(curprog.readstringvarbvalue(0))
            Case Tokens.varb
                temp = curprog.readintvarbvalue(0)
            Case Tokens.exiterror
                ' Stops with the exit-error status so the caller can abandon the statement; the
                ' partial result is returned.
                curprog.cmdstat = Tokens.exiterror
                Exit Function
            Case Tokens.closebracket
                curprog.cmdstat = Tokens.closebracket
                Exit Function
            ' Each tFORCE token records a cast mode and jumps back to read the next operand
            ' without leaving the loop. The mode waits there until a prefixopt token uses it.
            Case tFORCEINTMODE
                castmode = 1
                GoTo 2
            Case tFORCEFLOATMODE
                castmode = 0
                GoTo 2
            Case tFORCECHARMODE
                castmode = 2
                GoTo 2
            Case tFORCEVALMODE
                castmode = 3
                GoTo 2
            Case tFORCEASCMODE
                castmode = 4
                GoTo 2
            Case tFORCESTRINGMODE
                castmode = 5
                GoTo 2
            Case Tokens.fvarbN
                temp = curprog.readfloatvarbvalue(1)
            Case Tokens.varbN
                temp = curprog.readintvarbvalue(1)
            Case Tokens.SvarbN
                temp = Val(curprog.readstringvarbvalue(1))
            Case Tokens.varbm
                temp = curprog.readintmvarbvalue
            Case Tokens.fvarbm
                temp = curprog.readfloatmvarbvalue
            Case Tokens.Svarbm
                temp = Val(curprog.readstringmvarbvalue)
            Case Tokens.callintfunc
                temp = runcallintfunc(curprog)
            Case Tokens.callfloatfunc
                temp = runcallfloatfunc(curprog)
            Case Tokens.callstringfunc
                temp = Val(runcallstringfunc(curprog))
            Case Tokens.bracket
                curprog.cmdstat = Tokens.bracket
                Exit Function
            Case Tokens.plcode
                ' plcode ends this call with its own status when it is the first operand or when
                ' mode is 0. Otherwise it is handed back to the caller.
                If (pos = 1 Or mode = 0) Then
                    curprog.cmdstat = Tokens.plcode
                    Exit Function
                Else
                    curprog.cmdstat = 0
                    ' Steps the code position back so the caller reads this plcode token itself;
                    ' the value built so far is returned with status 0.
                    curprog.codepos -= 1
                    Exit Function
                End If
            Case 35
                ' Token 35 ends the call with its own status only when it is the first operand.
                ' Later in the expression it is pushed back like plcode, whatever mode is.
                If pos = 1 Then
                    curprog.cmdstat = 35
                    Exit Function
                Else
                    curprog.cmdstat = 0
                    curprog.codepos -= 1
                    Exit Function
                End If
            Case Tokens.prefixopt
                ' Evaluates the nested operand with the evaluator that matches the cast mode, then
                ' converts the result to Integer.
                Select Case castmode
                    Case 0
                        temp = getfloatvalue(curprog, 0)
                    Case 1
                        temp = getvalue(curprog)
                    Case 2
                        ' The mask keeps only the low 8 bits, so 300 becomes 44 and -1 becomes
                        ' 255.
                        temp = getvalue(curprog) And 255
                    Case 3
                        temp = Val(getstringvalue(curprog, 0))
                    Case 4
                        tstr = getstringvalue(curprog, 0)
                        If tstr.Length > 0 Then
                            ' Character code of the first character; an empty string gives 0.
                            temp = Asc(Mid(tstr, 1, 1))
                        Else
                            temp = 0
                        End If
                    Case 5
                        temp = Val(getstringvalue(curprog, 0))
                End Select
                ' Resets the cast so it applies to a single prefixopt only.
                castmode = 1
            Case Tokens.cquit
                Exit Function
            Case Else
                ' Unknown token: the user is asked whether to continue. Cancel sets StopEngine so
                ' that later getvalue calls return at entry; either way, scanning goes on with the
                ' next token.
                temp2 = MsgBox("Unhandled getvalue token " + temp2.ToString + " (getvalue)", MsgBoxStyle.OKCancel, vbNullString)
                If temp2 = vbCancel Then
                    StopEngine = 1
                End If
                GoTo 2
        End Select
3:      temp2 = curprog.getcodeinc  'actually an operator
        Select Case temp2
            Case Tokens.cend
                getvalue = temp
            Case Tokens.opsub
                getvalue = getvalue - temp
            Case Tokens.opadd
                getvalue += temp
            Case Tokens.multi
                getvalue = getvalue * temp
            Case Tokens.divider
                ' / divides in Double and rounds back to Integer, so 7 / 2 gives 4 and 5 / 2 gives
                ' 2. A zero divisor gives an infinite Double, and converting it to Integer raises
                ' an error that goes to the handler.
                getvalue = getvalue / temp
            Case Tokens.opand
                getvalue = getvalue And temp
            Case Tokens.opor
                getvalue = getvalue Or temp
            Case Tokens.opxor
                getvalue = getvalue Xor temp
            Case Tokens.remainder
                ' Mod with a zero divisor raises an error that goes to the handler.
                getvalue = getvalue Mod temp
            Case Tokens.power
                ' ^ works in Double and the result is rounded back, so 2 ^ 10 gives 1024.
                getvalue = getvalue ^ temp
            Case tdiv2
                ' \ truncates toward zero, so 7 \ 2 gives 3 and -7 \ 2 gives -3; a zero divisor
                ' raises an error.
                getvalue \= temp
        End Select

        ' Loops back for the next operand; only a terminator token or an error leaves the loop.
        GoTo 2

        'here for varbs that stop at the ',' or the eol
        'and so need a string indicator
getintwithpeek:
        ' The second token chooses the function, and its arguments follow in the stream as nested
        ' expressions.
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case Tokens.strlookup
                temp = Runstrlookup(curprog)
            Case Tokens.strlookdown
                temp = runstrlookdown(curprog)
            Case tGETARGS '$ with no parameters
                ' Total count of the string, integer and float arguments passed to the program.
                temp = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
            Case tGETARGSINT '# variable name
                temp = curprog.Passedints
            Case tGETARGSFLOAT '& variable name
                temp = curprog.Passedfloats
            Case tGETARGSSTRING '% variable name
                temp = curprog.Passedstrings
                'string functions
            Case tFORMAT
                ' The float is formatted with the given pattern, and Val reads a number back from
                ' the resulting text.
                temp = Val(Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0)))
                'Math functions
            Case tABS
                temp = Abs(getvalue(curprog))
            Case tACOS
                ' Math functions receive the nested integer widened to Double, and their Double
                ' result is rounded back to Integer. For example, Acos of 0 gives 2 and Sqrt of 10
                ' gives 3.
                temp = Acos(getvalue(curprog))
            Case tASIN
                temp = Asin(getvalue(curprog))
            Case tATAN
                temp = Atan(getvalue(curprog))
            Case tATAN2
                ' Two-argument functions read their arguments left to right from the stream, so
                ' Atan2 takes y first and then x.
                temp = Atan2(getvalue(curprog), getvalue(curprog))
            Case tCEILING
                temp = Ceiling(getvalue(curprog))
            Case tCOS
                temp = Cos(getvalue(curprog))
            Case tCOSH
                temp = Cosh(getvalue(curprog))
            Case tEXP
                temp = Exp(getvalue(curprog))
            Case tFLOOR
                temp = Floor(getvalue(curprog))
            Case tLOG
                temp = Log(getvalue(curprog))
            Case tLOG10
                temp = Log10(getvalue(curprog))
            Case tMAX
                temp = Max(getvalue(curprog), getvalue(curprog))
            Case tMIN
                temp = Min(getvalue(curprog), getvalue(curprog))
            Case tPOW
                temp = Pow(getvalue(curprog), getvalue(curprog))
            Case tROUND
                temp = Round(getvalue(curprog))
            Case tSIN
                temp = Sin(getvalue(curprog))
            Case tSINH
                temp = Sinh(getvalue(curprog))
            Case tTAN
                temp = Tan(getvalue(curprog))
            Case tTANH
                temp = Tanh(getvalue(curprog))
            Case tSQRT
                temp = Sqrt(getvalue(curprog))
            Case 94          'debug
                temp = 1
            Case Tokens.runrandom
                temp = runrandom(curprog)
            Case Tokens.lookup
                temp = runlookup(curprog)
            Case Tokens.lookdown
                temp = runlookdown(curprog)
            Case tGETTICS
                temp = rungettics(curprog)
            Case Tokens.peek
                temp = runpeek(curprog)
            Case Tokens.getlabel
                temp = rungetlabel(curprog)
            Case Tokens.mid
                temp = Val(runmid(curprog))
            Case Tokens.Left
                temp = Val(runleft(curprog))
            Case Tokens.Right
                temp = Val(runright(curprog))
            Case Tokens.len
                temp = runlen(curprog)
            Case Tokens.replace
                temp = Val(runreplace(curprog))
            Case Tokens.instr
                temp = runinstr(curprog)
            Case Tokens.getword
                temp = rungetword(curprog)
            Case Tokens.upper
                ' The string result is converted implicitly when assigned to the Integer temp.
                ' Only numeric text yields a number; other text raises a conversion error that the
                ' handler records.
                temp = getstringvalue(curprog, 0).ToUpper
            Case Tokens.lower
                temp = getstringvalue(curprog, 0).ToLower
            Case Tokens.proper
                tstr = (getstringvalue(curprog, 0))
                If tstr.Length > 0 Then
                    ' Assigning to Mid replaces the first character in place with its uppercase
                    ' form.
                    Mid(tstr, 1, 1) = Mid(tstr, 1, 1).ToUpper
                Else
                    tstr = ""
                End If
                temp = tstr
            Case tCALCRPN
                ' GetRPN receives two strings, read in stream order.
                temp = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
            Case tGETOWNER
                temp = getowner()
            Case Tokens.trim
                temp = runtrim(curprog, 0)
            Case tTRIMEND
                temp = runtrim(curprog, 1)
            Case tTRIMSTART
                temp = runtrim(curprog, 2)
            Case Tokens.beginswith
                temp = runbeginswith(curprog)
            Case Tokens.endswith
                temp = runendswith(curprog)
            Case Tokens.parse
                temp = runparsevalue(curprog)
            Case Tokens.insert
                temp = runinsert(curprog)
            Case Tokens.overlay
                temp = runoverlay(curprog)
                'UI functions

            Case tCOLORBOX
                temp = doruncolorbox(curprog)
            Case tAPPINFO
                temp = dorunappinfo(curprog)
            Case tINPUTBOX
                temp = Val(Runinputbox(curprog))
            Case tMSGBOX
                temp = runmsgbox(curprog)
                'time and date functions
            Case Tokens.args
                temp = Val(runargs(curprog))
            Case Tokens.gettime
                temp = rungettime(curprog)
            Case Tokens.getdate
                temp = rungetdate(curprog)
                'word functions
            Case Tokens.wild
                temp = runwild(curprog)
            Case Tokens.hex
                temp = runhex(curprog)
                'float functions
            Case Tokens.iff
                ' Fix truncates toward zero, so 2.9 gives 2 and -2.9 gives -2.
                temp = Fix(getfloatvalue(curprog, 0))
            Case Tokens.fuzzy
                temp = runfuzzy(curprog)
            Case Else
                ' An unknown sub-token is skipped, and evaluation resumes by reading the next
                ' operand token.
                GoTo 2
        End Select

        ' A recognised function has produced the operand, so control goes straight to the operator
        ' read.
        GoTo 3
getwithpeek:
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case Tokens.btncount
                ' Returns the button's count as it was before this call. A second argument other
                ' than -1 then stores a new count.
                arg1 = getvalue(curprog)
                temp = ZWinForm.ZeusButtonArray(arg1).counts

                arg2 = getvalue(curprog)
                ' -1 as the second argument means query only.
                If arg2 = -1 Then GoTo 3
                ZWinForm.ZeusButtonArray(arg1).counts = arg2
                GoTo 3
            Case Tokens.boxval
                arg1 = getvalue(curprog)
                temp = Val(ZWinForm.ZeusTextBoxArray(arg1).Text)
                GoTo 3
            Case twinmouseup
                temp = ZWinForm.MUpFlag
                GoTo 3
            Case Tokens.mm
                temp = ZWinForm.MMoveFlag
                GoTo 3
            Case Tokens.mb
                temp = ZWinForm.MDownFlag
                GoTo 3
            Case Tokens.tmx
                temp = ZWinForm.tMMX
                GoTo 3
            Case Tokens.tmy
                temp = ZWinForm.tMMY
                GoTo 3
            Case Tokens.curx
                temp = ZWinForm.MX
                GoTo 3
            Case Tokens.cury
                temp = ZWinForm.MY
                GoTo 3
            Case Tokens.mcheck
                arg1 = getvalue(curprog)
                arg2 = getvalue(curprog)
                ' With index 0, the first menu slot from 1 to 25 whose flag is set and whose item
                ' value is positive is returned, and cleared when the second argument is 0. For
                ' example, slot 4 holding 1 with arguments 0, 0 returns 4 and sets slot 4 to 0. If
                ' no slot matches, index 0 fails the range check below and gives 0.
                If arg1 = 0 Then
                    For cou = 1 To 25
                        If Module1.ZeusMenuFlags(cou) = 1 And MenuItems(cou) > 0 Then
                            temp = cou
                            If arg2 = 0 Then
                                MenuItems(cou) = 0
                            End If
                            GoTo 3
                        End If
                    Next

                End If
                ' Indexes outside 1 to 25 and unflagged slots read as 0 and are never written.
                If arg1 < 1 Or arg1 > 25 Then
                    temp = 0
                    GoTo 3
                End If
                If Module1.ZeusMenuFlags(arg1) = 0 Then
                    temp = 0
                    GoTo 3
                End If
                ' Otherwise the slot's item value is returned and, unless the second argument is
                ' -1, replaced by it.
                temp = MenuItems(arg1)
                If arg2 = -1 Then GoTo 3
                MenuItems(arg1) = arg2
                GoTo 3

            Case Tokens.addimage
                tstr = getstringvalue(curprog, 0)
                ' Reuses the first image index whose ZeusImages entry is 0, loads the named bitmap
                ' there and returns that index.
                For cou = 0 To ZWinForm.ZeusImageArray.Length - 1
                    If ZWinForm.ZeusImages(cou) = 0 Then
                        ZWinForm.ZeusAddBitmap(cou, tstr)
                        temp = cou
                        GoTo 3
                    End If
                Next
                ' With no free index, the index one past the end of ZeusImageArray is used and
                ' returned.
                cou = ZWinForm.ZeusImageArray.Length
                ZWinForm.ZeusAddBitmap(cou, tstr)
                temp = cou
                GoTo 3
            Case Tokens.bitmap
                ' The two nested arguments are passed to ZeusCreateBitMap after the index; the
                ' index is chosen the same way as for addimage.
                arg1 = getvalue(curprog)
                arg2 = getvalue(curprog)
                For cou = 0 To ZWinForm.ZeusImageArray.Length - 1
                    If ZWinForm.ZeusImages(cou) = 0 Then
                        ZWinForm.ZeusCreateBitMap(cou, arg1, arg2)
                        temp = cou
                        GoTo 3
                    End If
                Next
                cou = ZWinForm.ZeusImageArray.Length
                ZWinForm.ZeusCreateBitMap(cou, arg1, arg2)
                temp = cou
                GoTo 3
            Case Tokens.allbutton
                ' AllButtons is read and then reset to 0, so a second read returns 0 until the
                ' value is set again.
                temp = AllButtons
                AllButtons = 0
                GoTo 3
            Case Tokens.selval
                arg1 = getvalue(curprog)
                ' Val of the selected text in the indexed text box; an empty or non-numeric
                ' selection gives 0.
                temp = Val(ZWinForm.ZeusTextBoxArray(arg1).SelectedText)
                GoTo 3
                'window fields

            Case Tokens.textheight
                temp = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
            Case Tokens.textwidth
                temp = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
            Case Else
                GoTo 2
        End Select

        GoTo 3
getwithpeekf:
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case tSOCKDATA
                temp = procsockdata(curprog)
                GoTo 3
            ' The sub-token itself is passed on, so procsockdata2 can tell which query was asked.
            Case tSOCKSTATE, tSOCKERROR
                temp = procsockdata2(curprog, temp2)
                GoTo 3
            Case tSOCKBUFF
                temp = procsockdata2(curprog, tSOCKBUFF)
                GoTo 3
            Case tSOCKINPUT
                arg1 = getvalue(curprog) ' get the index
                ' A negative index is treated as 0. An index above SocketIndex, or a slot not
                ' marked used, gives 0 without touching the socket.
                If arg1 < 0 Then arg1 = 0
                If arg1 > SocketIndex Then temp = 0 : GoTo 3
                If SocketUsed(arg1) = 0 Then temp = 0 : GoTo 3
                temp = SocketsC(arg1).InputString
                GoTo 3
            Case tSOCKQUICKCHECK
                temp = procsockdata2(curprog, temp2)
                GoTo 3
            Case tSOCKGETBYTE
                arg1 = getvalue(curprog) ' get the index
                If arg1 < 0 Then arg1 = 0
                If arg1 > SocketIndex Then temp = 0 : GoTo 3
                If SocketUsed(arg1) = 0 Then temp = 0 : GoTo 3
                temp = SocketsC(arg1).getbyte
                GoTo 3
            Case Else
                GoTo 2
        End Select
getwithpeekf1:
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case tGPSDONE
                temp = GPSDecode.GPSstatus
                GoTo 3
            Case tGPSUTIME
                ' GPS fields held as text are read through Val, so any non-numeric tail is dropped
                ' and text with no leading number gives 0.
                temp = Val(GPSDecode.UTCTime)
                GoTo 3
            Case tGPSUDATE
                temp = Val(GPSDecode.UTCDate)
                GoTo 3
            Case tGPSLATITUDE
                temp = Val(GPSDecode.Latitude)
                GoTo 3
            Case tGPSLONGITUDE
                temp = Val(GPSDecode.Longitude)
                GoTo 3
            Case tGPSLATITUDEHEM
                temp = Val(GPSDecode.LatitudeHemisphere)
                GoTo 3
            Case tGPSLONGITUDEHEM
                temp = Val(GPSDecode.LongitudeHemisphere)
                GoTo 3
            Case tGPSTIME
                temp = Val(GPSDecode.LocalTime)
                GoTo 3
            Case tGPSDATE
                temp = Val(GPSDecode.LocalDate)
                GoTo 3
            Case tGPSSATELLITES
                temp = Val(GPSDecode.NumberOfSatellites)
                GoTo 3
            Case tGPSALTITUDE
                temp = Val(GPSDecode.Altitude)
                GoTo 3
            Case tGPSCOURSE
                temp = Val(GPSDecode.CourseOverGround)
                GoTo 3
            Case tGPSSPEED
                temp = Val(GPSDecode.SpeedOverGround)
                GoTo 3
            Case tGPSUNITLAT
                temp = GPSDecode.GPSunitlat
                GoTo 3
            Case tGPSUNITLONG
                temp = GPSDecode.GPSunitlong
                GoTo 3
            Case tGPSLATITUDEDEC
                temp = GPSDecode.GPSlatitudedec
                GoTo 3
            Case tGPSLONGITUDEDEC
                temp = GPSDecode.GPSlongitudedec
                GoTo 3

            Case tGPSCALCDIST
                ' Reads four nested integer expressions in stream order as x1, y1, x2, y2. After
                ' End Select this case reaches the operator read.
                x1 = getvalue(curprog)
                y1 = getvalue(curprog)
                x2 = getvalue(curprog)
                y2 = getvalue(curprog)
                temp = GPSDecode.calcdist(x1, y1, x2, y2)
            Case Else
                GoTo 2
        End Select
        GoTo 3
getwithpeekg:
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case tREGCREATEKEY
                ' Each registry action reads its own arguments from the stream and returns its
                ' result as the operand.
                temp = runregcreate(curprog)
                GoTo 3
            Case tREGDELETEKEY
                temp = runregdelete(curprog)
                GoTo 3
            Case tREGGETVALUE
                temp = runreggetvalue(curprog)
                GoTo 3
            Case tREGSETVALUE
                temp = runregsetvalue(curprog)
                GoTo 3
            Case tREGDELETEVALUE
                temp = runregdeletevalue(curprog)
                GoTo 3
            Case Else
                GoTo 2
        End Select
' Error handler: procerror records the failure. When lasterrorproc is 3 the same error number is
' raised again to the caller; otherwise Resume Next continues with the statement after the one
' that failed, so the operand being computed keeps its earlier value.
prograisedexeception:
        procerror(curprog)
        If progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Function
    ''' <summary>
    ''' Copies the current code position and the active Err description and number into progdata and
    ''' sets lasterrorflag. It must run while Err still holds the failure, as it does in getvalue's
    ''' handler. When lasterrorproc is 2 it also writes the message to the program's console.
    ''' </summary>
    Public Sub procerror(ByVal curprog As progdef)

        progdata.lasterrorcodepos = curprog.codepos
        progdata.lasterrorflag = 1
        progdata.lasterrormsg = Err.Description
        progdata.lasterrornum = Err.Number

        If progdata.lasterrorproc = 2 Then
            ConsoleWrite(curprog, "Exception!!! " + Err.Description + vbCrLf)
        End If
    End Sub
End Module
