' Evaluates the engine's print and string expressions and its assignment statements, and manages
' the console output pane, sound playback and debug text. runprint reads code values one after
' another through curprog.getcodeinc. Each item's value goes into temp1 and is then folded into an
' accumulator, temp2, by a combine code that follows the item. The accumulator is written to the
' console at separator codes, or returned on cquit. ConsoleWrite, SetConsole and SetForm share the
' Output control, ZWinForm and the ConsoleFlag/ConsoleMode/FormFlag globals. The assignment
' routines read a target slot from the code before they evaluate the value expression, so that
' order must match how the code was emitted.
Imports System.IO
Imports System.Math
Imports System.Net.Sockets
Imports System.Windows.Forms.Application
Imports System.Reflection
Imports Microsoft.Win32

Partial Module Engine

    ''' <summary>
    ''' Runs a loop between labels. PRLP reads one code value and the Select picks a handler.
    ''' Handlers that produce a value fall out of the Select, or jump, to runpr1. There the combine
    ''' code merges temp1 into temp2 and control returns to PRLP. Group codes (reg, socket, GPS,
    ''' functions, form) jump to their label, read one more sub-code and also end at runpr1. An
    ''' unknown sub-code returns to PRLP without combining. Only cquit returns the accumulated text.
    ''' Codes 9, 10 and tCRLF use Exit Function without assigning a result, so they return Nothing.
    ''' </summary>
    Function runprint(ByVal curprog As EngineObj.progdef) As String
        Dim cmdx As Integer
        Dim currenttoken As Integer
        ' temp1 holds the value of the item just evaluated. temp2 is the text built up from all
        ' items, and it is what gets written or returned.
        Dim temp1 As String
        Dim temp2 As String
        Dim w As Integer

        Dim templong As Long
        Dim tempint As Integer
        Dim tempint2 As Integer
        Dim tempx As Integer
        Dim tempfloat As Double
        ' This is a Single, so results routed through tempfloat2 print with Single precision,
        ' while those routed through tempfloat (a Double) keep full precision.
        Dim tempfloat2 As Single
        Dim tempstring As String
        Dim cmptype As Integer
        Dim i As Integer
        Dim i2 As Integer

        ' Mode 5 is plain string evaluation. A force-mode code changes the mode only for the next
        ' prefixopt item, which resets it to 5 afterwards.
        cmptype = 5

        ' Any runtime error in the loop jumps to stringexc. That handler either re-raises the
        ' error to the caller or resumes at the statement after the one that failed.
        On Error GoTo stringexc
        i = 0

        curprog.cmdstat = 0

        ' Both start empty, so an append or remove before any assign works on an empty
        ' accumulator.
        temp1 = ""
        temp2 = ""
PRLP:
        ' The check runs before every code value is read, so setting StopEngine (as Cancel in the
        ' unhandled-code dialog does) ends the loop on the next pass. It returns an empty string
        ' rather than temp2.
        If StopEngine = 1 Then Return ""
        currenttoken = curprog.getcodeinc()
        i = i + 1
        Select Case currenttoken

            Case tAPPARGS ' Get command line
                temp1 = ""
                ' Element 0 of GetCommandLineArgs is the program path, so joining starts at 1. For
                ' example, arguments a and b give "a,b", and no arguments give "".
                If Environment.GetCommandLineArgs().Length > 1 Then
                    For i2 = 1 To Environment.GetCommandLineArgs().Length - 1
                        If temp1 = "" Then
                            temp1 = Environment.GetCommandLineArgs(i2)
                        Else : temp1 &= "," & Environment.GetCommandLineArgs(i2)
                        End If
                    Next
                End If
            Case Tokens.Runningtimer ' Get runtime
                templong = doruntimer(curprog)
                temp1 = templong.ToString
            Case Tokens.Bitread ' Read a single bit
                tempint = runreadbit(curprog)
                temp1 = tempint.ToString
            Case Tokens.Bitwrite ' Write a single bit to a variable
                tempint = runwritebit(curprog)
                temp1 = tempint.ToString
            Case Tokens.CLIPGET ' Gets data from clipboard
                temp1 = runclipget(curprog)
            ' Registry operations are selected by a second code value read at REGROUTINE.
            Case Tokens.reg
                GoTo REGROUTINE
            Case Tokens.Inc ' Increment string variable
                temp1 = runincS(curprog)
            Case Tokens.dec ' Decrement string variable
                temp1 = rundecS(curprog)
            Case Tokens.tofloat
                tempfloat2 = runtofloat(curprog)
                temp1 = tempfloat2.ToString
            Case Tokens.fromfloat
                tempfloat2 = runfromfloat(curprog)
                temp1 = tempfloat2.ToString
            Case Tokens.bitget ' Get the value of a bit
                tempint = runbitget(curprog)
                temp1 = tempint.ToString
            Case Tokens.KeyState ' Keyboard status (CAPS; INS etc)
                tempint = runkeystate(getvalue(curprog, 0))
                temp1 = tempint.ToString
            Case Tokens.KeyDown ' Keydown or not (SHIFT, CONTROL etc)
                tempint = runkeydown(getvalue(curprog, 0))
                temp1 = tempint.ToString
            Case tSOCK ' Databases; sockets etc
                GoTo SocketCommands
            Case Tokens.KRDB
                temp1 = runKRDB(curprog)
            Case Tokens.file
                temp1 = runfile(curprog)
            Case Tokens.file2
                tempint = runfile2(curprog)
                temp1 = tempint.ToString
            Case tGPS
                GoTo GPSCOMMANDS
            Case Tokens.Com
                temp1 = runcomS(curprog)
            Case tACOMMAND
                GoTo functions
            Case tAWCOMMAND
                GoTo formcommands
            Case Tokens.lval
                temp1 = curprog.readstringliteralvalue()
            ' Writes the accumulator followed by a tab but does not clear temp2, so later items
            ' continue from the same text unless an assign replaces it.
            Case 0 ' Ends the item with a tab
                ConsoleWrite(curprog, temp2 & vbTab)
                GoTo PRLP
            Case 13
                ConsoleWrite(curprog, temp2)
                GoTo PRLP
            ' The count is taken directly from the next code word, as an inline integer, not from
            ' curprog's passed-parameter counters.
            Case Tokens.imm ' Get number of parameters passed
                tempint = curprog.getcodeinc()
                temp1 = tempint.ToString
            Case Tokens.fval
                tempfloat2 = curprog.readfloatliteralvalue()
                temp1 = tempfloat2.ToString
            Case Tokens.fvarb ' Returns Float Variable
                tempfloat2 = curprog.readfloatvarbvalue(0)
                temp1 = tempfloat2.ToString
            Case Tokens.Sval ' Returns String Variable
                temp1 = curprog.readstringvarbvalue(0)
            Case Tokens.varb ' Returns Integer Variable
                tempint = curprog.readintvarbvalue(0)
                temp1 = tempint.ToString
            ' Codes 8 and 28 are consumed and ignored, with no effect on temp1, temp2 or the mode.
            Case 8
                GoTo prlp
            Case 28
                GoTo PRLP
            ' Force-mode codes only select how the next prefixopt expression is read and
            ' formatted. They produce no item, so they loop without reaching the combine step.
            Case tFORCEINTMODE
                cmptype = 1
                GoTo prlp
            Case tFORCEFLOATMODE ' Show decimal
                cmptype = 0
                GoTo prlp
            Case tFORCECHARMODE ' Printing ANSI characters
                cmptype = 2
                GoTo PRLP
            Case tFORCEVALMODE
                cmptype = 3
                GoTo PRLP
            Case tFORCEASCMODE ' Printing ANSI codes
                cmptype = 4
                GoTo PRLP
            Case tFORCESTRINGMODE
                cmptype = 5
                GoTo PRLP
            Case Tokens.fvarbN ' Returns Float 2D Variable
                tempfloat2 = curprog.readfloatvarbvalue(1)
                temp1 = tempfloat2.ToString
            Case Tokens.varbN ' Returns Integer 2D Variable
                tempint = curprog.readintvarbvalue(1)
                temp1 = tempint.ToString
            Case Tokens.SvarbN ' Returns String 2D Variable
                temp1 = curprog.readstringvarbvalue(1)
            Case Tokens.varbm ' immediate byte value
                tempint = curprog.readintmvarbvalue()
                temp1 = tempint.ToString
            Case Tokens.fvarbm ' immediate float value
                tempfloat2 = curprog.readfloatmvarbvalue
                temp1 = tempfloat2.ToString
            Case Tokens.Svarbm ' immediate string
                temp1 = curprog.readstringmvarbvalue
            Case Tokens.callintfunc ' User defined functions
                tempint = runcallintfunc(curprog)
                temp1 = tempint.ToString
            Case Tokens.callfloatfunc ' User defined functions
                tempfloat2 = runcallfloatfunc(curprog)
                temp1 = tempfloat2.ToString
            Case Tokens.callstringfunc ' User defined functions
                temp1 = runcallstringfunc(curprog)
            ' Stops without writing anything. The function result is Nothing because it was never
            ' assigned.
            Case 9 ' end of program
                Exit Function

            Case 10
                ConsoleWrite(curprog, temp2)
                Exit Function ' end of program without newline
            Case tCRLF
                ConsoleWrite(curprog, temp2 & vbCrLf)
                Exit Function ' end of program with line added
            ' Reads one expression with the reader chosen by cmptype. In mode 2, a value of 321
            ' gives Chr(321 And 255) = Chr(65) = "A". Mode 3 passes the string through Val, so
            ' "12abc" prints as "12". In mode 4, "A" gives "65", while an empty string stays "".
            Case Tokens.prefixopt ' running operator command - do it here
                Select Case cmptype
                    Case 0 'decimal
                        tempfloat2 = getfloatvalue(curprog, 0)
                        temp1 = tempfloat2.ToString
                    Case 1 'integer
                        tempint = getvalue(curprog, 0)
                        temp1 = tempint.ToString
                    Case 2 'ANSI char
                        temp1 = Chr(getvalue(curprog, 0) And &HFF)
                    Case 3 'Fixed2
                        tempfloat = Val(getstringvalue(curprog, 0))
                        temp1 = tempfloat.ToString
                    Case 4 'ANSI code of the first character
                        temp1 = getstringvalue(curprog, 0)
                        If temp1.Length > 0 Then
                            tempint = Asc(Mid(temp1, 1, 1))
                            temp1 = tempint.ToString
                        End If
                    Case 5 'Default
                        temp1 = getstringvalue(curprog, 0)
                End Select
                cmptype = 5
            ' This is the only exit that hands the built-up text back to the caller.
            Case Tokens.cquit
                Return temp2 ' return to caller
            ' OK skips the unrecognised code and carries on with the next one. Cancel also sets
            ' StopEngine, so the next pass returns "".
            Case Else

                w = MsgBox("Unhandled print token " & currenttoken.ToString & " (getvalue)", MsgBoxStyle.OkCancel)
                If w = vbCancel Then
                    StopEngine = 1
                End If
                GoTo prlp

        End Select
' Combine step. Code 0 replaces the accumulator, 1 appends to it, and 2 removes every occurrence
' of temp1 from it. For example, temp2 "abcabc" with temp1 "b" and code 2 gives "acac". Any other
' code value drops temp1 and is itself consumed.
runpr1:

        cmdx = curprog.getcodeinc()
        Select Case cmdx
            Case 0 ' assign
                temp2 = temp1
            Case 2 ' remove
                temp2 = Replace(temp2, temp1, "")
            Case 1 ' append
                temp2 = temp2 & temp1
            Case Else : GoTo prlp
        End Select
        GoTo prlp

' Built-in functions read their operands as expressions in argument order. VB evaluates arguments
' left to right, so in Atan2, Max, Min and Pow the first getfloatvalue call takes the first
' operand emitted in the code.
functions:
        cmdx = curprog.getcodeinc()
        Select Case cmdx
            Case Tokens.strlookup ' string lookup
                temp1 = runstrlookup(curprog)
                GoTo runpr1
            Case Tokens.strlookdown
                tempint = runstrlookdown(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tGETARGS ' returns number of parameters total
                ' Total parameter count is the sum of the string, integer and float counts. For
                ' example, 1, 2 and 0 give "3".
                tempint = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                temp1 = tempint.ToString
                GoTo runpr1
            Case tGETARGSINT ' returns number of integer parameters
                temp1 = curprog.passedints.ToString
                GoTo runpr1
            Case tGETARGSFLOAT ' returns number of float parameters
                temp1 = curprog.passedfloats.ToString
                GoTo runpr1
            Case tGETARGSSTRING ' returns number of string parameters
                temp1 = curprog.passedstrings.ToString
                GoTo runpr1
            Case tFORMAT 'Added from 1.63
                ' The number operand is read before the format string, so the code must carry them
                ' in that order.
                temp1 = Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0))
                GoTo runpr1
            Case tABS
                ' Abs, Max and Min go through the Single tempfloat2, so Abs of 1.23456789012
                ' prints about 1.234568, while Sqrt and the trigonometric functions keep Double
                ' precision.
                tempfloat2 = Math.Abs(getfloatvalue(curprog, 0))
                temp1 = tempfloat2.ToString
                GoTo runpr1
            Case tACOS
                tempfloat = Math.Acos(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tASIN
                tempfloat = Math.Asin(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tATAN
                tempfloat = Math.Atan(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tATAN2
                tempfloat = Math.Atan2(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tCEILING
                tempfloat = Math.Ceiling(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tCOS
                tempfloat = Math.Cos(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tCOSH
                tempfloat = Math.Cosh(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tEXP
                tempfloat = Math.Exp(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tFLOOR
                tempfloat = Math.Floor(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tLOG
                tempfloat = Math.Log(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tLOG10
                tempfloat = Math.Log10(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tMAX
                tempfloat2 = Math.Max(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                temp1 = tempfloat2.ToString
                GoTo runpr1
            Case tMIN
                tempfloat2 = Math.Min(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                temp1 = tempfloat2.ToString
                GoTo runpr1
            Case tPOW
                tempfloat = Math.Pow(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tROUND
                ' Single-argument Math.Round rounds halves to the even neighbour, so 2.5 gives 2
                ' and 3.5 gives 4.
                tempfloat = Math.Round(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tSIN
                tempfloat = Math.Sin(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tSINH
                tempfloat = Math.Sinh(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tTAN
                tempfloat = Math.Tan(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tTANH
                tempfloat = Math.Tanh(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            Case tSQRT
                tempfloat = Math.Sqrt(getfloatvalue(curprog, 0))
                temp1 = tempfloat.ToString
                GoTo runpr1
            ' Code 94 reads no operands and always produces "1".
            Case 94
                temp1 = "1"
                GoTo RUNPR1
            Case Tokens.runrandom
                tempint = runrandom(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.lookup
                tempint = runlookup(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.lookdown
                tempint = runlookdown(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tGETTICS
                tempint = rungettics(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.peek
                tempint = runpeek(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.getlabel
                tempint = rungetlabel(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.mid
                temp1 = runmid(curprog)
                GoTo runpr1
            Case Tokens.Left
                temp1 = runleft(curprog)
                GoTo runpr1
            Case Tokens.Right
                temp1 = runright(curprog)
                GoTo runpr1
            Case Tokens.len
                tempint = runlen(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.replace
                temp1 = runreplace(curprog)
                GoTo runpr1
            Case Tokens.instr
                tempint = runinstr(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.getword
                temp1 = rungetword(curprog)
                GoTo runpr1
            Case Tokens.upper
                temp1 = getstringvalue(curprog, 0).ToUpper
                GoTo runpr1
            Case Tokens.lower
                temp1 = getstringvalue(curprog, 0).ToLower
                GoTo runpr1
            ' Only the first character is upper-cased in place by the Mid statement, and the rest
            ' is left as is. For example, "hELLO" becomes "HELLO".
            Case Tokens.proper
                tempstring = getstringvalue(curprog, 0)
                If tempstring.Length > 0 Then
                    Mid(tempstring, 1, 1) = Mid(tempstring, 1, 1).ToUpper
                Else
                    tempstring = ""
                End If
                temp1 = tempstring
                GoTo runpr1
            Case tCALCRPN
                ' Both string operands are read before GetRPN runs, first the one that becomes its
                ' first argument.
                temp1 = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
                GoTo runpr1
            Case tGETOWNER
                temp1 = Module1.getowner()
                GoTo runpr1
            Case Tokens.trim
                temp1 = runtrim(curprog, 0)
                GoTo runpr1
            Case tTRIMEND
                temp1 = runtrim(curprog, 1)
                GoTo runpr1
            Case tTRIMSTART
                temp1 = runtrim(curprog, 2)
                GoTo runpr1
            Case Tokens.beginswith
                tempint = runbeginswith(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.endswith
                tempint = runendswith(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.parse
                temp1 = runparsevalue(curprog)
                GoTo runpr1
            Case Tokens.insert
                temp1 = runinsert(curprog)
                GoTo runpr1
            Case Tokens.overlay
                temp1 = runoverlay(curprog)
                GoTo runpr1
            Case tCOLORBOX
                temp1 = doruncolorbox(curprog)
                GoTo runpr1
            Case tAPPINFO
                temp1 = dorunappinfo(curprog)
                GoTo runpr1
            Case tINPUTBOX
                temp1 = runinputbox(curprog)
                GoTo runpr1
            Case tMSGBOX
                tempint = runmsgbox(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.args
                temp1 = runargs(curprog)
                GoTo runpr1
            Case Tokens.gettime
                temp1 = rungettime(curprog)
                GoTo runpr1
            Case Tokens.getdate
                temp1 = rungetdate(curprog)
                GoTo runpr1
            Case Tokens.wild
                tempint = runwild(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.hex
                temp1 = runhex(curprog)
                GoTo runpr1
            Case Tokens.iff
                ' Fix truncates toward zero, so -2.7 gives -2 and 2.7 gives 2. The result is then
                ' stored as a Single.
                tempfloat2 = Fix(getfloatvalue(curprog, 0))
                temp1 = tempfloat2.ToString
                GoTo runpr1
            Case Tokens.fuzzy
                tempint = runfuzzy(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Else : GoTo prlp
        End Select


' Form and input-state queries. Values come from ZWinForm and the menu arrays, and some queries
' also write back a new value.
formcommands:
        cmdx = curprog.getcodeinc()
        Select Case cmdx
            ' Reads a button index, returns that button's current count, then reads a second
            ' value. -1 leaves the count alone, and any other value overwrites it. For example,
            ' index 3 with value 0 returns the old count and resets it to 0.
            Case Tokens.btncount ' BUTTON variables
                tempint = getvalue(curprog, 0)
                temp1 = Format(ZWinForm.ZeusButtonArray(tempint).counts)
                tempint2 = getvalue(curprog, 0)
                If tempint2 = -1 Then
                    GoTo RUNPR1
                End If
                ZWinForm.ZeusButtonArray(tempint).counts = tempint2
                GoTo runpr1
            Case Tokens.boxval
                tempint = getvalue(curprog, 0)
                temp1 = ZWinForm.ZeusTextBoxArray(tempint).Text
                GoTo runpr1
            Case Tokens.mb ' Mouse down flag
                tempint = ZWinForm.MDownFlag
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.mm ' Mouse moving flag
                tempint = ZWinForm.MMoveFlag
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.tmx
                tempint = ZWinForm.MMX
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.tmy
                tempint = ZWinForm.MMY
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.curx
                tempint = ZWinForm.MX
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.cury
                tempint = ZWinForm.MY
                temp1 = tempint.ToString
                GoTo runpr1
            ' The first operand is a menu index and the second is a new value. Index 0 scans slots
            ' 1 to 25 for the first one with its flag at 1 and a count above 0, returns that slot
            ' number, and clears it when the second operand is 0. If none matches, 0 falls to the
            ' range check below and yields 0.
            Case Tokens.mcheck
                tempint = getvalue(curprog, 0)
                tempint2 = getvalue(curprog, 0)
                If tempint = 0 Then
                    For tempx = 1 To 25
                        If (ZeusMenuFlags(tempx) = 1) And (MenuItems(tempx) > 0) Then
                            If tempint2 = 0 Then MenuItems(tempx) = 0
                            temp1 = tempx
                            GoTo RUNPR1
                        End If
                    Next
                End If
                ' An index outside 1 to 25, or a slot whose flag is 0, yields 0 without touching
                ' MenuItems.
                If (tempint < 1) Or (tempint > 25) Then
                    temp1 = 0
                    GoTo RUNPR1
                End If
                If ZeusMenuFlags(tempint) = 0 Then
                    temp1 = 0
                    GoTo RUNPR1
                End If
                ' Returns the slot's stored value, then stores the second operand unless it is -1.
                ' For example, index 5 with value 0 returns the old value and sets it to 0.
                temp1 = Format(MenuItems(tempint))
                If tempint2 = -1 Then GoTo runpr1
                MenuItems(tempint) = tempint2
                GoTo runpr1
            ' Loads an image into the first slot whose ZeusImages entry is 0 and returns that slot
            ' number. If every slot is taken, it passes ZeusImageArray.Length, one past the last
            ' existing index. The loop reuses the function-level i.
            Case Tokens.addimage
                tempstring = getstringvalue(curprog, 0)
                For i = 0 To ZWinForm.ZeusImageArray.Length - 1
                    If ZWinForm.ZeusImages(i) = 0 Then
                        ZWinForm.ZeusAddBitmap(i, tempstring)
                        temp1 = i
                        GoTo RUNPR1
                    End If
                Next
                i = ZWinForm.ZeusImageArray.Length
                ZWinForm.ZeusAddBitmap(i, tempstring)
                temp1 = i.ToString
                GoTo runpr1

            Case Tokens.bitmap

                ' Both size operands are read before the slot search, so they are consumed even
                ' when no free slot exists.
                tempint = getvalue(curprog, 0)
                tempint2 = getvalue(curprog, 0)

                For i = 0 To ZWinForm.ZeusImageArray.Length - 1
                    If ZWinForm.ZeusImages(i) = 0 Then
                        ZWinForm.ZeusCreateBitMap(i, tempint, tempint2)
                        temp1 = i
                        GoTo RUNPR1
                    End If
                Next
                i = ZWinForm.ZeusImageArray.Length
                ZWinForm.ZeusCreateBitMap(i, tempint, tempint2)
                temp1 = i.ToString
                GoTo runpr1
            Case Tokens.allbutton
                ' Read-and-clear: the current AllButtons value is returned and reset to 0, so a
                ' second read gives 0 until something sets it again.
                temp1 = AllButtons.ToString
                AllButtons = 0
                GoTo runpr1
            Case Tokens.selval
                tempint = getvalue(curprog, 0)
                temp1 = ZWinForm.ZeusTextBoxArray(tempint).SelectedText
                GoTo runpr1
            Case Tokens.textheight
                tempint = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
                temp1 = tempint.ToString
                GoTo runpr1
            Case Tokens.textwidth
                tempint = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
                temp1 = tempint.ToString
                GoTo runpr1
            Case Else : GoTo prlp
        End Select

SocketCommands:

        cmdx = curprog.getcodeinc()
        Select Case cmdx
            Case tSOCKDATA
                temp1 = procsockdata(curprog)
                GoTo runpr1
            Case tSOCKSTATE
                tempint = procsockdata2(curprog, tSOCKSTATE)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tSOCKERROR
                tempint = procsockdata2(curprog, tSOCKERROR)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tSOCKBUFF
                tempint = procsockdata2(curprog, tSOCKBUFF)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tSOCKINPUT
                ' A negative socket number is clamped to 0, so -5 reads socket 0. A number above
                ' SocketIndex, or a socket not marked used, yields "" without touching SocketsC.
                tempint = getvalue(curprog, 0)
                If tempint < 0 Then tempint = 0
                If tempint > SocketIndex Then
                    temp1 = ""

                    GoTo runpr1
                End If
                If SocketUsed(tempint) = 0 Then
                    temp1 = ""
                    GoTo runpr1
                End If
                temp1 = SocketsC(tempint).InputString()
                GoTo runpr1
            Case tSOCKQUICKCHECK
                tempint = procsockdata2(curprog, tSOCKQUICKCHECK)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tSOCKGETBYTE
                ' Same range and in-use checks as tSOCKINPUT, but a rejected socket yields "0"
                ' instead of "".
                tempint = getvalue(curprog, 0)
                If tempint < 0 Then tempint = 0
                If tempint > SocketIndex Then
                    temp1 = 0
                    GoTo runpr1
                End If
                If SocketUsed(tempint) = 0 Then
                    temp1 = 0
                    GoTo RUNPR1
                End If
                tempint = SocketsC(tempint).getbyte()
                temp1 = tempint.ToString
                GoTo runpr1
            Case Else : GoTo prlp
        End Select
GPSCOMMANDS:

        ' GPS values are copied from GPSDecode. The fields read as integers are converted to text,
        ' and the others are assigned directly to temp1.
        cmdx = curprog.getcodeinc()
        Select Case cmdx
            Case tGPSDONE
                tempint = GPSDecode.GPSstatus
                temp1 = tempint.ToString
                GoTo runpr1
            Case tGPSUTIME
                temp1 = GPSDecode.UTCTime
                GoTo runpr1
            Case tGPSUDATE
                temp1 = GPSDecode.UTCDate
                GoTo runpr1
            Case tGPSLATITUDE
                temp1 = GPSDecode.Latitude
                GoTo runpr1
            Case tGPSLONGITUDE
                temp1 = GPSDecode.Longitude
                GoTo runpr1
            Case tGPSLATITUDEHEM
                temp1 = GPSDecode.LatitudeHemisphere
                GoTo runpr1
            Case tGPSLONGITUDEHEM
                temp1 = GPSDecode.LongitudeHemisphere
                GoTo runpr1
            Case tGPSTIME
                temp1 = GPSDecode.LocalTime
                GoTo runpr1
            Case tGPSDATE
                temp1 = GPSDecode.LocalDate
                GoTo runpr1
            Case tGPSSATELLITES
                temp1 = GPSDecode.NumberOfSatellites
                GoTo runpr1
            Case tGPSALTITUDE
                temp1 = GPSDecode.Altitude
                GoTo runpr1
            Case tGPSCOURSE
                temp1 = GPSDecode.CourseOverGround
                GoTo runpr1
            Case tGPSSPEED
                temp1 = GPSDecode.SpeedOverGround
                GoTo runpr1
            Case tGPSUNITLAT
                tempint = GPSDecode.GPSunitlat
                temp1 = tempint.ToString
                GoTo runpr1
            Case tGPSUNITLONG
                tempint = GPSDecode.GPSunitlong
                temp1 = tempint.ToString
                GoTo runpr1
            Case tGPSLATITUDEDEC
                tempint = GPSDecode.GPSlatitudedec
                temp1 = tempint.ToString
                GoTo runpr1
            Case tGPSLONGITUDEDEC
                tempint = GPSDecode.GPSlongitudedec
                temp1 = tempint.ToString
                GoTo runpr1
            Case Else : GoTo prlp
        End Select
REGROUTINE:
        ' Registry operations return an integer status, except tREGGETVALUE, which returns the
        ' value text.
        cmdx = curprog.getcodeinc()
        Select Case cmdx
            Case tREGCREATEKEY
                tempint = runregcreate(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tREGDELETEKEY
                tempint = runregdelete(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tREGGETVALUE
                temp1 = runreggetvalue(curprog)
                GoTo runpr1
            Case tREGSETVALUE
                tempint = runregsetvalue(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case tREGDELETEVALUE
                tempint = runregdeletevalue(curprog)
                temp1 = tempint.ToString
                GoTo runpr1
            Case Else : GoTo prlp
        End Select

' procerror handles the error first. If it leaves lasterrorproc at 3, the same error number is
' raised out of runprint to its caller. Otherwise Resume Next continues after the failing
' statement, so a failed call such as temp1 = runmid(curprog) leaves temp1 at its previous value.
stringexc:
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then
            Err.Raise(Err.Number)
        End If
        Resume Next

    End Function

    ''' <summary>
    ''' Collects characters from successive code values until a 0 terminator, converting each value
    ''' with Chr. For example, 72, 105, 0 gives "Hi". A leading 0 returns temp unassigned, which is
    ''' Nothing.
    ''' </summary>
    Function procdebugtext(ByVal curprog As EngineObj.progdef) As String
        Dim tempx As Integer
        Dim temp As String

procdbtext:
        tempx = curprog.getcodeinc()
        If tempx = 0 Then Return temp
        temp = temp & Chr(tempx)
        GoTo procdbtext
    End Function

    ''' <summary>
    ''' Mode 0 evaluates an integer expression and any other mode a float expression. Both pass 1 as
    ''' the second argument, where the print path passes 0.
    ''' </summary>
    Function procdebugdec(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As String
        If mode = 0 Then
            Return getvalue(curprog, 1).ToString
        Else
            Return getfloatvalue(curprog, 1).ToString
        End If
    End Function

    ''' <summary>
    ''' The path is resolved through procpath and played with SND_ASYNC, so the call returns at once
    ''' while the sound plays.
    ''' </summary>
    Sub runplaysound(ByVal curprog As EngineObj.progdef)
        Dim result As String
        result = getstringvalue(curprog, 0)
        result = procpath(result)
        PlaySound(result, 0, SoundFlags.SND_FILENAME Or SoundFlags.SND_ASYNC)
    End Sub

    ''' <summary>
    ''' Plays a wave stored as a manifest resource. The first operand names the assembly to load,
    ''' and the resource name is that assembly's short name, a dot, then the second operand. Both
    ''' operands are read before the Try, so the code position advances even when loading fails. A
    ''' missing resource exits quietly, and any exception is swallowed by the empty Catch.
    ''' </summary>
    Sub runplaysoundr(ByVal curprog As EngineObj.progdef)
        Dim result As String
        Dim bufferstore As String
        Dim PlayStream As System.IO.Stream
        result = getstringvalue(curprog, 0)
        bufferstore = getstringvalue(curprog, 0)
        Try
            Dim ThisAssemblyName As String
            ThisAssemblyName = System.Reflection.Assembly.Load(result).GetName().Name
            PlayStream = System.Reflection.Assembly.Load(result).GetManifestResourceStream(ThisAssemblyName & "." & bufferstore) ' Get resource from compiled assembly
            If PlayStream Is Nothing Then Exit Sub
            ' The bytes go into tplaybuffer, which is declared outside this routine. With
            ' SND_MEMORY and SND_ASYNC, PlaySound keeps reading the buffer after this call
            ' returns, so the data has to outlive the call.
            ReDim tplaybuffer(PlayStream.Length + 5)
            PlayStream.Read(tplaybuffer, 0, PlayStream.Length)
            PlayStream.Close()
            PlaySound(tplaybuffer, 0, SoundFlags.SND_MEMORY Or SoundFlags.SND_ASYNC)
        Catch
        End Try
    End Sub

    Sub ConsoleCLS(ByVal curprog As EngineObj.progdef)
        Output.Text = ""
    End Sub

    ''' <summary>
    ''' ConsoleMode 2 discards all output. The first write shows the console through SetConsole
    ''' while ConsoleFlag is still 0. Writing through SelectedText instead of Text places the new
    ''' text at the current selection point.
    ''' </summary>
    Sub ConsoleWrite(ByVal curprog As EngineObj.progdef, ByVal Consoledat As String)
        If ConsoleMode = 2 Then Exit Sub
        If ConsoleFlag = 0 Then
            SetConsole()
        End If

        ' Once the pane holds more than 32000 characters, all of it is cleared before the new text
        ' goes in. For example, 32001 characters followed by a write leaves only the new text.
        If Output.Text.Length > 32000 Then Output.Text = ""

        ' Lets the UI process pending messages so output appears during long-running programs.
        System.Windows.Forms.Application.DoEvents()
        Output.SelectedText = Consoledat
    End Sub

    ''' <summary>
    ''' Same mode, first-use and length rules as ConsoleWrite, but adds a CR/LF after the text.
    ''' </summary>
    Sub ConsoleWriteLine(ByVal curprog As EngineObj.progdef, ByVal Consoledat As String)
        If ConsoleMode = 2 Then Exit Sub
        If ConsoleFlag = 0 Then
            SetConsole()
        End If
        If Output.Text.Length > 32000 Then Output.Text = ""

        System.Windows.Forms.Application.DoEvents()
        Output.SelectedText = Consoledat & vbCrLf
    End Sub

    ''' <summary>
    ''' ConsoleMode 1 keeps the pane hidden. When the pane is shown while the form is also visible,
    ''' it is laid out under the form area: top at sizey, 100 high, sizex wide, and the window grows
    ''' to sizey + 52 + 100. For example, sizey 400 gives a window height of 552. ConsoleFlag is set
    ''' only in that case, but later calls still do nothing because Output is already visible.
    ''' </summary>
    Sub SetConsole()
        If ConsoleMode = 1 Then Exit Sub
        If Output.Visible = False Then
            Output.Visible = True
            If ZWinForm.Visible = True Then
                ConsoleFlag = 1
                FormFlag = 1
                ConsoleFlag = 1
                Output.Top = ZWinForm.sizey
                Output.Height = 100
                Output.Width = ZWinForm.sizex
                tform.Height = ZWinForm.sizey + 52 + 100
                Output.Visible = True
                ZWinForm.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of SetConsole for the form. Showing the form while the console pane is already
    ''' visible applies the same stacked layout, with the pane below the form.
    ''' </summary>
    Sub SetForm()
        If ZWinForm.Visible = False Then
            ZWinForm.Visible = True
            If Output.Visible = True Then
                ConsoleFlag = 1
                FormFlag = 1
                ConsoleFlag = 1
                Output.Top = ZWinForm.sizey
                Output.Height = 100
                Output.Width = ZWinForm.sizex
                tform.Height = ZWinForm.sizey + 52 + 100
                Output.Visible = True
                ZWinForm.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The target slot is read from the code before the value expression, so the slot number must
    ''' come first in the emitted code.
    ''' </summary>
    Sub runassign(ByVal curprog As EngineObj.progdef)
        Dim assigntloc As Integer
        assigntloc = curprog.getcodeinc()
        curprog.setintvarbvalue(assigntloc, getvalue(curprog, 0))
    End Sub

    ''' <summary>
    ''' Mode 0 adds the column expression to the base slot. Mode 1 reads the base and row length
    ''' from the code, then the column expression, then the row expression, and adds row * rowlength
    ''' + column. For example, base 10, row length 4, column 2 and row 3 give slot 24.
    ''' </summary>
    Sub runassignarray(ByVal curprog As EngineObj.progdef, ByVal mode As Integer)
        Dim assigntloc As Integer
        Dim rowlength, column As Integer
        If mode = 0 Then
            assigntloc = curprog.getcodeinc()
            column = getvalue(curprog, 0)
            assigntloc = assigntloc + column
        Else
            assigntloc = curprog.getcodeinc()
            rowlength = curprog.getcodeinc()
            column = getvalue(curprog, 0)
            Dim row As Integer
            row = getvalue(curprog, 0)
            assigntloc = assigntloc + (row * rowlength + column)
        End If
        curprog.setintvarbvalue(assigntloc, getvalue(curprog, 0))
    End Sub

    ''' <summary>
    ''' Float counterpart of runassign: slot first, then a float expression.
    ''' </summary>
    Sub runassignfloat(ByVal curprog As EngineObj.progdef)
        Dim assignfloatloc As Integer
        assignfloatloc = curprog.getcodeinc()
        curprog.setfloatvarbvalue(assignfloatloc, getfloatvalue(curprog, 0))
    End Sub

    ''' <summary>
    ''' Same slot arithmetic as runassignarray, including the column-before-row read order, but it
    ''' evaluates and stores a float value.
    ''' </summary>
    Sub runassignfarray(ByVal curprog As EngineObj.progdef, ByVal mode As Integer)
        Dim assigntloc As Integer
        Dim rowlength, column As Integer
        If mode = 0 Then
            assigntloc = curprog.getcodeinc()
            column = getvalue(curprog, 0)
            assigntloc = assigntloc + column
        Else
            assigntloc = curprog.getcodeinc()
            rowlength = curprog.getcodeinc()
            column = getvalue(curprog, 0)
            Dim row As Integer
            row = getvalue(curprog, 0)
            assigntloc = assigntloc + (row * rowlength + column)
        End If
        curprog.setfloatvarbvalue(assigntloc, getfloatvalue(curprog, 0))
    End Sub

    ''' <summary>
    ''' String counterpart of runassign: the slot is read from the code, then the string expression
    ''' is stored there.
    ''' </summary>
    Sub runassignstring(ByVal curprog As EngineObj.progdef)
        Dim tempint As Integer
        tempint = curprog.getcodeinc()
        curprog.setstringvarbvalue(tempint, getstringvalue(curprog, 0))
    End Sub

    ''' <summary>
    ''' Same slot arithmetic as runassignarray, with a string value evaluated after the indices.
    ''' </summary>
    Sub runassignsarray(ByVal curprog As EngineObj.progdef, ByVal mode As Integer)
        Dim assigntloc As Integer
        Dim rowlength, column As Integer
        If mode = 0 Then
            assigntloc = curprog.getcodeinc()
            column = getvalue(curprog, 0)
            assigntloc = assigntloc + column
        Else
            assigntloc = curprog.getcodeinc()
            rowlength = curprog.getcodeinc()
            column = getvalue(curprog, 0)
            Dim row As Integer
            row = getvalue(curprog, 0)
            assigntloc = assigntloc + (row * rowlength + column)
        End If
        curprog.setstringvarbvalue(assigntloc, getstringvalue(curprog, 0))
    End Sub

    Sub runendfunc(ByVal curprog As EngineObj.progdef)

    End Sub

End Module
