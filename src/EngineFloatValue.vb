' Evaluates a numeric expression held in a program's token stream and returns it as a Single.
' getfloatvalue reads codes one at a time from curprog with getcodeinc. Each operand code puts a
' value in operand, and the code after it is an operator that folds operand into the running total
' tnum, strictly left to right with no precedence. Function, form, socket, GPS and registry codes
' each read a second sub-code in their own labelled section. Many of them get their arguments by
' calling getfloatvalue, getvalue or getstringvalue recursively on the same program, so every call
' consumes tokens from the shared code position. Evaluation stops at an end, bracket, error or
' quit code, and most of these leave the stopping code in curprog.cmdstat for the caller.
Partial Module Engine

    '   ******************************************************************
    '   *                   floating point expression evaluator        *
    '   * cos(),acos(),sin(),asin(),tan(),atan() :radians not degrees   *
    '   ******************************************************************
    Function getfloatvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As Single
        ' OPT holds the mode chosen by the last force-mode code and is read only by the next
        ' prefixopt operand. VB zero-initializes locals, so it starts at 0, which is float mode.
        Dim op, tok, OPT As Integer
        Dim operand As Single
        Dim tnum As Single
        ' cnt counts every code read in operand position, force-mode codes included. The plcode
        ' and 35 cases use it to tell whether they are the very first code of this expression.
        Dim cnt As Integer
        Dim arg2 As Integer
        Dim DS As String
        Dim imagesource As String
        Dim arg1 As Integer
        Dim newcount As Integer
        Dim A1 As Integer
        ' When the engine has been stopped, the function returns the default 0 without reading any
        ' code and leaves cmdstat as it was.
        If StopEngine = 1 Then Exit Function
        ' Runtime errors raised anywhere in the loop below, including conversion errors and errors
        ' passed up from the run* helpers, jump to badexit.
        On Error GoTo badexit
        cnt = 0
        ' cmdstat is cleared so the caller sees 0 unless one of the terminating codes below sets
        ' it. Nested calls made while evaluating arguments also write to it.
        curprog.cmdstat = 0
        operand = 0
        tnum = 0
        Do
            ' Each pass of the loop reads one code in operand position. Most cases then jump to
            ' evalop, which reads the operator that follows.
            tok = curprog.getcodeinc
            cnt = cnt + 1
            Select Case tok
                Case tAPPARGS
                    Dim X1 As Integer
                    X1 = System.Environment.GetCommandLineArgs().Length
                    If X1 > 1 Then
                        ' Index 0 is the executable path, so only the first real argument is read.
                        ' CSng raises on text that is not a number. With no argument, operand is left
                        ' unchanged.
                        operand = CSng(Environment.GetCommandLineArgs(1))
                    End If
                    GoTo evalop
                Case Tokens.Runningtimer 'runningtimer
                    operand = doruntimer(curprog)
                    GoTo evalop
                Case Tokens.Bitread 'bitread
                    operand = runreadbit(curprog)
                    GoTo evalop
                Case Tokens.Bitwrite 'bitwrite
                    operand = runwritebit(curprog)
                    GoTo evalop
                Case Tokens.CLIPGET 'clipget
                    operand = runclipget(curprog)
                    GoTo evalop
                Case Tokens.reg 'reg function
                    ' reg, tSOCK, tGPS, tACOMMAND and tAWCOMMAND have no value of their own. Each
                    ' jumps to a section that reads one more code naming the actual command.
                    GoTo REGROUTINE
                Case Tokens.Inc 'inc
                    operand = runincF(curprog)
                    GoTo evalop
                Case Tokens.dec 'dec
                    operand = rundecF(curprog)
                    GoTo evalop
                Case Tokens.tofloat 'tofloat
                    operand = runtofloat(curprog)
                    GoTo evalop
                Case Tokens.fromfloat 'from float
                    operand = runfromfloat(curprog)
                    GoTo evalop 'from float
                Case Tokens.bitget 'bitget
                    operand = runbitget(curprog)
                    GoTo evalop
                Case Tokens.KeyState
                    ' The key code is evaluated as an integer expression and passed on.
                    operand = runkeystate(getvalue(curprog, 0))
                    GoTo evalop
                Case Tokens.KeyDown
                    operand = runkeydown(getvalue(curprog, 0))
                    GoTo evalop
                Case tSOCK 'sockets
                    GoTo SocketCommands
                Case Tokens.KRDB
                    ' String results are turned into numbers with Val, which reads only a leading
                    ' number, so text that does not start with digits gives 0.
                    operand = Val(runKRDB(curprog))
                    GoTo evalop
                Case Tokens.file 'file
                    operand = Val(runfile(curprog))
                    GoTo evalop
                Case Tokens.file2 'Local files
                    operand = runfile2(curprog)
                    GoTo evalop
                Case tGPS 'gps
                    GoTo GPSCOMMANDS
                Case Tokens.Com
                    operand = runcomS(curprog)
                    GoTo evalop
                Case tACOMMAND
                    GoTo functions
                Case tAWCOMMAND
                    GoTo formcommands
                Case Tokens.lval
                    operand = Val(curprog.readstringliteralvalue)
                    GoTo evalop
                Case Tokens.cend
                    curprog.cmdstat = 0
                    Return tnum
                Case Tokens.imm
                    ' For an immediate value, the code that follows is itself the number, so it is
                    ' consumed as the operand.
                    operand = curprog.getcodeinc
                    GoTo evalop
                Case Tokens.fval
                    operand = curprog.readfloatliteralvalue
                    GoTo evalop
                Case Tokens.fvarb
                    ' The 0 and 1 passed to the read*varbvalue methods separate the plain and N
                    ' forms of these codes. Their effect lies inside progdef.
                    operand = curprog.readfloatvarbvalue(0)
                    GoTo evalop
                Case Tokens.Sval
                    operand = Val(curprog.readstringvarbvalue(0))
                    GoTo evalop
                Case Tokens.varb
                    operand = curprog.readintvarbvalue(0)
                    GoTo evalop
                Case Tokens.exiterror
                    ' The error code is passed up through cmdstat, and the value computed so far
                    ' is returned.
                    curprog.cmdstat = Tokens.exiterror
                    Return tnum
                Case Tokens.closebracket
                    ' A closing bracket ends this nested expression. The caller checks cmdstat to
                    ' see that the group was closed.
                    curprog.cmdstat = Tokens.closebracket
                    Return tnum
                Case tFORCEINTMODE
                    OPT = 1
                    Continue Do
                Case tFORCEFLOATMODE
                    OPT = 0
                    Continue Do
                Case tFORCECHARMODE
                    OPT = 2
                    Continue Do
                Case tFORCEVALMODE
                    OPT = 3
                    Continue Do
                Case tFORCEASCMODE
                    OPT = 4
                    Continue Do
                Case tFORCESTRINGMODE
                    OPT = 5
                    Continue Do
                Case Tokens.fvarbN
                    operand = curprog.readfloatvarbvalue(1)
                    GoTo evalop
                Case Tokens.varbN
                    operand = curprog.readintvarbvalue(1)
                    GoTo evalop
                Case Tokens.SvarbN
                    operand = Val(curprog.readstringvarbvalue(1))
                    GoTo evalop
                Case Tokens.varbm
                    operand = curprog.readintmvarbvalue
                    GoTo evalop
                Case Tokens.fvarbm
                    operand = curprog.readfloatmvarbvalue
                    GoTo evalop
                Case Tokens.Svarbm
                    operand = Val(curprog.readstringmvarbvalue)
                    GoTo evalop
                Case Tokens.callintfunc 'callintfunc
                    operand = runcallintfunc(curprog)
                    GoTo evalop
                Case Tokens.callfloatfunc 'callfloatfunc
                    operand = runcallfloatfunc(curprog)
                    GoTo evalop
                Case Tokens.callstringfunc 'callstringfunc
                    operand = Val(runcallstringfunc(curprog))
                    GoTo evalop
                Case Tokens.bracket 'for ()
                    curprog.cmdstat = Tokens.bracket
                    Return tnum
                Case Tokens.plcode 'plcode
                    ' plcode ends the expression if it is the first code read, or always when mode
                    ' is 0. Otherwise it is left for the caller, as described below.
                    If (cnt = 1) Or (mode = 0) Then
                        curprog.cmdstat = Tokens.plcode
                        Return tnum
                    Else
                        curprog.cmdstat = 0
                        ' The position is stepped back one code so the caller reads the same
                        ' plcode again. cmdstat stays 0 because this call did not consume it.
                        curprog.codepos = curprog.codepos - 1
                        Return tnum
                    End If
                Case 35 'if an event button add operator it will try to convert value. 
                    ' Code 35 only ends the expression when it is the first code read. Later in an
                    ' expression it is pushed back for the caller in the same way as plcode.
                    If cnt = 1 Then
                        curprog.cmdstat = 35
                        Return tnum
                    Else
                        curprog.cmdstat = 0
                        curprog.codepos = curprog.codepos - 1
                        Return tnum
                    End If
                Case Tokens.prefixopt 'prefix xxx operand 
                    ' The argument is evaluated according to OPT. For example, in char mode a
                    ' getvalue result of 300 becomes 300 And 255 = 44, while ASC mode gives the
                    ' character code of the first character.
                    Select Case OPT
                        Case 0
                            operand = getfloatvalue(curprog, 0)
                        Case 1
                            operand = getvalue(curprog, 0)
                        Case 2
                            operand = getvalue(curprog, 0) And 255
                        Case 3
                            operand = Val(getstringvalue(curprog, 0))
                        Case 4
                            DS = getstringvalue(curprog, 0)
                            If DS.Length > 0 Then
                                operand = Asc(Mid(DS, 1, 1))
                            Else
                                ' An empty string gives 0 instead of calling Asc on nothing.
                                operand = 0
                            End If
                        Case 5
                            operand = Val(getstringvalue(curprog, 0))
                    End Select
                    ' The mode applies to this one operand only, so later prefixopt codes fall
                    ' back to float unless another force-mode code comes first.
                    OPT = 0
                    GoTo evalop
                Case Tokens.cquit 'cquit
                    ' cquit returns the total without touching cmdstat. It therefore holds 0, or
                    ' whatever a nested call inside this expression last set.
                    Return tnum
                Case Else
                    Dim rtn As Integer
                    ' For an unknown code the user is asked whether to go on. Cancel sets
                    ' StopEngine, but this loop still carries on with the next code, and only
                    ' later calls stop at the check on entry.
                    rtn = MsgBox("Unhandled getfloatvalue token " & tok.ToString & " (getvalue)", MsgBoxStyle.OkCancel)
                    If rtn = vbCancel Then StopEngine = 1
            End Select
            Continue Do
evalop:
            ' The operator code after an operand decides how it joins the total. For operands 2, 3
            ' and 4 followed by cend, opadd and multi, tnum becomes 2, then 5, then 20.
            op = curprog.getcodeinc
            Select Case op
                Case Tokens.cend
                    ' cend in operator position stores the operand outright, replacing any earlier
                    ' total. This is how the first operand of an expression is loaded.
                    tnum = operand
                    Continue Do
                Case Tokens.opsub
                    tnum = tnum - operand
                    Continue Do
                Case Tokens.opadd
                    tnum = tnum + operand
                    Continue Do
                Case Tokens.multi
                    tnum = tnum * operand
                    Continue Do
                Case Tokens.divider
                    ' This is Single division, so dividing by zero gives infinity or NaN instead
                    ' of raising an error.
                    tnum = tnum / operand
                    Continue Do
                Case Tokens.opand
                    ' CLng rounds half to even before the bitwise step, so 2.5 becomes 2 and 3.5
                    ' becomes 4. The Long result is stored back into the Single total.
                    tnum = CLng(tnum) And CLng(operand)
                    Continue Do
                Case Tokens.opor
                    tnum = CLng(tnum) Or CLng(operand)
                    Continue Do
                Case Tokens.opxor
                    tnum = CLng(tnum) Xor CLng(operand)
                    Continue Do
                Case Tokens.remainder
                    ' Floating point Mod keeps the fraction, for example 7.5 Mod 2 = 1.5.
                    tnum = tnum Mod operand
                    Continue Do
                Case Tokens.power
                    tnum = tnum ^ operand
                    Continue Do
                Case tdiv2 'div
                    ' Both sides are rounded to Long before integer division, for example 7.6 \ 2
                    ' becomes 8 \ 2 = 4. A zero divisor raises an error that goes to badexit.
                    tnum = CLng(tnum) \ CLng(operand)
                    Continue Do
                Case Else
                    ' An unknown operator is ignored and the operand is dropped. The loop then
                    ' reads the next operand code.
                    Continue Do
            End Select
functions:
            ' Every evalop case ends with Continue Do, so this section runs only when reached by
            ' GoTo from tACOMMAND. The same holds for each section after it.
            op = curprog.getcodeinc
            Select Case op
                Case Tokens.strlookup
                    operand = runstrlookup(curprog)
                    GoTo evalop
                Case Tokens.strlookdown
                    operand = runstrlookdown(curprog)
                    GoTo evalop
                Case tGETARGS 'args
                    ' args gives the total count of passed strings, ints and floats. The three
                    ' codes that follow give each count on its own.
                    operand = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                    GoTo evalop
                Case tGETARGSINT 'argsi
                    operand = curprog.Passedints
                    GoTo evalop
                Case tGETARGSFLOAT 'argsf
                    operand = curprog.Passedfloats
                    GoTo evalop
                Case tGETARGSSTRING 'argss
                    operand = curprog.Passedstrings
                    GoTo evalop
                Case tFORMAT 'Format(x,"param")
                    ' The formatted text is read back with Val, which stops at the first character
                    ' that is not part of a number. So a format that gives "1,234" yields 1.
                    operand = Val(Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0)))
                    GoTo evalop
                Case tABS
                    operand = System.Math.Abs(getfloatvalue(curprog, 0))
                    GoTo evalop
                Case tACOS
                    operand = CSng(System.Math.Acos(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tASIN
                    operand = CSng(System.Math.Asin(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tATAN
                    operand = CSng(System.Math.Atan(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tATAN2
                    ' The two arguments are evaluated in order, so the first expression is the y
                    ' value and the second is the x value of Atan2. Max, Min and Pow read their
                    ' two arguments in the same order.
                    operand = CSng(System.Math.Atan2(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tCEILING
                    operand = CSng(System.Math.Ceiling(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tCOS
                    operand = CSng(System.Math.Cos(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tCOSH
                    operand = CSng(System.Math.Cosh(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tEXP
                    operand = CSng(System.Math.Exp(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tFLOOR
                    operand = CSng(System.Math.Floor(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tLOG
                    operand = CSng(System.Math.Log(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tLOG10
                    operand = CSng(System.Math.Log10(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tMAX
                    operand = System.Math.Max(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                    GoTo evalop
                Case tMIN
                    operand = System.Math.Min(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                    GoTo evalop
                Case tPOW
                    operand = CSng(System.Math.Pow(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tROUND
                    ' Math.Round with no mode rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
                    operand = CSng(System.Math.Round(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tSIN
                    operand = CSng(System.Math.Sin(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tSINH
                    operand = CSng(System.Math.Sinh(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tTAN
                    operand = CSng(System.Math.Tan(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tTANH
                    operand = CSng(System.Math.Tanh(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case tSQRT
                    operand = CSng(System.Math.Sqrt(getfloatvalue(curprog, 0)))
                    GoTo evalop
                Case Tokens.plpi
                    operand = CSng(System.Math.PI)
                    GoTo evalop
                Case Tokens.runrandom
                    operand = runrandom(curprog)
                    GoTo evalop
                Case Tokens.lookup
                    operand = runlookup(curprog)
                    GoTo evalop
                Case Tokens.lookdown
                    operand = runlookdown(curprog)
                    GoTo evalop
                Case tGETTICS 'gettics
                    operand = rungettics(curprog)
                    GoTo evalop
                Case Tokens.peek
                    operand = runpeek(curprog)
                    GoTo evalop
                Case Tokens.getlabel 'getlabel
                    operand = rungetlabel(curprog)
                    GoTo evalop
                Case Tokens.mid
                    operand = Val(runmid(curprog))
                    GoTo evalop
                Case Tokens.Left
                    operand = Val(runleft(curprog))
                    GoTo evalop
                Case Tokens.Right
                    operand = Val(runright(curprog))
                    GoTo evalop
                Case Tokens.len
                    operand = runlen(curprog)
                    GoTo evalop
                Case Tokens.replace
                    operand = Val(runreplace(curprog))
                    GoTo evalop
                Case Tokens.instr
                    operand = runinstr(curprog)
                    GoTo evalop
                Case Tokens.getword
                    operand = rungetword(curprog)
                    GoTo evalop
                Case Tokens.upper
                    ' The string result is converted to Single implicitly. Numeric text gives its
                    ' value, and any other text raises a conversion error that is handled at
                    ' badexit. upper, lower, proper and tSOCKINPUT all work this way.
                    operand = getstringvalue(curprog, 0).ToUpper
                    GoTo evalop
                Case Tokens.lower
                    operand = getstringvalue(curprog, 0).ToLower
                    GoTo evalop
                Case Tokens.proper
                    Dim Buffer As String
                    Buffer = getstringvalue(curprog, 0)
                    If Buffer.Length > 0 Then
                        ' Only the first character is upper-cased. The rest of the string keeps
                        ' its case.
                        Mid(Buffer, 1, 1) = Mid(Buffer, 1, 1).ToUpper
                    Else
                        Buffer = ""
                    End If
                    operand = Buffer
                    GoTo evalop
                Case tCALCRPN
                    ' Two string arguments are read in order and both are passed to GetRPN.
                    operand = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
                    GoTo evalop
                Case tGETOWNER
                    operand = getowner()
                    GoTo evalop
                Case Tokens.trim 'trim
                    ' The second argument tells runtrim which form to apply: 0 for trim, 1 for
                    ' tTRIMEND and 2 for tTRIMSTART.
                    operand = runtrim(curprog, 0)
                    GoTo evalop
                Case tTRIMEND 'ltrim
                    operand = runtrim(curprog, 1)
                    GoTo evalop
                Case tTRIMSTART 'rtrim
                    operand = runtrim(curprog, 2)
                    GoTo evalop
                Case Tokens.beginswith 'beginswith
                    operand = runbeginswith(curprog)
                    GoTo evalop
                Case Tokens.endswith 'endswith
                    operand = runendswith(curprog)
                    GoTo evalop
                Case Tokens.parse 'parsevalue
                    operand = runparsevalue(curprog)
                    GoTo evalop
                Case Tokens.insert 'insert
                    operand = runinsert(curprog)
                    GoTo evalop
                Case Tokens.overlay 'overlay
                    operand = runoverlay(curprog)
                    GoTo evalop
                Case tCOLORBOX 'colorbox
                    operand = doruncolorbox(curprog)
                    GoTo evalop
                Case tAPPINFO 'getprocname
                    operand = dorunappinfo(curprog)
                    GoTo evalop
                Case tINPUTBOX 'inputbox
                    operand = Val(runinputbox(curprog))
                    GoTo evalop
                Case tMSGBOX 'msgbox
                    operand = runmsgbox(curprog)
                    GoTo evalop
                Case Tokens.args
                    operand = Val(runargs(curprog))
                    GoTo evalop
                Case Tokens.gettime
                    operand = rungettime(curprog)
                    GoTo evalop
                Case Tokens.getdate
                    operand = rungetdate(curprog)
                    GoTo evalop
                Case Tokens.wild
                    operand = runwild(curprog)
                    GoTo evalop
                Case Tokens.hex
                    operand = runhex(curprog)
                    GoTo evalop
                Case Tokens.iff
                    ' Fix truncates toward zero, so -2.7 gives -2 and 2.7 gives 2.
                    operand = Fix(getfloatvalue(curprog, 0))
                    GoTo evalop
                Case Tokens.fuzzy
                    operand = runfuzzy(curprog)
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
formcommands:
            op = curprog.getcodeinc
            Select Case op
                Case Tokens.btncount 'btncount
                    ' The button index and a new count are both read before anything is stored.
                    ' The operand always holds the count from before the update.
                    arg1 = getvalue(curprog, 0)
                    operand = ZWinForm.ZeusButtonArray(arg1).counts
                    newcount = getvalue(curprog, 0)
                    ' A new count of -1 means read only, and the stored count stays unchanged.
                    If newcount = -1 Then
                        GoTo evalop
                    Else
                        ZWinForm.ZeusButtonArray(arg1).counts = newcount
                    End If
                    GoTo evalop
                Case Tokens.boxval
                    arg1 = getvalue(curprog, 0)
                    operand = Val(ZWinForm.ZeusTextBoxArray(arg1).Text)
                    GoTo evalop
                Case Tokens.mb
                    operand = ZWinForm.MDownFlag
                    GoTo evalop
                Case Tokens.mm
                    operand = ZWinForm.MMoveFlag
                    GoTo evalop
                Case Tokens.tmx 'tmx
                    operand = ZWinForm.tMMX
                    GoTo evalop
                Case Tokens.tmy 'tmy
                    operand = ZWinForm.tMMY
                    GoTo evalop
                Case Tokens.curx 'curx
                    operand = ZWinForm.MX
                    GoTo evalop
                Case Tokens.cury 'cury
                    operand = ZWinForm.MY
                    GoTo evalop
                Case Tokens.mcheck 'mcheck
                    arg1 = getvalue(curprog, 0)
                    arg2 = getvalue(curprog, 0)
                    ' With index 0, menu slots 1 to 25 are scanned for the first one whose flag is
                    ' 1 and whose item is above 0, and that slot number is returned. When arg2 is
                    ' 0 the item is also cleared, so the next scan moves on.
                    If arg1 = 0 Then
                        For A1 = 1 To 25
                            If ZeusMenuFlags(A1) = 1 And MenuItems(A1) > 0 Then
                                If arg2 = 0 Then MenuItems(A1) = 0
                                operand = A1
                                GoTo evalop
                            End If
                        Next
                    End If
                    ' This check also catches arg1 = 0 when the scan found nothing, so that case
                    ' returns 0.
                    If arg1 < 1 Or arg1 > 25 Then
                        operand = 0
                        GoTo evalop
                    End If
                    If ZeusMenuFlags(arg1) = 0 Then
                        operand = 0
                        GoTo evalop
                    End If
                    operand = MenuItems(arg1)
                    ' For a valid slot the old item value is returned, and arg2 is then stored
                    ' unless it is -1. For example, arg1 = 3 and arg2 = 7 returns MenuItems(3) and
                    ' then sets it to 7.
                    If arg2 = -1 Then
                        GoTo evalop
                    Else
                        MenuItems(arg1) = arg2
                    End If
                    GoTo evalop
                Case Tokens.addimage 'addimage
                    imagesource = getstringvalue(curprog, 0)
                    ' The first slot whose ZeusImages entry is 0 is reused, and its index is
                    ' returned as the image handle. Note that the loop bound comes from
                    ' ZeusImageArray.Length.
                    For A1 = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(A1) = 0 Then
                            ZWinForm.ZeusAddBitmap(A1, imagesource)
                            operand = A1
                            GoTo evalop
                        End If
                    Next
                    ' If no free slot exists, the index one past the end of ZeusImageArray is
                    ' passed to ZeusAddBitmap and returned. bitmap below uses the same slot search
                    ' with a width and a height.
                    A1 = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusAddBitmap(A1, imagesource)
                    operand = A1
                    GoTo evalop
                Case Tokens.bitmap
                    arg1 = getvalue(curprog, 0)
                    arg2 = getvalue(curprog, 0)
                    For A1 = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(A1) = 0 Then
                            ZWinForm.ZeusCreateBitMap(A1, arg1, arg2)
                            operand = A1
                            GoTo evalop
                        End If
                    Next
                    A1 = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusCreateBitMap(A1, arg1, arg2)
                    operand = A1
                    GoTo evalop
                Case Tokens.allbutton
                    ' AllButtons is read and then cleared, so a second read returns 0 until
                    ' something sets it again.
                    operand = AllButtons
                    AllButtons = 0
                    GoTo evalop
                Case Tokens.selval
                    arg1 = getvalue(curprog, 0)
                    operand = Val(ZWinForm.ZeusTextBoxArray(arg1).SelectedText)
                    GoTo evalop
                Case Tokens.textheight 'textheight
                    operand = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
                    GoTo evalop
                Case Tokens.textwidth 'textwidth
                    operand = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
SocketCommands:
            op = curprog.getcodeinc
            Select Case op
                Case tSOCKDATA
                    operand = procsockdata(curprog)
                    GoTo evalop
                Case tSOCKSTATE
                    operand = procsockdata2(curprog, tSOCKSTATE)
                    GoTo evalop
                Case tSOCKERROR
                    operand = procsockdata2(curprog, tSOCKERROR)
                    GoTo evalop
                Case tSOCKBUFF
                    operand = procsockdata2(curprog, tSOCKBUFF)
                    GoTo evalop
                Case tSOCKINPUT 'stringmtcpread
                    ' A negative socket index is clamped to 0. An index above SocketIndex, or a
                    ' slot not in use, gives 0 instead of touching SocketsC.
                    arg1 = getvalue(curprog, 0)
                    If arg1 < 0 Then arg1 = 0
                    If arg1 > SocketIndex Then
                        operand = 0
                        GoTo evalop
                    End If
                    If SocketUsed(arg1) = 0 Then
                        operand = 0
                        GoTo evalop
                    End If
                    operand = SocketsC(arg1).InputString
                    GoTo evalop
                Case tSOCKQUICKCHECK
                    operand = procsockdata2(curprog, tSOCKQUICKCHECK)
                    GoTo evalop
                Case tSOCKGETBYTE
                    arg1 = getvalue(curprog, 0)
                    If arg1 < 0 Then arg1 = 0
                    If arg1 > SocketIndex Then
                        operand = 0
                        GoTo evalop
                    End If
                    If SocketUsed(arg1) = 0 Then
                        operand = 0
                        GoTo evalop
                    End If
                    operand = SocketsC(arg1).getbyte
                    GoTo evalop
                Case tSOCKOUTPUT, tSOCKCLEARE 'stringgo
                    ' These codes produce no operand, so the loop goes straight on to the next
                    ' operand code without reading an operator.
                    Continue Do
                Case Else
                    Continue Do
            End Select
GPSCOMMANDS:
            op = curprog.getcodeinc
            Select Case op
                Case tGPSDONE
                    operand = GPSDecode.GPSstatus
                    GoTo evalop
                Case tGPSUTIME
                    ' Text fields from GPSDecode go through Val, so only their leading number
                    ' counts.
                    operand = Val(GPSDecode.UTCTime)
                    GoTo evalop
                Case tGPSUDATE
                    operand = Val(GPSDecode.UTCDate)
                    GoTo evalop
                Case tGPSLATITUDE
                    operand = Val(GPSDecode.Latitude)
                    GoTo evalop
                Case tGPSLONGITUDE
                    operand = Val(GPSDecode.Longitude)
                    GoTo evalop
                Case tGPSLATITUDEHEM
                    ' The hemisphere values are passed through Val, so a letter such as "N" gives
                    ' 0.
                    operand = Val(GPSDecode.LatitudeHemisphere)
                    GoTo evalop
                Case tGPSLONGITUDEHEM
                    operand = Val(GPSDecode.LongitudeHemisphere)
                    GoTo evalop
                Case tGPSTIME
                    operand = Val(GPSDecode.LocalTime)
                    GoTo evalop
                Case tGPSDATE
                    operand = Val(GPSDecode.LocalDate)
                    GoTo evalop
                Case tGPSSATELLITES
                    operand = Val(GPSDecode.NumberOfSatellites)
                    GoTo evalop
                Case tGPSALTITUDE
                    operand = Val(GPSDecode.Altitude)
                    GoTo evalop
                Case tGPSCOURSE
                    operand = Val(GPSDecode.CourseOverGround)
                    GoTo evalop
                Case tGPSSPEED
                    operand = Val(GPSDecode.SpeedOverGround)
                    GoTo evalop
                Case tGPSUNITLAT
                    ' These unit and decimal position fields are assigned directly, with no Val
                    ' step.
                    operand = GPSDecode.GPSunitlat
                    GoTo evalop
                Case tGPSUNITLONG
                    operand = GPSDecode.GPSunitlong
                    GoTo evalop
                Case tGPSLATITUDEDEC
                    operand = GPSDecode.GPSlatitudedec
                    GoTo evalop
                Case tGPSLONGITUDEDEC
                    operand = GPSDecode.GPSlongitudedec
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
REGROUTINE: 'registry commands
            ' The registry sub-code picks the operation, and each run* helper reads its own
            ' arguments from curprog.
            op = curprog.getcodeinc
            Select Case op
                Case tREGCREATEKEY
                    operand = runregcreate(curprog)
                    GoTo evalop
                Case tREGDELETEKEY
                    operand = runregdelete(curprog)
                    GoTo evalop
                Case tREGGETVALUE
                    operand = runreggetvalue(curprog)
                    GoTo evalop
                Case tREGSETVALUE
                    operand = runregsetvalue(curprog)
                    GoTo evalop
                Case tREGDELETEVALUE
                    operand = runregdeletevalue(curprog)
                    GoTo evalop
                Case Else
                    Continue Do
            End Select
        Loop
' procerror runs first. When lasterrorproc is 3, the same error number is raised again from inside
' the handler, so it passes to the caller. Otherwise Resume Next continues after the failing
' statement, and operand keeps whatever value it already had.
badexit:
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then
            Err.Raise(Err.Number)
        End If
        Resume Next
    End Function

End Module
