Imports System.Math

Imports ZeusRunTime.KR.EngineObj

Partial Module Engine

    Public Function getvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As Integer
        'returns an integer value giving the value of an intval or expression

        Dim temp, temp2, pos, cou As Integer
        Dim tstr As String
        Dim arg1, arg2 As Integer
        Dim x1, y1, x2, y2 As Integer
        Dim delta As Integer = 1

        ' Once StopEngine is set, every call returns 0 at once without reading any code.
        If StopEngine = 1 Then Exit Function
        On Error GoTo prograisedexeception
        pos = 0
        ' cmdstat is cleared so the caller never sees a terminator left over from an earlier call.
        curprog.cmdstat = 0
        temp = 0
        getvalue = 0
2:      temp2 = curprog.getcodeinc
        ' pos counts operand tokens read, including type prefixes and skipped tokens, so pos = 1
        ' only for the very first token.
        pos = pos + 1
        Select Case temp2
            Case 141
                tstr = ""

                ' Argument 0 is the program name, so argument 1 is the first user argument. With
                ' no argument the result is 0, and a non-numeric argument raises an error.
                If Environment.GetCommandLineArgs.Length > 1 Then
                    temp = CSng(Environment.GetCommandLineArgs(1)) '0 is application name
                End If

            Case 135
                temp = doruntimer(curprog)
            Case 132
                temp = runreadbit(curprog)
            Case 131
                temp = runwritebit(curprog)
            Case 128
                temp = runclipget(curprog)
            Case 170
                GoTo getwithpeekg
            Case 125     'spec GetValue
                temp = runinc(curprog)
            Case 126     'spec GetValue
                temp = rundec(curprog)
            Case 139
                temp = runtofloat(curprog)
            Case 140
                temp = runfromfloat(curprog)
            Case 123
                temp = runbitset(curprog, 1)
            Case 124
                temp = runbitget(curprog)
            Case 116
                temp = runkeystate(getvalue(curprog))
            Case 117
                temp = runkeydown(getvalue(curprog))
            Case 165
                GoTo getwithpeekf
            Case 162
                temp = Val(runKRDB(curprog))
            Case 159
                temp = Val(runfile(curprog))
            Case 160
                temp = runfile2(curprog)
            Case 151
                GoTo getwithpeekf1
            Case 145
                temp = runcomI(curprog)
                'these opcodes need to peep ahead for possible string command
            Case 41
                GoTo getintwithpeek
            Case 44
                GoTo getwithpeek
            Case 5
                temp = Val(curprog.readstringliteralvalue)
            Case 0
                'this is for expressions without closing bracket or end token
                curprog.cmdstat = 0
                Exit Function
            Case 11
                ' The constant's value is the next code word itself.
                temp2 = curprog.getcodeinc 'a constant
                temp = temp2
            Case 18
                temp = curprog.readfloatliteralvalue
            Case 19
                temp = curprog.readfloatvarbvalue(0)
            Case 23
                temp = Val(curprog.readstringvarbvalue(0))
            Case 2
                temp = curprog.readintvarbvalue(0)
            Case 8
                ' Terminator tokens 8, 28 and 9 stop the expression and pass their own code back
                ' in cmdstat.
                curprog.cmdstat = 8
                Exit Function
            Case 28
                curprog.cmdstat = 28
                Exit Function
            Case 36
                ' Tokens 36 to 43 only choose how the next token 33 sub-expression is converted,
                ' then loop to read that token. The default is 1, integer.
                delta = 1
                GoTo 2
            Case 37
                delta = 0
                GoTo 2
            Case 38
                delta = 2
                GoTo 2
            Case 39
                delta = 3
                GoTo 2
            Case 40
                delta = 4
                GoTo 2
            Case 43
                delta = 5
                GoTo 2
            Case 22
                temp = curprog.readfloatvarbvalue(1)
            Case 21
                temp = curprog.readintvarbvalue(1)
            Case 42
                temp = Val(curprog.readstringvarbvalue(1))
            Case 45
                temp = curprog.readintmvarbvalue
            Case 46
                temp = curprog.readfloatmvarbvalue
            Case 47
                temp = Val(curprog.readstringmvarbvalue)
            Case 70
                temp = runcallintfunc(curprog)
            Case 71
                temp = runcallfloatfunc(curprog)
            Case 72
                temp = Val(runcallstringfunc(curprog))
            Case 9
                curprog.cmdstat = 9
                Exit Function
            Case 10
                ' Token 10 ends the expression only as the first operand or when mode is 0. In any
                ' other case codepos steps back one, so the caller reads the same token 10 again.
                If (pos = 1 Or mode = 0) Then
                    curprog.cmdstat = 10
                    Exit Function
                Else
                    curprog.cmdstat = 0
                    curprog.codepos -= 1
                    Exit Function
                End If
            Case 35
                ' Token 35 ends the expression only when it is the first operand. Later, it is
                ' pushed back for the caller to read.
                If pos = 1 Then
                    curprog.cmdstat = 35
                    Exit Function
                Else
                    curprog.cmdstat = 0
                    curprog.codepos -= 1
                    Exit Function
                End If
            Case 33
                ' The sub-expression is converted by the prefix type. Type 2 keeps only the low
                ' byte, so 300 becomes 44. Type 4 takes the character code of the first character,
                ' and an empty string gives 0. Types 3 and 5 use Val, so "12ab" gives 12 and "abc"
                ' gives 0.
                Select Case delta
                    Case 0
                        temp = getfloatvalue(curprog, 0)
                    Case 1
                        temp = getvalue(curprog)
                    Case 2
                        temp = getvalue(curprog) And 255
                    Case 3
                        temp = Val(getstringvalue(curprog, 0))
                    Case 4
                        tstr = getstringvalue(curprog, 0)
                        If tstr.Length > 0 Then
                            temp = Asc(Mid(tstr, 1, 1)).ToString
                        Else
                            temp = 0
                        End If
                    Case 5
                        temp = Val(getstringvalue(curprog, 0))
                End Select
                ' The prefix is reset so it applies to one sub-expression only.
                delta = 1
            Case 34
                Exit Function
            Case Else
                ' For an unknown token, Cancel sets StopEngine so that later calls return 0. The
                ' unknown token is still skipped, and reading goes on with the next token.
                temp2 = MsgBox("Unhandled getvalue token " + temp2.ToString + " (getvalue)", MsgBoxStyle.OKCancel, vbNullString)
                If temp2 = vbCancel Then
                    StopEngine = 1
                End If
                GoTo 2
        End Select
3:      temp2 = curprog.getcodeinc  'actually an operator
        Select Case temp2
            ' Operator 0 replaces the running result with the operand instead of combining them.
            Case 0
                getvalue = temp
            Case 2
                getvalue = getvalue - temp
            Case 1
                getvalue += temp
            ' Integer overflow in any of these operators raises an error instead of wrapping.
            Case 3
                getvalue = getvalue * temp
            ' This is floating division, rounded back to Integer with banker's rounding: 7 / 2
            ' gives 4 and 5 / 2 gives 2. A zero divisor gives Infinity, which overflows on
            ' conversion.
            Case 4
                getvalue = getvalue / temp
            Case 5
                getvalue = getvalue And temp
            Case 6
                getvalue = getvalue Or temp
            Case 7
                getvalue = getvalue Xor temp
            Case 8
                getvalue = getvalue Mod temp
            Case 9
                getvalue = getvalue ^ temp
            ' Integer division truncates, so 7 \ 2 gives 3. A zero divisor, here or in Mod, raises
            ' an error that goes to the handler.
            Case 10
                getvalue \= temp
        End Select

        GoTo 2

        'here for varbs that stop at the ',' or the eol
        'and so need a string indicator
getintwithpeek:
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case 13
                temp = Runstrlookup(curprog)
            Case 15
                temp = runstrlookdown(curprog)
            Case 36 '$ with no parameters
                temp = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
            Case 37 '# variable name
                temp = curprog.Passedints
            Case 38 '& variable name
                temp = curprog.Passedfloats
            Case 43 '% variable name
                temp = curprog.Passedstrings
                'string functions
            Case 42
                temp = Val(Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0)))
                'Math functions
            Case 73
                temp = Abs(getvalue(curprog))
            Case 74
                temp = Acos(getvalue(curprog))
            Case 75
                temp = Asin(getvalue(curprog))
            Case 76
                temp = Atan(getvalue(curprog))
            Case 77
                ' Arguments are read from the code stream in order, so the first value read is the
                ' first argument.
                temp = Atan2(getvalue(curprog), getvalue(curprog))
            Case 78
                temp = Ceiling(getvalue(curprog))
            Case 79
                temp = Cos(getvalue(curprog))
            Case 80
                temp = Cosh(getvalue(curprog))
            Case 81
                temp = Exp(getvalue(curprog))
            Case 82
                temp = Floor(getvalue(curprog))
            Case 83
                temp = Log(getvalue(curprog))
            Case 84
                temp = Log10(getvalue(curprog))
            Case 85
                temp = Max(getvalue(curprog), getvalue(curprog))
            Case 86
                temp = Min(getvalue(curprog), getvalue(curprog))
            Case 87
                temp = Pow(getvalue(curprog), getvalue(curprog))
            Case 88
                temp = Round(getvalue(curprog))
            Case 89
                temp = Sin(getvalue(curprog))
            Case 90
                temp = Sinh(getvalue(curprog))
            Case 91
                temp = Tan(getvalue(curprog))
            Case 92
                temp = Tanh(getvalue(curprog))
            Case 93
                temp = Sqrt(getvalue(curprog))
            Case 94          'debug
                temp = 1
            Case 57
                temp = runrandom(curprog)
            Case 46
                temp = runlookup(curprog)
            Case 47
                temp = runlookdown(curprog)
            Case 54
                temp = rungettics(curprog)
            Case 50
                temp = runpeek(curprog)
            Case 53
                temp = rungetlabel(curprog)
            Case 61
                temp = Val(runmid(curprog))
            Case 62
                temp = Val(runleft(curprog))
            Case 63
                temp = Val(runright(curprog))
            Case 64
                temp = runlen(curprog)
            Case 65
                temp = Val(runreplace(curprog))
            Case 60
                temp = runinstr(curprog)
            Case 95
                temp = rungetword(curprog)
            Case 96
                ' A string result converted to Integer raises an error unless the text is numeric.
                temp = getstringvalue(curprog, 0).ToUpper
            Case 97
                temp = getstringvalue(curprog, 0).ToLower
            Case 103
                tstr = (getstringvalue(curprog, 0))
                If tstr.Length > 0 Then
                    Mid(tstr, 1, 1) = Mid(tstr, 1, 1).ToUpper
                Else
                    tstr = ""
                End If
                temp = tstr
            Case 114
                temp = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
            Case 115
                temp = getowner()
            Case 98
                temp = runtrim(curprog, 0)
            Case 99
                temp = runtrim(curprog, 1)
            Case 100
                temp = runtrim(curprog, 2)
            Case 101
                temp = runbeginswith(curprog)
            Case 102
                temp = runendswith(curprog)
            Case 104
                temp = runparsevalue(curprog)
            Case 105
                temp = runinsert(curprog)
            Case 106
                temp = runoverlay(curprog)
                'UI functions

            Case 137
                temp = doruncolorbox(curprog)
            Case 138
                temp = dorunappinfo(curprog)
            Case 59
                temp = Val(Runinputbox(curprog))
            Case 58
                temp = runmsgbox(curprog)
                'time and date functions
            Case 24
                temp = Val(runargs(curprog))
            Case 28
                temp = rungettime(curprog)
            Case 27
                temp = rungetdate(curprog)
                'word functions
            Case 129
                temp = runwild(curprog)
            Case 130
                temp = runhex(curprog)
                'float functions
            Case 134
                temp = Fix(getfloatvalue(curprog, 0))
            Case 142
                temp = runfuzzy(curprog)
            ' An unknown function token is consumed, and reading resumes with the next token as an
            ' operand.
            Case Else
                GoTo 2
        End Select

        GoTo 3
getwithpeek:
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case 5
                arg1 = getvalue(curprog)
                ' The result is the button count before any update. A second argument of -1 leaves
                ' the count unchanged, and any other value is stored.
                temp = ZWinForm.ZeusButtonArray(arg1).counts

                arg2 = getvalue(curprog)
                If arg2 = -1 Then GoTo 3
                ZWinForm.ZeusButtonArray(arg1).counts = arg2
                GoTo 3
            Case 6
                arg1 = getvalue(curprog)
                temp = Val(ZWinForm.ZeusTextBoxArray(arg1).Text)
                GoTo 3
            Case 45
                temp = ZWinForm.MUpFlag
                GoTo 3
            Case 46
                temp = ZWinForm.MMoveFlag
                GoTo 3
            Case 27
                temp = ZWinForm.MDownFlag
                GoTo 3
            Case 43
                temp = ZWinForm.tMMX
                GoTo 3
            Case 44
                temp = ZWinForm.tMMY
                GoTo 3
            Case 28
                temp = ZWinForm.MX
                GoTo 3
            Case 29
                temp = ZWinForm.MY
                GoTo 3
            Case 33
                arg1 = getvalue(curprog)
                arg2 = getvalue(curprog)
                ' Index 0 returns the first enabled menu item from 1 to 25 whose value is above 0.
                ' A second argument of 0 clears that value so it is reported once. If no item is
                ' found, the range check below returns 0.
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
                ' Only indices 1 to 25 with an enabled flag are valid. Anything else returns 0
                ' without writing.
                If arg1 < 1 Or arg1 > 25 Then
                    temp = 0
                    GoTo 3
                End If
                If Module1.ZeusMenuFlags(arg1) = 0 Then
                    temp = 0
                    GoTo 3
                End If
                ' As with buttons, the old value is returned, and -1 skips the store.
                temp = MenuItems(arg1)
                If arg2 = -1 Then GoTo 3
                MenuItems(arg1) = arg2
                GoTo 3

            Case 21
                tstr = getstringvalue(curprog, 0)
                ' The first slot whose ZeusImages entry is 0 is reused. When none is free, the
                ' image goes at index Length, one past the end. The slot index is returned.
                For cou = 0 To ZWinForm.ZeusImageArray.Length - 1
                    If ZWinForm.ZeusImages(cou) = 0 Then
                        ZWinForm.ZeusAddBitmap(cou, tstr)
                        temp = cou
                        GoTo 3
                    End If
                Next
                cou = ZWinForm.ZeusImageArray.Length
                ZWinForm.ZeusAddBitmap(cou, tstr)
                temp = cou
                GoTo 3
            Case 41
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
            Case 47
                ' AllButtons is read and then cleared, so each value is returned only once.
                temp = AllButtons
                AllButtons = 0
                GoTo 3
            Case 51
                arg1 = getvalue(curprog)
                temp = Val(ZWinForm.ZeusTextBoxArray(arg1).SelectedText)
                GoTo 3
                'window fields

            Case 72
                temp = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
            Case 71
                temp = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
            Case Else
                GoTo 2
        End Select

        GoTo 3
getwithpeekf:
        temp2 = curprog.getcodeinc
        Select Case temp2
            Case 663
                temp = procsockdata(curprog)
                GoTo 3
            Case 666, 665
                temp = procsockdata2(curprog, temp2)
                GoTo 3
            Case 667
                temp = procsockdata2(curprog, 667)
                GoTo 3
            Case 668
                arg1 = getvalue(curprog) ' get the index
                ' A negative index is clamped to 0. An index above SocketIndex, or a slot whose
                ' SocketUsed entry is 0, gives 0 without touching SocketsC.
                If arg1 < 0 Then arg1 = 0
                If arg1 > SocketIndex Then temp = 0 : GoTo 3
                If SocketUsed(arg1) = 0 Then temp = 0 : GoTo 3
                temp = SocketsC(arg1).InputString
                GoTo 3
            Case 670
                temp = procsockdata2(curprog, temp2)
                GoTo 3
            Case 671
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
            Case 525
                temp = GPSDecode.GPSstatus
                GoTo 3
            Case 527
                temp = Val(GPSDecode.UTCTime)
                GoTo 3
            Case 528
                temp = Val(GPSDecode.UTCDate)
                GoTo 3
            Case 529
                temp = Val(GPSDecode.Latitude)
                GoTo 3
            Case 530
                temp = Val(GPSDecode.Longitude)
                GoTo 3
            Case 532
                temp = Val(GPSDecode.LatitudeHemisphere)
                GoTo 3
            Case 531
                temp = Val(GPSDecode.LongitudeHemisphere)
                GoTo 3
            Case 533
                temp = Val(GPSDecode.LocalTime)
                GoTo 3
            Case 534
                temp = Val(GPSDecode.LocalDate)
                GoTo 3
            Case 535
                temp = Val(GPSDecode.NumberOfSatellites)
                GoTo 3
            Case 536
                temp = Val(GPSDecode.Altitude)
                GoTo 3
            Case 537
                temp = Val(GPSDecode.CourseOverGround)
                GoTo 3
            Case 538
                temp = Val(GPSDecode.SpeedOverGround)
                GoTo 3
            Case 539
                temp = GPSDecode.GPSunitlat
                GoTo 3
            Case 540
                temp = GPSDecode.GPSunitlong
                GoTo 3
            Case 541
                temp = GPSDecode.GPSlatitudedec
                GoTo 3
            Case 542
                temp = GPSDecode.GPSlongitudedec
                GoTo 3

            Case 543
                ' Four integers are read in the order x1, y1, x2, y2 before the distance is
                ' computed.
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
            Case 680
                temp = runregcreate(curprog)
                GoTo 3
            Case 681
                temp = runregdelete(curprog)
                GoTo 3
            Case 683
                temp = runreggetvalue(curprog)
                GoTo 3
            Case 682
                temp = runregsetvalue(curprog)
                GoTo 3
            Case 684
                temp = runregdeletevalue(curprog)
                GoTo 3
            Case Else
                GoTo 2
        End Select
' On any runtime error the fault is logged through procerror. When lasterrorproc is 3, the error
' is raised again out of getvalue to the caller. Otherwise Resume Next skips the failing
' statement, so temp or getvalue keeps whatever it held before.
prograisedexeception:
        procerror(curprog)
        If progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Function
    Public Sub procerror(ByVal curprog As progdef)

        ' The code position recorded here is the one after the failing token was read.
        progdata.lasterrorcodepos = curprog.codepos
        progdata.lasterrorflag = 1
        progdata.lasterrormsg = Err.Description
        progdata.lasterrornum = Err.Number

        ' When lasterrorproc is 2, the error is also written to the program's console.
        If progdata.lasterrorproc = 2 Then
            ConsoleWrite(curprog, "Exception!!! " + Err.Description + vbCrLf)
        End If
    End Sub
End Module
