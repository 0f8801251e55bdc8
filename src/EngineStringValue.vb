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

    Public Sub runfunc(ByVal curprog As EngineObj.progdef)
        Dim i, x1 As Integer

        ' The three codes give the integer, float and string variable counts in that order, and
        ' each table is only resized when the new count is larger.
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
    ''' Reads tokens until an end, call, gosub, &amp;H9, &amp;HA, &amp;H23 or &amp;H22 token and
    ''' returns the combined string. cmdstat tells the caller which token stopped the read, and mode
    ''' only matters for the &amp;HA token.
    ''' </summary>
    Public Function getstringvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As String
        Dim tok, i, pc, x As Integer
        Dim ans, s As String
        Dim def As Integer  ' Default state for casing of strings
        Dim l, count As Integer
        Dim d As Double
        Dim g As Single
        def = 5

        ' Once StopEngine is set, no code is read and the caller gets an empty string.
        If StopEngine = 1 Then
            Return ("")
        End If
        On Error GoTo errorc
        pc = 0

        curprog.cmdstat = 0
        ans = ""
        s = ""
        ' Simply repeat for number of tokens
Label2:
        tok = curprog.getcodeinc()
        pc += 1
        Select Case tok

#Region " Special Long Strings"
            Case &H8D  ' CMD Args
                ans = ""
                l = (Environment.GetCommandLineArgs.Length)
                If l > 1 Then
                    ' Index 0 is the program's own path, so only the arguments after it are joined
                    ' with commas. For example, "prog.exe a b" gives "a,b", and no arguments gives
                    ' "".
                    For count = 1 To (l - 1)
                        If ans = "" Then
                            ans = Environment.GetCommandLineArgs(count)
                        Else
                            ans &= "," & Environment.GetCommandLineArgs(count)
                        End If
                    Next
                End If

            Case &H87  ' RunTimer
                Dim x0 As Long = doruntimer(curprog)
                ans = x0.ToString

            Case &H84  ' ReadBit
                Dim x0 As Integer = runreadbit(curprog)
                ans = x0.ToString

            Case &H83  ' WriteBit
                Dim x0 As Integer = runwritebit(curprog)
                ans = x0.ToString

            Case &H80  ' ClipGet
                ans = runclipget(curprog)

            Case &HAA  ' Reg*
                GoTo parseintreg

            Case &H7D  ' DecS
                ans = runincS(curprog)

            Case &H7E  ' Dec
                ans = rundecS(curprog)

            Case &H8B  ' ToFloat
                Dim x0 As Single = runtofloat(curprog)
                ans = x0.ToString

            Case &H8C  ' FromFloat
                g = runfromfloat(curprog)
                ans = g.ToString
            Case &H7C  ' BitGet
                Dim x0 As Integer = runbitget(curprog)
                ans = x0.ToString

            Case &H74  ' KeyState
                Dim x0 As Integer = runkeystate(getvalue(curprog))
                ans = x0.ToString

            Case &H75  ' KeyDown
                Dim x0 As Integer = runkeydown(getvalue(curprog))
                ans = x0.ToString
            Case &HA5

                GoTo parseintsock

            Case &HA2  ' RS232Cmd*
                ans = runKRDB(curprog)

            Case &H9F  ' ReadLine
                ans = runfile(curprog)

            Case &HA0  ' FindReplaceLines         
                Dim x0 As Integer = runfile2(curprog)
                ans = x0.ToString

            Case &H97
                GoTo parseintgps


            Case &H91  ' FloatToSerial
                ans = runcomS(curprog)
            Case &H29  ' String lookup commands

                GoTo parseintlookup

            Case &H2C  ' Zeus Dir
                GoTo parseintstring1
#End Region

            Case &H5  ' LiteralString
                ans = curprog.readstringliteralvalue
            Case &H0 ' the end
                curprog.cmdstat = &H0
                ' The result is the combined string s, not the last value read, so a value only
                ' counts once its combine code has run.
                Return (s)
                ' simply pass back to caling function
            Case &HB  '  Integer variables
                ' The integer literal is stored inline as the next code.
                Dim x3 As Integer = curprog.getcodeinc()
                ans = x3.ToString
            Case &H12  ' Floating variables
                Dim x5 As Single = curprog.readfloatliteralvalue
                ans = x5.ToString

            Case &H13  ' Floating Var
                Dim x5 As Single = curprog.readfloatvarbvalue(&H0)
                ans = x5.ToString

            Case &H17  ' string var
                ' Read item from string variable array using fixed offset.
                ans = curprog.readstringvarbvalue(&H0)
            Case &H2  ' integer constant
                Dim x0 As Integer = curprog.readintvarbvalue(&H0)
                ans = x0.ToString
            Case &H8  ' Call
                ' Pass back to calling function with call command
                ' to get into calling batch
                curprog.cmdstat = &H8
                Return (s)
            Case &H1C  ' GoSub
                ' Same as call, but now pass a return with the "GoSub" command
                ' This code just passes back
                curprog.cmdstat = &H1C
                Return (s)
            Case &H24  ' Set *
                def = 1
                GoTo Label2
            Case &H25  ' Set^
                def = 0
                GoTo Label2
            Case &H26  ' Set1
                def = 2
                GoTo Label2
            Case &H27  '  Lets
                def = 3
                GoTo Label2
            Case &H28  '  get
                def = 4
                GoTo Label2
            Case &H2B  ' Let
                def = 5
                ' Let is being used as a marker
                GoTo Label2
            Case &H16  ' Float variable (type 1)

                g = curprog.readfloatvarbvalue(&H1)
                ans = g.ToString

            Case &H15  ' isinteger64
                Dim x0 As Integer = curprog.readintvarbvalue(&H1)
                ans = x0.ToString

            Case &H2A  ' String Var
                ans = curprog.readstringvarbvalue(&H1)
            Case &H2D  ' IntM
                Dim x0 As Integer = curprog.readintmvarbvalue()
                ans = x0.ToString
            Case &H2E  ' FloatM
                Dim x0 As Single = curprog.readfloatmvarbvalue()
                ans = x0.ToString
            Case &H2F  ' StringM
                ans = curprog.readstringmvarbvalue()
            Case &H46  ' Exe Procedure
                Dim x0 As Integer = runcallintfunc(curprog)
                ans = x0.ToString
            Case &H47  ' Exe Procedure
                Dim x0 As Single = runcallfloatfunc(curprog)
                ans = x0.ToString
            Case &H48  ' Exe Procedure
                ans = runcallstringfunc(curprog)
            Case &H9
                curprog.cmdstat = 9
                Return (s)
            Case &HA
                ' When this token is not the first one read in this call and mode is nonzero, the
                ' position steps back one so the caller reads this token again. As the first
                ' token, or with mode 0, it is handed back as status &HA.
                If ((pc = 1) Or (mode = 0)) Then
                    curprog.cmdstat = &HA
                    Return (s)
                Else
                    curprog.cmdstat = &H0
                    curprog.codepos -= 1
                    Return (s)
                End If
            Case &H23
                ' Status 35 is passed back only when this is the first token read in this call.
                ' After a value it just ends the string with status 0.
                If pc = 1 Then
                    curprog.cmdstat = 35
                    Return (s)
                Else
                    curprog.cmdstat = 0
                    Return (s)
                End If
            Case &H21
                ' The cast set by the Set and Let tokens picks how the next expression becomes
                ' text, and it falls back to 5, a plain string, after one use.
                Select Case def
                    Case 0
                        Dim x5 As Single = getfloatvalue(curprog)
                        ans = x5.ToString
                    Case 1
                        Dim x0 As Integer = getvalue(curprog)
                        ans = x0.ToString
                    Case 2
                        ' Only the low byte is kept: 321 And &HFF is 65, giving "A".
                        ans = Chr((getvalue(curprog) And &HFF))
                    Case 3
                        ' Val reads only a period as the decimal point, while ToString writes the
                        ' current culture's separator.
                        d = Val(getstringvalue(curprog))
                        ans = d.ToString
                    Case 4
                        ans = getstringvalue(curprog)
                        If ans.Length > 0 Then
                            ' Gives the character code of the first character, so "Hello" gives
                            ' "72". An empty string stays empty.
                            Dim x3 As Integer = Asc(Mid(ans, 1, 1))
                            ans = x3.ToString
                        End If

                    Case 5
                        ans = getstringvalue(curprog)

                End Select
                def = &H5
            Case &H22
                ' Ends the string without changing cmdstat, which was set to 0 on entry.
                Return (s)
            Case Else
                ' Style 1 shows OK and Cancel, and Cancel returns 2 and sets StopEngine. Later
                ' calls then return "" at once, while this call keeps reading tokens.
                tok = MsgBox("Unhandled getstringvalue token " & tok.ToString & " (getvalue)", 1)
                If tok = 2 Then
                    StopEngine = 1
                End If
                GoTo Label2
        End Select


        ' Act on the string
endstring:

        ' Each value is followed by a combine code: 0 replaces the result, 1 appends, and 2
        ' removes every occurrence of the value from the result. For example, result "a-b-c" with
        ' value "-" and code 2 gives "abc". Any other code leaves the result unchanged.
        Select Case curprog.getcodeinc
            Case &H0
                s = ans
            Case &H2
                s = Replace(s, ans, "")
            Case &H1
                s &= ans

        End Select
        GoTo label2

parseintlookup:
        Select Case curprog.getcodeinc
            Case &HD  ' lookup
                ans = runstrlookup(curprog)
            Case &HF  ' lookdown
                Dim x1 As Integer = runstrlookdown(curprog)
                ans = x1.ToString
            Case &H24
                ' Total count of passed arguments of all three kinds.
                Dim x0 As Integer = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                ans = x0.ToString
            Case &H25
                ans = curprog.Passedints.ToString
            Case &H26
                ans = curprog.Passedfloats.ToString
            Case &H2B  ' Passed strings
                ans = curprog.Passedstrings.ToString
            Case &H2A
                ' Format$, 
                ans = Format(getfloatvalue(curprog), getstringvalue(curprog))
            Case &H49
                g = Math.Abs(getfloatvalue(curprog))
                ans = g.ToString
            Case &H4A  ' ACos"
                d = Math.Acos(getfloatvalue(curprog))
                ans = d.ToString
            Case &H4B  ' Asin
                d = Math.Asin(getfloatvalue(curprog))
                ans = d.ToString
            Case &H4C  ' Atan
                d = Math.Atan(getfloatvalue(curprog))
                ans = d.ToString
            Case &H4D  ' Atan2
                ' Arguments are read left to right, so the first expression is y and the second is
                ' x.
                d = Math.Atan2(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = d.ToString

            Case &H4E  ' ceiling
                d = Math.Ceiling(getfloatvalue(curprog))
                ans = d.ToString

            Case &H4F  ' cos
                d = Math.Cos(getfloatvalue(curprog))
                ans = d.ToString

            Case &H50  ' Cosh
                d = Math.Cosh(getfloatvalue(curprog))
                ans = d.ToString

            Case &H51  ' Exp
                d = Math.Exp(getfloatvalue(curprog))
                ans = d.ToString

            Case &H52  ' Floor
                d = Math.Floor(getfloatvalue(curprog))
                ans = d.ToString

            Case &H53  ' Log
                ' Math.Log returns NaN or infinity instead of raising, so bad input gives that
                ' text and the error handler is not reached.
                d = Math.Log(getfloatvalue(curprog))
                ans = d.ToString

            Case &H54  ' Log10
                d = Math.Log10(getfloatvalue(curprog))
                ans = d.ToString

            Case &H55  ' Max
                g = Math.Max(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = g.ToString

            Case &H56  ' Min
                g = Math.Min(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = g.ToString

            Case &H57  '  Pow
                ' The first expression read is the base and the second is the exponent.
                d = Math.Pow(getfloatvalue(curprog), getfloatvalue(curprog))
                ans = d.ToString

            Case &H58  ' Round
                ' Math.Round with no mode rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
                d = Math.Round(getfloatvalue(curprog))
                ans = d.ToString

            Case &H59  ' Sin
                d = Math.Sin(getfloatvalue(curprog))
                ans = d.ToString

            Case &H5A  ' Sinh
                d = Math.Sinh(getfloatvalue(curprog))
                ans = d.ToString

            Case &H5B  ' Tan
                d = Math.Tan(getfloatvalue(curprog))
                ans = d.ToString

            Case &H5C  ' Tanh
                d = Math.Tanh(getfloatvalue(curprog))
                ans = d.ToString
            Case &H5E  ' True
                ans = "1"

            Case &H5D  ' Sqrt
                ' A negative argument gives NaN rather than an error.
                d = Math.Sqrt(getfloatvalue(curprog))
                ans = d.ToString
            Case &H39
                Dim x0 As Integer = runrandom(curprog)
                ans = x0.ToString
            Case &H2E
                Dim x0 As Integer = runlookup(curprog)
                ans = x0.ToString
            Case &H2F

                Dim x0 As Integer = runlookdown(curprog)
                ans = x0.ToString

            Case &H36  ' GetTics
                Dim x0 As Integer = rungettics(curprog)
                ans = x0.ToString
            Case &H32  ' Peek
                Dim x0 As Integer = runpeek(curprog)
                ans = x0.ToString
            Case &H35  ' GetLabel
                Dim x0 As Integer = rungetlabel(curprog)
                ans = x0.ToString
            Case &H3D  ' Mid$
                ans = runmid(curprog)
            Case &H3E  ' Left$
                ans = runleft(curprog)
            Case &H3F  ' Right$
                ans = runright(curprog)
            Case &H40  ' Len
                Dim x0 As Integer = runlen(curprog)
                ans = x0.ToString
            Case &H41
                ans = runreplace(curprog)
            Case &H3C
                Dim x0 As Integer = runinstr(curprog)
                ans = x0.ToString
            Case &H5F  ' GetWord$(
                ans = rungetword(curprog)
            Case &H60  '  ucase$
                ans = getstringvalue(curprog).ToUpper
            Case &H61  ' lcase$
                ans = getstringvalue(curprog).ToLower
            Case &H67  ' Proper
                Dim k As String = getstringvalue(curprog)
                If k.Length > 0 Then
                    ' Only the first character is raised to upper case, so "hELLO" becomes
                    ' "HELLO".
                    Mid(k, 1, 1) = (Mid(k, 1, 1)).ToUpper
                Else
                    k = ""
                End If
                ans = k
            Case &H72  ' GetRPN
                ans = GetRPN(getstringvalue(curprog), getstringvalue(curprog))
            Case &H73  ' GetOwner

                ans = getowner()
            Case &H62  ' Trim  0 = both, 1 = Left, 2 = right
                ans = runtrim(curprog, &H0)
            Case &H63  ' LTrim
                ans = runtrim(curprog, &H1)
            Case &H64  ' RTrim
                ans = runtrim(curprog, &H2)
            Case &H65  ' BeginsWith
                Dim x0 As Integer = runbeginswith(curprog)
                ans = x0.ToString
            Case &H66  ' EndsWith
                Dim x0 As Integer = runendswith(curprog)
                ans = x0.ToString
            Case &H68  ' parse value
                ans = runparsevalue(curprog)
            Case &H69  ' Insert

                ans = runinsert(curprog)
            Case &H6A  ' Overlay
                ans = runoverlay(curprog)
            Case &H3B
                ans = runinputbox(curprog)
            Case &H89
                ans = doruncolorbox(curprog)
            Case &H8A
                ans = dorunappinfo(curprog)
            Case &H3A  ' MsgBox$
                Dim x0 As Integer = runmsgbox(curprog)
                ans = x0.ToString
            Case &H18
                ans = runargs(curprog)
            Case &H1C
                ans = rungettime(curprog)
            Case &H1B
                ans = rungetdate(curprog)
            Case &H81
                Dim x0 As Integer = runwild(curprog)
                ans = x0.ToString
            Case &H82
                ans = runhex(curprog)
            Case &H86
                ' Fix truncates toward zero, so -2.7 gives -2.
                Dim x0 As Single = Fix(getfloatvalue(curprog))
                ans = x0.ToString
            Case &H8E
                Dim x0 As Integer = runfuzzy(curprog)
                ans = x0.ToString
            Case Else
                ' An unknown sub-code reads no combine code and goes straight on to the next
                ' token.
                GoTo Label2
        End Select
        GoTo endstring

parseintstring1:
        Select Case curprog.getcodeinc
            Case &H5
                x = getvalue(curprog)
                ' Returns the button's current count, then reads a new one. A value of -1 leaves
                ' the count unchanged.
                ans = Format(ZWinForm.ZeusButtonArray(x).counts, "")
                l = getvalue(curprog)
                If l = -1 Then GoTo endstring
                ZWinForm.ZeusButtonArray(x).counts = l
            Case &H6  ' Textbox$
                x = getvalue(curprog)
                ans = ZWinForm.ZeusTextBoxArray(x).Text
            Case &H1B  ' mdownflag
                Dim x0 As Integer = ZWinForm.MDownFlag
                ans = x0.ToString
            Case &H2E  ' mMoveFlag
                Dim x0 As Integer = ZWinForm.MMoveFlag
                ans = x0.ToString
            Case &H2B  ' MMX
                Dim x0 As Integer = ZWinForm.MMX
                ans = x0.ToString
            Case &H2C  ' MMY
                Dim x0 As Integer = ZWinForm.MMY
                ans = x0.ToString
            Case &H1C  ' MX
                Dim x0 As Integer = ZWinForm.MX
                ans = x0.ToString
            Case &H1D  ' MY
                Dim x0 As Integer = ZWinForm.MY
                ans = x0.ToString

            Case &H21  ' GetMenuItem(def,item)
                Dim x0 As Integer
                Dim i1 As Integer
                x0 = getvalue(curprog)
                i1 = getvalue(curprog)
                If x0 = 0 Then
                    ' With menu 0, this returns the number of the first of menus 1 to 25 that is
                    ' flagged and has a pending item, and a second argument of 0 clears that item.
                    ' If none qualifies, the range check below returns "0".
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
                    ans = CStr(0)
                    GoTo endstring
                End If


                If ZeusMenuFlags(x0) = 0 Then
                    ans = CStr(0)
                    GoTo endstring
                End If
                ' Returns the stored item for the menu. A second argument of -1 keeps it, and any
                ' other value replaces it.
                ans = Format(MenuItems(x0), "")
                If i1 = -1 Then GoTo endstring
                MenuItems(x0) = i1

            Case &H15  ' addimage(source)
                Dim s2 As String
                s2 = getstringvalue(curprog)

                ' The first free image slot is reused. With none free, the image goes in at the
                ' next index past the end.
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

            Case &H29  ' createimage(width,heigt)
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
            Case &H2F

                ' Reading the value clears it, so each button report is returned once.
                ans = AllButtons.ToString
                AllButtons = 0
            Case &H33  ' textsel
                x = getvalue(curprog)
                ans = ZWinForm.ZeusTextBoxArray(x).SelectedText

            Case &H48  '  GetTextHeight
                Dim x0 As Integer = ZWinForm.GetTextHeight(getstringvalue(curprog))

                ans = x0.ToString
            Case &H47  '  GetTextWidth
                Dim x0 As Integer = ZWinForm.GetTextWidth(getstringvalue(curprog))
                ans = x0.ToString
            Case Else
                GoTo Label2
        End Select
        GoTo endstring

parseintsock:

        Select Case curprog.getcodeinc
            Case &H297
                ans = procsockdata(curprog)
            Case &H29A
                Dim x0 As Integer = procsockdata2(curprog, &H29A)
                ans = x0.ToString
            Case &H299
                Dim x0 As Integer = procsockdata2(curprog, &H299)
                ans = x0.ToString
            Case &H29B
                Dim x0 As Integer = procsockdata2(curprog, &H29B)
                ans = x0.ToString
            Case &H29C
                ' InputString
                Dim x0 As Integer
                x0 = getvalue(curprog)
                ' A negative socket number is treated as 0. A number past SocketIndex, or a slot
                ' with SocketUsed of 0, gives "" without touching the socket.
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
            Case &H29E  ' (98)SockProc data
                Dim x0 As Integer = procsockdata2(curprog, &H29E)
                ans = x0.ToString
            Case &H29F  ' (98)SockProc data
                Dim x0 As Integer
                x0 = getvalue(curprog)
                If x0 < 0 Then x0 = 0
                ' Out-of-range or unused sockets read as "0".
                If x0 > SocketIndex Then
                    ans = CStr(0)
                    GoTo endstring
                End If

                If SocketUsed(x0) = 0 Then
                    ans = CStr(0)
                    GoTo endstring
                End If
                Dim x1 As Integer = SocketsC(x0).getbyte

                ans = x1.ToString

            ' These sub-codes give no value and read no combine code.
            Case &H298
                GoTo Label2
            Case &H29D
                GoTo Label2
            Case Else
                GoTo Label2
        End Select
        GoTo endstring

parseintgps:
        Select Case curprog.getcodeinc
            Case &H20D
                Dim x0 As Integer = GPSDecode.GPSstatus

                ans = x0.ToString
            Case &H20F
                ans = GPSDecode.UTCTime
            Case &H210
                ans = GPSDecode.UTCDate
            Case &H211
                ans = GPSDecode.Latitude
            Case &H212
                ans = GPSDecode.Longitude
            Case &H214
                ans = GPSDecode.LatitudeHemisphere
            Case &H213
                ans = GPSDecode.LongitudeHemisphere
            Case &H215
                ans = GPSDecode.LocalTime
            Case &H216
                ans = GPSDecode.LocalDate
            Case &H217
                ans = GPSDecode.NumberOfSatellites
            Case &H218
                ans = GPSDecode.Altitude
            Case &H219
                ans = GPSDecode.CourseOverGround
            Case &H21A
                ans = GPSDecode.SpeedOverGround
            Case &H21B
                Dim x0 As Integer = GPSDecode.GPSunitlat

                ans = x0.ToString
            Case &H21C
                Dim x0 As Integer = GPSDecode.GPSunitlong

                ans = x0.ToString
            Case &H21D
                Dim x0 As Integer = GPSDecode.GPSlatitudedec

                ans = x0.ToString
            Case &H21E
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
        Select Case curprog.getcodeinc
            Case &H2A8 ' 680
                Dim x0 As Integer = runregcreate(curprog)
                ans = x0.ToString

            Case &H2A9  ' RegDeleteItem
                Dim x0 As Integer = runregdelete(curprog)
                ans = x0.ToString

            Case &H2AB ' reg getvalue
                ans = runreggetvalue(curprog)
            Case &H2AA ' reg setvalue
                Dim x0 As Integer = runregsetvalue(curprog)
                ans = x0.ToString

            Case &H2AC ' reg delete value
                Dim x0 As Integer = runregdeletevalue(curprog)
                ans = x0.ToString

            Case Else
                GoTo Label2
        End Select
        GoTo endstring


errorc:


        ' If lasterrorproc is 3 the error is raised again to the caller. Otherwise execution
        ' resumes with the statement after the one that failed.
        procerror(curprog)
        If (EngineObj.progdata.lasterrorproc = 3) Then
            Err.Raise(Err.Number)
        End If
        Resume Next
    End Function

#End Region


End Module
