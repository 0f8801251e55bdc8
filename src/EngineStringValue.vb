' Evaluates string expressions for a token-driven interpreter by reading code words from the
' running program one at a time. getstringvalue loops over the token stream. Each operand token
' leaves a value in ans, and the token after it decides how ans is folded into the accumulated
' result s. Terminator tokens end the loop, and curprog.cmdstat tells the caller which one stopped
' it. Family tokens (lookup, window, socket, GPS, registry) jump to labelled sub-dispatchers that
' read a second token to pick the operation. Nested calls to getvalue, getfloatvalue and
' getstringvalue consume their own tokens from the same shared code position, so argument order in
' the stream is the order of those calls.
#Region "Imports"

Imports System
Imports System.Net.Sockets
Imports System.IO.Ports
Imports system.Security.Cryptography
Imports System.windows.forms
Imports System.drawing
Imports Microsoft.Win32
Imports Microsoft.VisualBasic

#End Region


Partial Module Engine
#Region " Run Batches "

    ''' <summary>
    ''' Consumes exactly three code words in order: the wanted integer, float and string variable
    ''' counts. Each store is grown only when the request exceeds its current index. For example,
    ''' with intvarbsindex 10, a request of 12 calls setintsize(12), while a request of 8 leaves the
    ''' store alone.
    ''' </summary>
    Public Sub runfunc(ByVal curprog As EngineObj.progdef)
        Dim i, x1 As Integer

        i = curprog.getcodeinc
        x1 = curprog.getcodeinc
        Dim x2 As Integer = curprog.getcodeinc

        If i > curprog.intvarbsindex Then
            curprog.setintsize(i)
        End If
        If x1 > curprog.floatvarbsindex Then
            curprog.setfloatsize(x1)
        End If

        If x2 > curprog.stringvarbsindex Then
            curprog.setstringsize(x2)
        End If

    


    End Sub

#End Region

#Region " Value get functions "

    ''' <summary>
    ''' Returns the accumulated string s. mode matters only for the plcode terminator. cmdstat is 0
    ''' on a normal end, or the terminating token's value for exiterror, closebracket, bracket,
    ''' plcode and 35. Because nested calls reset and set the same cmdstat, its value after a nested
    ''' call belongs to the inner expression until this call sets it again.
    ''' </summary>
    Public Function getstringvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As String
        Dim tok, i, pc, x As Integer
        Dim ans, s As String
        Dim def As Integer  ' Default state for casing of strings
        Dim l, count As Integer
        Dim d As Double
        Dim g As Single
        def = 5

        ' This check runs before the error handler is installed and before any token is read, so a
        ' stopped engine returns "" without moving the code position.
        If StopEngine = 1 Then
            Return ("")
        End If
        ' Any run-time error in any branch below goes to errorc. Unless it is re-raised there,
        ' Resume Next continues at the statement after the one that failed.
        On Error GoTo errorc
        ' pc counts every token this call reads at the top of the loop, mode tokens included. The
        ' plcode and &H23 cases use it to tell whether the terminator was the first token.
        pc = 0

        curprog.cmdstat = 0
        ans = ""
        s = ""
        ' Simply repeat for number of tokens
Label2:
        ' Label2 is the head of the loop. Every operand goes from here through endstring and back,
        ' while mode tokens and unknown sub-tokens return here directly.
        tok = curprog.getcodeinc()
        pc += 1
        Select Case tok

#Region " Special Long Strings"
            ' Joins the command-line arguments after index 0 with commas. For example, arguments a
            ' and b give "a,b", and no arguments leave ans as "".
            Case tAPPARGS  ' CMD Args
                ans = ""
                l = (Environment.GetCommandLineArgs.Length)
                If l > 1 Then
                    For count = 1 To (l - 1)
                        If ans = "" Then
                            ans = Environment.GetCommandLineArgs(count)
                        Else
                            ans &= "," & Environment.GetCommandLineArgs(count)
                        End If
                    Next
                End If

            ' Numeric helper results in this block are converted with ToString so they can take
            ' part in string concatenation.
            Case Tokens.Runningtimer  ' RunTimer
                Dim x0 As Long = doruntimer(curprog)
                ans = x0.ToString

            Case Tokens.Bitread  ' ReadBit
                Dim x0 As Integer = runreadbit(curprog)
                ans = x0.ToString

            Case Tokens.Bitwrite  ' WriteBit
                Dim x0 As Integer = runwritebit(curprog)
                ans = x0.ToString

            Case Tokens.CLIPGET  ' ClipGet
                ans = runclipget(curprog)

            ' The Reg token selects no operation by itself; parseintreg reads the next code word
            ' to choose one.
            Case Tokens.reg  ' Reg*
                GoTo parseintreg

            Case Tokens.Inc  ' DecS
                ans = runincS(curprog)

            Case Tokens.dec  ' Dec
                ans = rundecS(curprog)

            Case Tokens.tofloat  ' ToFloat
                Dim x0 As Single = runtofloat(curprog)
                ans = x0.ToString

            Case Tokens.fromfloat  ' FromFloat
                g = runfromfloat(curprog)
                ans = g.ToString
            Case Tokens.bitget  ' BitGet
                Dim x0 As Integer = runbitget(curprog)
                ans = x0.ToString

            Case Tokens.KeyState  ' KeyState
                ' The key code argument is evaluated as an integer expression from the stream
                ' before it is passed on.
                Dim x0 As Integer = runkeystate(getvalue(curprog))
                ans = x0.ToString

            Case Tokens.KeyDown  ' KeyDown
                Dim x0 As Integer = runkeydown(getvalue(curprog))
                ans = x0.ToString
            Case tSOCK

                ' Socket queries are chosen by a second code word at parseintsock.
                GoTo parseintsock

            Case Tokens.KRDB  ' RS232Cmd*
                ans = runKRDB(curprog)

            Case Tokens.file  ' ReadLine
                ans = runfile(curprog)

            Case Tokens.file2  ' FindReplaceLines         
                Dim x0 As Integer = runfile2(curprog)
                ans = x0.ToString

            Case tGPS
                ' GPS fields are chosen by a second code word at parseintgps.
                GoTo parseintgps


            Case Tokens.Com  ' FloatToSerial
                ans = runcomS(curprog)
            Case tACOMMAND  ' String lookup commands

                ' Lookup, math and string functions share this prefix and are chosen by a second
                ' code word at parseintlookup.
                GoTo parseintlookup

            Case tAWCOMMAND  ' Zeus Dir
                ' Window, mouse, menu and image queries are chosen by a second code word at
                ' parseintstring1.
                GoTo parseintstring1
#End Region

            Case Tokens.lval  ' LiteralString
                ans = curprog.readstringliteralvalue
            ' Reached as an operand position, this ends the expression and returns s. The last
            ' operand was already folded in by the endstring step before control came back here.
            Case Tokens.cend ' the end
                curprog.cmdstat = &H0
                Return (s)
                ' simply pass back to caling function
            Case Tokens.imm  '  Integer variables
                ' The integer literal is stored inline as the next code word.
                Dim x3 As Integer = curprog.getcodeinc()
                ans = x3.ToString
            Case Tokens.fval  ' Floating variables
                Dim x5 As Single = curprog.readfloatliteralvalue
                ans = x5.ToString

            Case Tokens.fvarb  ' Floating Var
                Dim x5 As Single = curprog.readfloatvarbvalue(&H0)
                ans = x5.ToString

            Case Tokens.Sval  ' string var
                ' Read item from string variable array using fixed offset.
                ans = curprog.readstringvarbvalue(&H0)
            ' readintvarbvalue is given &H0 here and &H1 in the varbN case; the float and string
            ' readers follow the same pattern.
            Case Tokens.varb  ' integer constant
                Dim x0 As Integer = curprog.readintvarbvalue(&H0)
                ans = x0.ToString
            Case Tokens.exiterror  ' Call
                ' Pass back to calling function with call command
                ' to get into calling batch
                curprog.cmdstat = Tokens.exiterror
                Return (s)
            Case Tokens.closebracket  ' GoSub
                ' Same as call, but now pass a return with the "GoSub" command
                ' This code just passes back
                curprog.cmdstat = Tokens.closebracket
                Return (s)
            ' Mode tokens store a conversion choice in def and read the next token without
            ' producing a value. If several appear in a row, the last one wins.
            Case tFORCEINTMODE  ' Set *
                def = 1
                GoTo Label2
            Case tFORCEFLOATMODE  ' Set^
                def = 0
                GoTo Label2
            Case tFORCECHARMODE  ' Set1
                def = 2
                GoTo Label2
            Case tFORCEVALMODE  '  Lets
                def = 3
                GoTo Label2
            Case tFORCEASCMODE  '  get
                def = 4
                GoTo Label2
            Case tFORCESTRINGMODE  ' Let
                def = 5
                ' Let is being used as a marker
                GoTo Label2
            Case Tokens.fvarbN  ' Float variable (type 1)

                g = curprog.readfloatvarbvalue(&H1)
                ans = g.ToString

            Case Tokens.varbN  ' isinteger64
                Dim x0 As Integer = curprog.readintvarbvalue(&H1)
                ans = x0.ToString

            Case Tokens.SvarbN  ' String Var
                ans = curprog.readstringvarbvalue(&H1)
            Case Tokens.varbm  ' IntM
                Dim x0 As Integer = curprog.readintmvarbvalue()
                ans = x0.ToString
            Case Tokens.fvarbm  ' FloatM
                Dim x0 As Single = curprog.readfloatmvarbvalue()
                ans = x0.ToString
            Case Tokens.Svarbm  ' StringM
                ans = curprog.readstringmvarbvalue()
            Case Tokens.callintfunc  ' Exe Procedure
                Dim x0 As Integer = runcallintfunc(curprog)
                ans = x0.ToString
            Case Tokens.callfloatfunc  ' Exe Procedure
                Dim x0 As Single = runcallfloatfunc(curprog)
                ans = x0.ToString
            Case Tokens.callstringfunc  ' Exe Procedure
                ans = runcallstringfunc(curprog)
            ' Ends the expression at a bracket token, returning s and leaving the bracket in
            ' cmdstat for the caller.
            Case Tokens.bracket
                curprog.cmdstat = Tokens.bracket
                Return (s)
            Case Tokens.plcode
                ' When plcode is the first token, or mode is 0, the caller is told through
                ' cmdstat. Otherwise cmdstat is 0 and codepos steps back one word so the caller
                ' reads plcode itself. For example, with mode 1 and pc = 3, the token is pushed
                ' back.
                If ((pc = 1) Or (mode = 0)) Then
                    curprog.cmdstat = Tokens.plcode
                    Return (s)
                Else
                    curprog.cmdstat = &H0
                    curprog.codepos -= 1
                    Return (s)
                End If
            ' &H23 is reported in cmdstat as 35 only when it is the first token. Later in an
            ' expression it ends the expression with cmdstat 0, and the token stays consumed.
            Case &H23
                If pc = 1 Then
                    curprog.cmdstat = 35
                    Return (s)
                Else
                    curprog.cmdstat = 0
                    Return (s)
                End If
            ' Evaluates one nested value and converts it by def. 0 uses float text and 1 integer
            ' text. 2 gives one character from the low 8 bits, so 321 And &HFF = 65 gives "A". 3
            ' gives Val of a nested string, so "12abc" gives "12". 4 gives the code of the first
            ' character, so "A" gives "65" and "" stays "". 5 gives the nested string.
            Case Tokens.prefixopt
                Select Case def
                    Case 0
                        Dim x5 As Single = getfloatvalue(curprog)
                        ans = x5.ToString
                    Case 1
                        Dim x0 As Integer = getvalue(curprog)
                        ans = x0.ToString
                    Case 2
                        ans = Chr((getvalue(curprog) And &HFF))
                    Case 3
                        d = Val(getstringvalue(curprog))
                        ans = d.ToString
                    Case 4
                        ans = getstringvalue(curprog)
                        If ans.Length > 0 Then
                            Dim x3 As Integer = Asc(Mid(ans, 1, 1))
                            ans = x3.ToString
                        End If

                    Case 5
                        ans = getstringvalue(curprog)

                End Select
                def = &H5
            ' Returns s without touching cmdstat, so the caller sees whatever value it already
            ' holds.
            Case Tokens.cquit
                Return (s)
            Case Else
                ' tok is reused for the button result. Cancel sets StopEngine, which this call
                ' checks only on entry, so the loop goes on with the next token either way.
                tok = MsgBox("Unhandled getstringvalue token " & tok.ToString & " (getvalue)", MsgBoxStyle.OkCancel)
                If tok = vbCancel Then
                    StopEngine = 1
                End If
                GoTo Label2
        End Select


        ' Act on the string
endstring:

        ' The token after an operand acts as its operator. cend replaces s with ans, opsub removes
        ' every occurrence of ans from s, and opadd appends ans. Any other token here is consumed
        ' and ans is dropped. For example, lval "ab", opadd, lval "cd", opadd, then cend at Label2
        ' returns "abcd". With s = "banana", an opsub with "an" gives "ba".
        Select Case curprog.getcodeinc
            Case Tokens.cend
                s = ans
            Case Tokens.opsub
                s = Replace(s, ans, "")
            Case Tokens.opadd
                s &= ans

        End Select
        GoTo label2

' An unknown sub-token goes straight back to Label2, skipping the operator step, so no value and
' no operator are consumed for it.
parseintlookup:
        Select Case curprog.getcodeinc
            Case Tokens.strlookup  ' lookup
                ans = runstrlookup(curprog)
            Case Tokens.strlookdown  ' lookdown
                Dim x1 As Integer = runstrlookdown(curprog)
                ans = x1.ToString
            Case tGETARGS
                ' The total count of passed arguments, summed across strings, integers and floats.
                Dim x0 As Integer = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                ans = x0.ToString
            Case tGETARGSINT
                ans = curprog.Passedints.ToString
            Case tGETARGSFLOAT
                ans = curprog.Passedfloats.ToString
            Case tGETARGSSTRING  ' Passed strings
                ans = curprog.Passedstrings.ToString
            Case tFORMAT
                ' Format$, 
                ans = Format(getfloatvalue(curprog), getstringvalue(curprog))
            Case tABS
                g = Math.Abs(getfloatvalue(curprog))
                ans = g.ToString
            Case tACOS  ' ACos"
                d = Math.Acos(getfloatvalue(curprog))
                ans = d.ToString
            Case tASIN  ' Asin
                d = Math.Asin(getfloatvalue(curprog))
                ans = d.ToString
            Case tATAN  ' Atan
                d = Math.Atan(getfloatvalue(curprog))
                ans = d.ToString
            Case tATAN2  ' Atan2
                ' The first value read is the y argument of Atan2 and the second is x.
                d = Math.Atan2(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = d.ToString

            Case tCEILING  ' ceiling
                d = Math.Ceiling(getfloatvalue(curprog))
                ans = d.ToString

            Case tCOS  ' cos
                d = Math.Cos(getfloatvalue(curprog))
                ans = d.ToString

            Case tCOSH  ' Cosh
                d = Math.Cosh(getfloatvalue(curprog))
                ans = d.ToString

            Case tEXP  ' Exp
                d = Math.Exp(getfloatvalue(curprog))
                ans = d.ToString

            Case tFLOOR  ' Floor
                d = Math.Floor(getfloatvalue(curprog))
                ans = d.ToString

            Case tLOG  ' Log
                d = Math.Log(getfloatvalue(curprog))
                ans = d.ToString

            Case tLOG10  ' Log10
                d = Math.Log10(getfloatvalue(curprog))
                ans = d.ToString

            Case tMAX  ' Max
                ' Max and Min results are stored in the Single g before conversion to text.
                g = Math.Max(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = g.ToString

            Case tMIN  ' Min
                g = Math.Min(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = g.ToString

            Case tPOW  '  Pow
                ' The first value read is the base and the second is the exponent.
                d = Math.Pow(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = d.ToString

            Case tROUND  ' Round
                ' Math.Round on a Double rounds midpoints to even, so 2.5 gives "2" and 3.5 gives
                ' "4".
                d = Math.Round(getfloatvalue(curprog))
                ans = d.ToString

            Case tSIN  ' Sin
                d = Math.Sin(getfloatvalue(curprog))
                ans = d.ToString

            Case tSINH  ' Sinh
                d = Math.Sinh(getfloatvalue(curprog))
                ans = d.ToString

            Case tTAN  ' Tan
                d = Math.Tan(getfloatvalue(curprog))
                ans = d.ToString

            Case tTANH  ' Tanh
                d = Math.Tanh(getfloatvalue(curprog))
                ans = d.ToString
            ' This sub-token reads no operand and always yields the text "1".
            Case &H5E  ' True
                ans = "1"

            Case tSQRT  ' Sqrt
                d = Math.Sqrt(getfloatvalue(curprog))
                ans = d.ToString
            Case Tokens.runrandom
                Dim x0 As Integer = runrandom(curprog)
                ans = x0.ToString
            Case Tokens.lookup
                Dim x0 As Integer = runlookup(curprog)
                ans = x0.ToString
            Case Tokens.lookdown

                Dim x0 As Integer = runlookdown(curprog)
                ans = x0.ToString

            Case tGETTICS  ' GetTics
                Dim x0 As Integer = rungettics(curprog)
                ans = x0.ToString
            Case Tokens.peek  ' Peek
                Dim x0 As Integer = runpeek(curprog)
                ans = x0.ToString
            Case Tokens.getlabel  ' GetLabel
                Dim x0 As Integer = rungetlabel(curprog)
                ans = x0.ToString
            Case Tokens.mid  ' Mid$
                ans = runmid(curprog)
            Case Tokens.Left  ' Left$
                ans = runleft(curprog)
            Case Tokens.Right  ' Right$
                ans = runright(curprog)
            Case Tokens.len  ' Len
                Dim x0 As Integer = runlen(curprog)
                ans = x0.ToString
            Case Tokens.replace
                ans = runreplace(curprog)
            Case Tokens.instr
                Dim x0 As Integer = runinstr(curprog)
                ans = x0.ToString
            Case Tokens.getword  ' GetWord$(
                ans = rungetword(curprog)
            Case Tokens.upper  '  ucase$
                ans = getstringvalue(curprog).ToUpper
            Case Tokens.lower  ' lcase$
                ans = getstringvalue(curprog).ToLower
            ' Only the first character is uppercased, and the rest are kept as they are. For
            ' example, "hello WORLD" becomes "Hello WORLD".
            Case Tokens.proper  ' Proper
                Dim k As String = getstringvalue(curprog)
                If k.Length > 0 Then
                    Mid(k, 1, 1) = (Mid(k, 1, 1)).ToUpper
                Else
                    k = ""
                End If
                ans = k
            Case tCALCRPN  ' GetRPN
                ' The two string arguments are passed in the order they appear in the stream.
                ans = GetRPN(getstringvalue(curprog), getstringvalue(curprog))
            Case tGETOWNER  ' GetOwner

                ans = getowner()
            Case Tokens.trim  ' Trim  0 = both, 1 = Left, 2 = right
                ans = runtrim(curprog, &H0)
            Case tTRIMEND  ' LTrim
                ans = runtrim(curprog, &H1)
            Case tTRIMSTART  ' RTrim
                ans = runtrim(curprog, &H2)
            Case Tokens.beginswith  ' BeginsWith
                Dim x0 As Integer = runbeginswith(curprog)
                ans = x0.ToString
            Case Tokens.endswith  ' EndsWith
                Dim x0 As Integer = runendswith(curprog)
                ans = x0.ToString
            Case Tokens.parse  ' parse value
                ans = runparsevalue(curprog)
            Case Tokens.insert  ' Insert

                ans = runinsert(curprog)
            Case Tokens.overlay  ' Overlay
                ans = runoverlay(curprog)
            Case tINPUTBOX
                ans = runinputbox(curprog)
            Case tCOLORBOX
                ans = doruncolorbox(curprog)
            Case tAPPINFO
                ans = dorunappinfo(curprog)
            Case tMSGBOX  ' MsgBox$
                Dim x0 As Integer = runmsgbox(curprog)
                ans = x0.ToString
            Case Tokens.args
                ans = runargs(curprog)
            Case Tokens.gettime
                ans = rungettime(curprog)
            Case Tokens.getdate
                ans = rungetdate(curprog)
            Case Tokens.wild
                Dim x0 As Integer = runwild(curprog)
                ans = x0.ToString
            Case Tokens.hex
                ans = runhex(curprog)
            Case Tokens.iff
                ' Fix truncates toward zero, so 2.7 gives "2" and -2.7 gives "-2".
                Dim x0 As Single = Fix(getfloatvalue(curprog))
                ans = x0.ToString
            Case Tokens.fuzzy
                Dim x0 As Integer = runfuzzy(curprog)
                ans = x0.ToString
            Case Else
                GoTo Label2
        End Select
        GoTo endstring

' Window-related values are read from ZWinForm and the module's menu and button state. Some
' entries also write back to that state.
parseintstring1:
        Select Case curprog.getcodeinc
            ' Returns the button's current count, then reads a second integer. A value of -1
            ' leaves the count alone, and any other value replaces it. For example, a count of 4
            ' with a second argument of 0 yields "4" and sets the count to 0.
            Case Tokens.btncount
                x = getvalue(curprog)
                ans = Format(ZWinForm.ZeusButtonArray(x).counts, "")
                l = getvalue(curprog)
                If l = -1 Then GoTo endstring
                ZWinForm.ZeusButtonArray(x).counts = l
            Case Tokens.boxval  ' Textbox$
                x = getvalue(curprog)
                ans = ZWinForm.ZeusTextBoxArray(x).Text
            Case Tokens.mb  ' mdownflag
                Dim x0 As Integer = ZWinForm.MDownFlag
                ans = x0.ToString
            Case Tokens.mm  ' mMoveFlag
                Dim x0 As Integer = ZWinForm.MMoveFlag
                ans = x0.ToString
            Case Tokens.tmx  ' MMX
                Dim x0 As Integer = ZWinForm.MMX
                ans = x0.ToString
            Case Tokens.tmy  ' MMY
                Dim x0 As Integer = ZWinForm.MMY
                ans = x0.ToString
            Case Tokens.curx  ' MX
                Dim x0 As Integer = ZWinForm.MX
                ans = x0.ToString
            Case Tokens.cury  ' MY
                Dim x0 As Integer = ZWinForm.MY
                ans = x0.ToString

            ' Both arguments are always read. With menu 0, menus 1 to 25 are scanned for the first
            ' flagged one holding a nonzero item, and its index is returned; a second argument of
            ' 0 clears that item. If none is found, the range check below yields "0". For menus 1
            ' to 25 the stored item is returned, and a second argument other than -1 overwrites
            ' it.
            Case Tokens.mcheck  ' GetMenuItem(def,item)
                Dim x0 As Integer
                Dim i1 As Integer
                x0 = getvalue(curprog)
                i1 = getvalue(curprog)
                If x0 = 0 Then
                    For x = 1 To 25
                        If ZeusMenuFlags(x) = 1 And MenuItems(x) > 0 Then
                            If i1 = 0 Then
                                MenuItems(x) = 0
                            End If
                            ans = x.ToString
                            GoTo endstring
                        End If
                    Next
                End If
                If x0 < 1 Or x0 > 25 Then
                    ans = "0"
                    GoTo endstring
                End If


                If ZeusMenuFlags(x0) = 0 Then
                    ans = "0"
                    GoTo endstring
                End If
                ans = Format(MenuItems(x0), "")
                If i1 = -1 Then GoTo endstring
                MenuItems(x0) = i1

            ' The new bitmap goes into the first index whose ZeusImages entry is 0. If none is
            ' free, it is placed at index ZeusImageArray.Length; for example, with entries 0 to 3
            ' all in use, index 4 is returned.
            Case Tokens.addimage  ' addimage(source)
                Dim s2 As String
                s2 = getstringvalue(curprog)

                For i = 0 To ZWinForm.ZeusImageArray.Length - 1

                    If ZWinForm.ZeusImages(i) = 0 Then

                        ZWinForm.ZeusAddBitmap(i, s2)
                        ans = i.ToString
                        GoTo endstring
                    End If
                Next
                i = ZWinForm.ZeusImageArray.Length
                ZWinForm.ZeusAddBitmap(i, s2)
                ans = i.ToString

            ' The first argument read is the width and the second is the height. The same
            ' free-slot search as addimage picks the index.
            Case Tokens.bitmap  ' createimage(width,heigt)
                Dim x0, x1 As Integer
                x0 = getvalue(curprog)
                x1 = getvalue(curprog)
                For i = 0 To ZWinForm.ZeusImageArray.Length - 1

                    If ZWinForm.ZeusImages(i) = 0 Then

                        ZWinForm.ZeusCreateBitMap(i, x0, x1)
                        ans = i.ToString
                        GoTo endstring
                    End If
                Next

                i = ZWinForm.ZeusImageArray.Length

                ZWinForm.ZeusCreateBitMap(i, x0, x1)
                ans = i.ToString
            ' Read-and-clear, so a second read returns "0" until AllButtons is set again.
            Case Tokens.allbutton

                ans = AllButtons.ToString
                AllButtons = 0
            Case Tokens.selval  ' textsel
                x = getvalue(curprog)
                ans = ZWinForm.ZeusTextBoxArray(x).SelectedText

            Case Tokens.textheight  '  GetTextHeight
                Dim x0 As Integer = ZWinForm.GetTextHeight(getstringvalue(curprog))

                ans = x0.ToString
            Case Tokens.textwidth  '  GetTextWidth
                Dim x0 As Integer = ZWinForm.GetTextWidth(getstringvalue(curprog))
                ans = x0.ToString
            Case Else
                GoTo Label2
        End Select
        GoTo endstring

parseintsock:

        Select Case curprog.getcodeinc
            Case tSOCKDATA
                ans = procsockdata(curprog)
            Case tSOCKSTATE
                Dim x0 As Integer = procsockdata2(curprog, tSOCKSTATE)
                ans = x0.ToString
            Case tSOCKERROR
                Dim x0 As Integer = procsockdata2(curprog, tSOCKERROR)
                ans = x0.ToString
            Case tSOCKBUFF
                Dim x0 As Integer = procsockdata2(curprog, tSOCKBUFF)
                ans = x0.ToString
            Case tSOCKINPUT
                ' InputString
                Dim x0 As Integer
                ' A negative socket index is clamped to 0, so -3 reads socket 0. An index above
                ' SocketIndex, or a slot whose SocketUsed is 0, yields "".
                x0 = getvalue(curprog)
                If x0 < 0 Then x0 = 0
                If x0 > SocketIndex Then

                    ans = ""


                    GoTo endstring
                End If

                If SocketUsed(x0) = 0 Then
                    ans = ""
                    GoTo endstring
                End If
                ans = SocketsC(x0).InputString
            Case tSOCKQUICKCHECK  ' (98)SockProc data
                Dim x0 As Integer = procsockdata2(curprog, tSOCKQUICKCHECK)
                ans = x0.ToString
            Case tSOCKGETBYTE  ' (98)SockProc data
                Dim x0 As Integer
                ' The same bounds and in-use checks as InputString apply, but the fallback value
                ' here is "0" rather than "".
                x0 = getvalue(curprog)
                If x0 < 0 Then x0 = 0
                If x0 > SocketIndex Then
                    ans = "0"
                    GoTo endstring
                End If

                If SocketUsed(x0) = 0 Then
                    ans = "0"
                    GoTo endstring
                End If
                Dim x1 As Integer = SocketsC(x0).getbyte

                ans = x1.ToString

            ' These sub-tokens produce no value here and return to Label2 without an operator
            ' step.
            Case tSOCKOUTPUT
                GoTo Label2
            Case tSOCKCLEARE
                GoTo Label2
            Case Else
                GoTo Label2
        End Select
        GoTo endstring

parseintgps:
        ' Each GPS value is read from the current GPSDecode state, and numeric fields go through
        ' ToString.
        Select Case curprog.getcodeinc
            Case tGPSDONE
                Dim x0 As Integer = GPSDecode.GPSstatus

                ans = x0.ToString
            Case tGPSUTIME
                ans = GPSDecode.UTCTime
            Case tGPSUDATE
                ans = GPSDecode.UTCDate
            Case tGPSLATITUDE
                ans = GPSDecode.Latitude
            Case tGPSLONGITUDE
                ans = GPSDecode.Longitude
            Case tGPSLATITUDEHEM
                ans = GPSDecode.LatitudeHemisphere
            Case tGPSLONGITUDEHEM
                ans = GPSDecode.LongitudeHemisphere
            Case tGPSTIME
                ans = GPSDecode.LocalTime
            Case tGPSDATE
                ans = GPSDecode.LocalDate
            Case tGPSSATELLITES
                ans = GPSDecode.NumberOfSatellites
            Case tGPSALTITUDE
                ans = GPSDecode.Altitude
            Case tGPSCOURSE
                ans = GPSDecode.CourseOverGround
            Case tGPSSPEED
                ans = GPSDecode.SpeedOverGround
            Case tGPSUNITLAT
                Dim x0 As Integer = GPSDecode.GPSunitlat

                ans = x0.ToString
            Case tGPSUNITLONG
                Dim x0 As Integer = GPSDecode.GPSunitlong

                ans = x0.ToString
            Case tGPSLATITUDEDEC
                Dim x0 As Integer = GPSDecode.GPSlatitudedec

                ans = x0.ToString
            Case tGPSLONGITUDEDEC
                Dim x0 As Integer = GPSDecode.GPSlongitudedec

                ans = x0.ToString
            Case Else
                GoTo Label2
        End Select
        GoTo endstring
        ' 680	    - RegCreate(Name,Create)
        ' 681 	    - RegDelete(Name,create)
        ' 682	    - RegSetValue(Name,Create)
        ' 683	    - RegGetValue(Name,Create)
        ' 684	    - variable
parseintreg:
        ' Integer results from the registry helpers become text; only the get-value operation
        ' returns a string directly.
        Select Case curprog.getcodeinc
            Case tREGCREATEKEY ' 680
                Dim x0 As Integer = runregcreate(curprog)
                ans = x0.ToString

            Case tREGDELETEKEY  ' RegDeleteItem
                Dim x0 As Integer = runregdelete(curprog)
                ans = x0.ToString

            Case tREGGETVALUE ' reg getvalue
                ans = runreggetvalue(curprog)
            Case tREGSETVALUE ' reg setvalue
                Dim x0 As Integer = runregsetvalue(curprog)
                ans = x0.ToString

            Case tREGDELETEVALUE ' reg delete value
                Dim x0 As Integer = runregdeletevalue(curprog)
                ans = x0.ToString

            Case Else
                GoTo Label2
        End Select
        GoTo endstring


' procerror runs first. When lasterrorproc is 3, the same error number is raised again to this
' function's caller. Otherwise Resume Next continues after the failing statement, and ans keeps
' whatever value it held before.
errorc:


        procerror(curprog)
        If (EngineObj.progdata.lasterrorproc = 3) Then
            Err.Raise(Err.Number)
        End If
        Resume Next
    End Function

#End Region


End Module
