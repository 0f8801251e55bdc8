' Built-in commands for a bytecode interpreter. They cover clock and date text, command-line
' items, dialogs, process details, random numbers, timed waits, indexed variables, inline lookup
' tables, jump tables, gosub/return and calls into functions. Each routine takes its operands from
' the running program `curprog` in code order: `getvalue`/`getstringvalue`/`getfloatvalue`
' evaluate an operand, and `getcodeinc` takes the next raw code word, each advancing `codepos`.
' The routines share module state: `globaltics` (the base for elapsed-time commands),
' `progdata.code` (the code array, readable and writable by the program), the global variable
' arrays, `CurFunction` and each program's gosub stack. The table commands place an end-position
' word before their entries and set `codepos` to it on exit, so unread entries are skipped.
Imports System
Imports System.Math
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Threading

Partial Module Engine

#Region "Variables"

#End Region

    ''' <summary>
    ''' Returns time text chosen by one numeric operand. Mode -2 also resets `globaltics`, which
    ''' `rungettics` and `runpause` measure from. Modes -2 and -1 return raw `DateTime` ticks. Any
    ''' mode outside -2 through 7 returns `TimeOfDay` text.
    ''' </summary>
    Public Function rungettime(ByVal curprog As EngineObj.progdef) As String

        Select Case getvalue(curprog, 0)
            Case -2
                globaltics = Now.Ticks
                Return Now.Ticks.ToString()
            Case -1
                Return Now.Ticks.ToString()
            Case 0
                Dim s(4) As String
                s(0) = Now.Hour.ToString
                s(1) = ":"
                s(2) = Now.Minute.ToString
                s(3) = ":"
                s(4) = Now.Second.ToString
                ' Parts are not padded here, so 9:05:07 comes out as "9:5:7". Mode 1 below pads
                ' each part to two digits.
                Return String.Concat(s)
            Case 1
                Dim s(4) As String
                s(0) = Format(Now.Hour, "00")
                s(1) = ":"
                s(2) = Format(Now.Minute, "00")
                s(3) = ":"
                s(4) = Format(Now.Second, "00")
                Return String.Concat(s)
            Case 2
                Return System.DateTime.UtcNow.ToString
            Case 3
                Dim t As Integer
                ' Seconds since midnight, returned through an implicit Integer-to-String
                ' conversion. At 01:02:03 this gives 3600 + 120 + 3 = 3723.
                t = Now.Hour * 60 * 60
                t = t + (Now.Minute * 60)
                t = t + Now.Second
                Return t
            Case 4
                Return Now.Hour.ToString
            Case 5
                Return Now.Minute.ToString
            Case 6
                Return Now.Second.ToString
            Case 7
                Return Now.Millisecond.ToString
            Case Else
                Return Now.TimeOfDay.ToString

        End Select
    End Function

    ''' <summary>
    ''' Returns date text chosen by one numeric operand. Modes 0 and 1 are year-month-day, unpadded
    ''' and padded. Modes 2 and 3 are month/day/year with a two- or four-digit year. Modes 4 to 8
    ''' return single fields. Any other mode returns the full current date-time text.
    ''' </summary>
    Public Function rungetdate(ByVal curprog As EngineObj.progdef) As String

        Select Case getvalue(curprog, 0)
            Case 0
                Dim s(4) As String
                s(0) = Now.Year.ToString
                s(1) = "-"
                s(2) = Now.Month.ToString
                s(3) = "-"
                s(4) = Now.Day.ToString
                Return String.Concat(s)
            Case 1
                Dim s(4) As String
                s(0) = Format(Now.Year, "0000")
                s(1) = "-"
                s(2) = Format(Now.Month, "00")
                s(3) = "-"
                s(4) = Format(Now.Day, "00")
                Return String.Concat(s)
            Case 2
                Dim s(4) As String
                s(0) = Format(Now.Month, "00")
                s(1) = "/"
                s(2) = Format(Now.Day, "00")
                s(3) = "/"
                ' The two-digit year is the year minus 2000, padded to two places.
                s(4) = Format(Now.Year - 2000, "00")
                Return String.Concat(s)
            Case 3
                Dim s(4) As String
                s(0) = Format(Now.Month, "00")
                s(1) = "/"
                s(2) = Format(Now.Day, "00")
                s(3) = "/"
                s(4) = Format(Now.Year, "0000")
                Return String.Concat(s)
            Case 4
                Return Now.Year.ToString
            Case 5
                Return Now.Month.ToString
            Case 6
                Return Now.Day.ToString
            Case 7
                Return (Now.DayOfWeek.ToString)
            Case 8
                Return Now.DayOfYear.ToString
            Case Else
                Return Now.ToString
        End Select

    End Function

    ''' <summary>
    ''' Reads items from the first command-line argument after the executable path, splitting it on
    ''' commas. Operand 0 returns the item count, a positive n returns the n-th item counted from 1,
    ''' and a negative operand returns "". Example with argument "a,b,c": 0 gives "3", 2 gives "b",
    ''' 4 gives "".
    ''' </summary>
    Public Function runargs(ByVal curprog As EngineObj.progdef) As String
        Dim argswanted As Integer
        Dim p() As String
        argswanted = getvalue(curprog, 0)
        If argswanted < 0 Then Return ""
        If argswanted = 0 Then
            ' With no argument present, a count request gets 0 (converted to "0"), while an item
            ' request gets "".
            If UBound(Environment.GetCommandLineArgs) < 1 Then Return 0
        Else
            If UBound(Environment.GetCommandLineArgs) < 1 Then Return ""
        End If
        p = Split(Environment.GetCommandLineArgs(1), ","c)

        If argswanted = 0 Then Return (UBound(p) + 1)
        argswanted = argswanted - 1
        If argswanted > UBound(p) Then Return ""
        Return p(argswanted)
    End Function

    Public Function doruncolorbox(ByVal curprog As EngineObj.progdef) As String

        Dim a, b, c As Integer

        Dim ColorBox As ColorDialog = New ColorDialog()
        ColorBox.FullOpen = True

        ' The three operands are read in order as red, green and blue for the starting colour.
        ' `Color.FromArgb` throws unless each is 0 to 255.
        a = getvalue(curprog, 0)
        b = getvalue(curprog, 0)
        c = getvalue(curprog, 0)

        ColorBox.Color = Color.FromArgb(a, b, c)
        ' On OK, the chosen colour is returned as "R,G,B" text. On cancel the result is Nothing.
        ' The dialog is disposed on both paths.
        If (ColorBox.ShowDialog() = DialogResult.OK) Then
            Dim cl As String = ColorBox.Color.R.ToString + "," + ColorBox.Color.G.ToString + "," + ColorBox.Color.B.ToString
            ColorBox.Dispose()
            Return cl
        End If
        ColorBox.Dispose()
        Return Nothing

    End Function

    ''' <summary>
    ''' Reads a process name and then a selector. Selector 1 returns this process's own name
    ''' whatever name was given. Selector 2 counts the processes with that name. Selectors 3 to 6
    ''' report on the first match only, and give "" if there is none. Any other selector returns "".
    ''' </summary>
    Public Function dorunappinfo(ByVal curprog As EngineObj.progdef) As String

        Dim appname As String
        Dim infowanted As Integer
        Dim activeProcs As Process()
        Dim dur As TimeSpan
        appname = getstringvalue(curprog, 0)
        infowanted = getvalue(curprog, 0)
        ' The lookup by name runs before the selector is examined, so it happens even for
        ' selectors 1 and unknown ones.
        activeProcs = System.Diagnostics.Process.GetProcessesByName(appname)
        Select Case infowanted
            Case 1
                Return Process.GetCurrentProcess.ProcessName
            Case 2
                Return activeProcs.Length.ToString
            Case 3
                If activeProcs.Length > 0 Then
                    Return activeProcs(0).MainWindowTitle
                Else
                    Return ""
                End If
            Case 4
                If activeProcs.Length > 0 Then
                    Return activeProcs(0).StartTime.ToString
                Else
                    Return ""
                End If
            Case 5
                If activeProcs.Length > 0 Then
                    dur = activeProcs(0).TotalProcessorTime
                    Return dur.ToString
                Else
                    Return ""
                End If
            Case 6
                If activeProcs.Length > 0 Then
                    dur = activeProcs(0).UserProcessorTime
                    Return dur.ToString
                Else
                    Return ""
                End If
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Shows an input box with up to five operands: prompt, title, default, x and y. After each
    ''' read, a nonzero `cmdstat` is taken as the end of the list, and the box is shown with the
    ''' operands gathered so far. The call returns the text typed.
    ''' </summary>
    Public Function runinputbox(ByVal curprog As EngineObj.progdef) As String
        Dim promptvarb As String
        Dim titlevarb As String
        Dim defaultvarb As String
        Dim xposvarb As Integer
        Dim yposvarb As Integer
        promptvarb = getstringvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return InputBox(promptvarb)
        titlevarb = getstringvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return InputBox(promptvarb, titlevarb)
        defaultvarb = getstringvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return InputBox(promptvarb, titlevarb, defaultvarb)
        xposvarb = getvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return InputBox(promptvarb, titlevarb, defaultvarb, xposvarb)
        yposvarb = getvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return InputBox(promptvarb, titlevarb, defaultvarb, xposvarb, yposvarb)
        ' Any operands beyond the fifth are still read, so the read position ends past the list.
        ' Each one overwrites `yposvarb`, so the last operand read becomes y.
        Do
            yposvarb = getvalue(curprog, 0)
        Loop While curprog.cmdstat = 0

        Return InputBox(promptvarb, titlevarb, defaultvarb, xposvarb, yposvarb)

    End Function

    ''' <summary>
    ''' Shows a message box with up to three operands: prompt, numeric style and title. It uses the
    ''' same end-of-list test on `cmdstat` as `runinputbox`. The return value is the pressed
    ''' button's `MsgBoxResult` as an Integer.
    ''' </summary>
    Public Function runmsgbox(ByVal curprog As EngineObj.progdef) As Integer
        Dim promptvarb As String
        Dim styleVarb As Integer
        Dim titleVarb As String
        promptvarb = getstringvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return MsgBox(promptvarb)
        styleVarb = getvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return MsgBox(promptvarb, CType(styleVarb, MsgBoxStyle))
        titleVarb = getstringvalue(curprog, 0)
        If curprog.cmdstat <> 0 Then Return MsgBox(promptvarb, CType(styleVarb, MsgBoxStyle), titleVarb)
        ' Surplus operands are consumed here, and each one replaces the style value.
        Do
            styleVarb = getvalue(curprog, 0)
        Loop While curprog.cmdstat = 0
        Return MsgBox(promptvarb, CType(styleVarb, MsgBoxStyle), titleVarb)
    End Function


    ''' <summary>
    ''' Returns a random integer from min to max inclusive. `Next` excludes its upper bound, so 1 is
    ''' added to max: min 1, max 6 yields 1 through 6. `Next` throws if min exceeds max + 1.
    ''' </summary>
    Public Function runrandom(ByVal curprog As EngineObj.progdef) As Integer
        Dim minvarb, maxvarb As Integer
        minvarb = getvalue(curprog, 0)
        maxvarb = getvalue(curprog, 0)
        Return ZeusRandom.Next(minvarb, maxvarb + 1)
    End Function

    ''' <summary>
    ''' Busy-waits for more than the operand's number of milliseconds. It pumps window messages with
    ''' `DoEvents` so the UI stays responsive. It stops early when `StopEngine` becomes 1.
    ''' </summary>
    Public Sub runpause(ByVal curprog As EngineObj.progdef)
        Dim tmptime As Long
        Dim t2 As Integer
        Dim t As Integer
        Dim n As Integer
        ' Start and current readings are both taken relative to `globaltics`, so only their
        ' difference matters. Example with t = 500: starting at 1000 ms, the loop exits once the
        ' reading reaches 1501.
        tmptime = (Now.Ticks - globaltics) / TimeSpan.TicksPerMillisecond
        t2 = CInt(tmptime)
        t = getvalue(curprog, 0)
        While 1
            If StopEngine = 1 Then Exit Sub
            tmptime = (Now.Ticks - globaltics) / TimeSpan.TicksPerMillisecond
            n = CInt(tmptime)
            If n - t2 > t Then Exit Sub
            Application.DoEvents()
            Threading.Thread.Sleep(0)
        End While

    End Sub

    ''' <summary>
    ''' Milliseconds elapsed since `globaltics` was last set, for example by `rungettime` mode -2.
    ''' </summary>
    Public Function rungettics(ByVal curprog As EngineObj.progdef) As Integer
        Dim tmptime As Long

        tmptime = (Now.Ticks - globaltics) / TimeSpan.TicksPerMillisecond

        Return CInt(tmptime)
    End Function

    ''' <summary>
    ''' Indexed read of integer variables. The raw base index and destination index sit inline in
    ''' the code, and the offset is an evaluated operand. Example: base 10, offset 3 copies variable
    ''' 13 into the destination.
    ''' </summary>
    Public Sub runarrayget(ByVal curprog As EngineObj.progdef)
        Dim baseindex As Integer
        Dim who As Integer
        Dim what As Integer
        baseindex = curprog.getcodeinc
        who = getvalue(curprog, 0)
        what = curprog.getcodeinc
        curprog.setintvarbvalue(what, curprog.getintvarbvalue(baseindex + who))
    End Sub

    ''' <summary>
    ''' Indexed write: inline base index, then offset and value operands. Example: base 10, offset
    ''' 2, value 7 sets variable 12 to 7.
    ''' </summary>
    Public Sub runarrayset(ByVal curprog As EngineObj.progdef)
        Dim baseindex As Integer
        Dim what As Integer
        Dim varb As Integer
        baseindex = curprog.getcodeinc
        what = getvalue(curprog, 0)
        varb = getvalue(curprog, 0)
        curprog.setintvarbvalue(baseindex + what, varb)
    End Sub

    ''' <summary>
    ''' Returns the next raw code word, such as an inline address, without evaluating it.
    ''' </summary>
    Public Function rungetlabel(ByVal curprog As EngineObj.progdef) As Integer
        Return curprog.getcodeinc
    End Function

    ''' <summary>
    ''' Reads one word straight from the shared `progdata.code` array, not from the program's
    ''' variables.
    ''' </summary>
    Public Function runpeek(ByVal curprog As EngineObj.progdef) As Integer
        Dim who As Integer
        who = getvalue(curprog, 0)
        Return progdata.code(who)
    End Function

    ''' <summary>
    ''' Sets the engine window's cursor. Codes 0 to 9 select a cursor and any other code selects the
    ''' default. No return value is assigned, so the function returns 0.
    ''' </summary>
    Public Function runcursor(ByVal curprog As EngineObj.progdef) As Integer
        Select Case getvalue(curprog, 0)
            Case 0
                ZWinForm.Cursor = Cursors.Default
            Case 1
                ZWinForm.Cursor = Cursors.WaitCursor
            Case 2
                ZWinForm.Cursor = Cursors.Arrow
            Case 3
                ZWinForm.Cursor = Cursors.Cross
            Case 4
                ZWinForm.Cursor = Cursors.Hand
            Case 5
                ZWinForm.Cursor = Cursors.Help
            Case 6
                ZWinForm.Cursor = Cursors.HSplit
            Case 7
                ZWinForm.Cursor = Cursors.IBeam
            Case 8
                ZWinForm.Cursor = Cursors.No
            Case 9
                ZWinForm.Cursor = Cursors.UpArrow
            Case Else
                ZWinForm.Cursor = Cursors.Default
        End Select
    End Function

    ''' <summary>
    ''' Modes below 3 only store the value in `ConsoleMode`. Modes 3 to 6 change the layout of the
    ''' console text area and the drawing form. Higher modes change nothing. Like `runcursor`, it
    ''' returns 0.
    ''' </summary>
    Public Function runconsole(ByVal curprog As EngineObj.progdef) As Integer
        Dim mode As Integer
        mode = getvalue(curprog, 0)
        If mode < 3 Then
            ConsoleMode = mode
        Else

            If mode = 0 Then
                'close it
                ConsoleFlag = 0
                FormFlag = 0

                Output.Visible = False
                Output.Top = 0
                Output.Height = 269
                ZWinForm.Height = 268
                ZWinForm.Visible = True
                Output.ScrollBars = ScrollBars.Both

            End If

            ' Mode 3: the console alone fills the drawing area and the form is hidden.
            If mode = 3 Then
                ConsoleFlag = 1
                FormFlag = 1
                Output.Top = 0
                Output.Height = ZWinForm.sizey
                Output.Width = ZWinForm.sizex
                ZWinForm.Visible = False
                Output.Visible = True

            End If

            ' Mode 4: the form is shown and the console hidden. The window is sized to the form
            ' height plus 52.
            If mode = 4 Then
                ConsoleFlag = 1
                FormFlag = 1
                Output.Visible = False
                ZWinForm.Visible = True
                ZeusWindowForm.Height = ZWinForm.sizey + 52
            End If

            ' Mode 5: both are shown, with a 100-pixel console strip under the form and the window
            ' grown by the same 100.
            If mode = 5 Then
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

            ' Mode 6 only hides the console menu items.
            If mode = 6 Then
                ZeusWindowForm.MiConsole.Visible = False
                ZeusWindowForm.MiConsoleBlank.Visible = False
            End If

        End If

    End Function

    Public Sub runpoke(ByVal curprog As EngineObj.progdef)
        Dim who As Integer
        Dim what As Integer
        who = getvalue(curprog, 0)
        what = getvalue(curprog, 0)
        progdata.code(who) = what
    End Sub

    ''' <summary>
    ''' Returns entry `count` (counted from 0) of an inline string list. The list ends at the entry
    ''' whose read sets `cmdstat` to `Tokens.plcode`. `cinc` is an inline word holding the position
    ''' after the list, and `codepos` is set to it on both exits. Example list "a","b","c": count 1
    ''' gives "b", count 2 gives "c", count 5 gives `notfound`. A negative count reads nothing and
    ''' returns Nothing.
    ''' </summary>
    Public Function runstrlookup(ByVal curprog As EngineObj.progdef) As String

        Dim notfound As String
        Dim scount As Integer
        Dim v As String
        Dim count As Integer
        Dim cinc As Integer

        notfound = getstringvalue(curprog, 0)
        count = getvalue(curprog, 0)
        cinc = curprog.getcodeinc
        For scount = 0 To count
            v = getstringvalue(curprog, 0)
            If curprog.cmdstat = Tokens.plcode Then
                If count > scount Then
                    curprog.codepos = cinc
                    Return notfound
                End If
            End If
        Next
        curprog.codepos = cinc
        Return v
    End Function

    ''' <summary>
    ''' Searches an inline string list for `lookfor` and returns the zero-based index of the first
    ''' match, or `ifnotfound`. Qualifier 0 is exact and 1 ignores case. Qualifiers 2 and 3 match
    ''' when the entry occurs inside `lookfor`, and 4 and 5 when `lookfor` occurs inside the entry,
    ''' with the odd one ignoring case. Any other qualifier never matches.
    ''' </summary>
    Public Function runstrlookdown(ByVal curprog As EngineObj.progdef) As Integer
        Dim ifnotfound As Integer
        Dim qualifier As Integer
        Dim whichone As Integer
        Dim lookfor As String, thisone As String
        Dim endpos As Integer
        ifnotfound = getvalue(curprog, 0)
        qualifier = getvalue(curprog, 0)
        lookfor = getstringvalue(curprog, 0)
        endpos = curprog.getcodeinc
        whichone = 0
        While 1
            thisone = getstringvalue(curprog, 0)
            Select Case qualifier
                Case 0
                    If thisone = lookfor Then
                        curprog.codepos = endpos
                        Return whichone
                    End If
                Case 1
                    If thisone.ToLower = lookfor.ToLower Then
                        curprog.codepos = endpos
                        Return whichone
                    End If
                Case 2
                    If InStr(lookfor, thisone) > 0 Then
                        curprog.codepos = endpos
                        Return whichone
                    End If
                Case 3
                    If InStr(lookfor.ToLower, thisone.ToLower) > 0 Then
                        curprog.codepos = endpos
                        Return whichone
                    End If
                Case 4
                    If InStr(thisone, lookfor) > 0 Then
                        curprog.codepos = endpos
                        Return whichone
                    End If
                Case 5
                    If InStr(thisone.ToLower, lookfor.ToLower) > 0 Then
                        curprog.codepos = endpos
                        Return whichone
                    End If
            End Select
            ' The match test comes before the end test, so the last entry can still match. whichone
            ' is the zero-based index of the match.
            If curprog.cmdstat = Tokens.plcode Then
                curprog.codepos = endpos
                Return ifnotfound
            End If
            whichone = whichone + 1
        End While

    End Function

    Public Function runset(ByVal curprog As EngineObj.progdef) As Integer

        Dim code As Integer
        Dim varb As Integer
        Dim endpos As Integer
        Dim sdata As String
        Dim vtoget As Integer
        Dim ddata As Single
        ' Three inline header words: the type code, the first variable index and the position just
        ' after the value list.
        code = curprog.getcodeinc
        varb = curprog.getcodeinc
        endpos = curprog.getcodeinc
        ' Assigns consecutive variables of one type, starting at varb, until the read position
        ' reaches endpos. The value list must end exactly at endpos. code 1 is int, 2 float, 3
        ' string. Example: varb 5 with three values sets variables 5, 6 and 7.
        Do
            Select Case code
                Case 1
                    vtoget = getvalue(curprog, 0)
                    curprog.setintvarbvalue(varb, vtoget)
                Case 2
                    ddata = getfloatvalue(curprog, 0)
                    curprog.setfloatvarbvalue(varb, ddata)
                Case 3
                    sdata = getstringvalue(curprog, 0)
                    curprog.setstringvarbvalue(varb, sdata)
            End Select
            If curprog.codepos = endpos Then Exit Do
            varb = varb + 1
        Loop

    End Function

    ''' <summary>
    ''' Integer form of `runstrlookup`. It reads a default, an index and then an inline value list,
    ''' and returns the value at that index or the default when the list is shorter. Example list
    ''' 10,20,30: index 2 gives 30, index 3 gives the default.
    ''' </summary>
    Public Function runlookup(ByVal curprog As EngineObj.progdef) As Integer

        Dim scount As Integer
        Dim v As Integer
        Dim count As Integer
        Dim cinc As Integer
        Dim notfound As Integer
        notfound = getvalue(curprog, 0)
        count = getvalue(curprog, 0)
        cinc = curprog.getcodeinc
        For scount = 0 To count
            v = getvalue(curprog, 0)
            If curprog.cmdstat = Tokens.plcode Then
                If count > scount Then
                    curprog.codepos = cinc
                    Return notfound
                End If
            End If
        Next
        curprog.codepos = cinc
        Return v
    End Function

    ''' <summary>
    ''' Range lookup over inline (low, high) pairs. It returns the zero-based index of the first
    ''' pair with low &lt;= lookfor &lt;= high, or `ifnotfound`. Example: lookfor 15 with pairs
    ''' (0,9),(10,19) returns 1. The end test follows the match test, so the last pair can still
    ''' match.
    ''' </summary>
    Public Function runfuzzy(ByVal curprog As EngineObj.progdef) As Integer
        Dim ifnotfound As Integer
        Dim whichone As Integer
        Dim lookfor As Integer, low As Integer, high As Integer
        Dim endpos As Integer
        ifnotfound = getvalue(curprog, 0)
        lookfor = getvalue(curprog, 0)
        endpos = curprog.getcodeinc
        whichone = 0
        While 1
            low = getvalue(curprog, 0)
            high = getvalue(curprog, 0)
            If lookfor >= low And lookfor <= high Then
                curprog.codepos = endpos
                Return whichone
            End If
            If curprog.cmdstat = Tokens.plcode Then
                curprog.codepos = endpos
                Return ifnotfound
            End If
            whichone = whichone + 1
        End While

    End Function

    ''' <summary>
    ''' Returns the zero-based index of the first inline value equal to `lookfor`, or `ifnotfound`
    ''' when the list ends first. Example: lookfor 7 in 3,7,7 returns 1.
    ''' </summary>
    Public Function runlookdown(ByVal curprog As EngineObj.progdef) As Integer
        Dim ifnotfound As Integer
        Dim whichone As Integer
        Dim lookfor As Integer
        Dim varb As Integer
        Dim endpos As Integer
        ifnotfound = getvalue(curprog, 0)
        lookfor = getvalue(curprog, 0)
        endpos = curprog.getcodeinc
        whichone = 0
        While 1
            varb = getvalue(curprog, 0)
            If varb = lookfor Then
                curprog.codepos = endpos
                Return whichone
            End If
            If curprog.cmdstat = Tokens.plcode Then
                curprog.codepos = endpos
                Return ifnotfound
            End If
            whichone = whichone + 1
        End While

    End Function

    ''' <summary>
    ''' Jump table. data is a zero-based entry index, endpos is the position after the table, and
    ''' each entry holds a target address. A negative or too-large index continues after the table.
    ''' Example: table at 100, endpos 103: data 1 reads code(101) and jumps there; data 3 gives 103,
    ''' so there is no jump.
    ''' </summary>
    Public Sub runbranch(ByVal curprog As EngineObj.progdef)
        Dim data As Integer
        Dim branchto As Integer
        Dim endpos As Integer
        data = getvalue(curprog, 0)
        endpos = curprog.getcodeinc
        If data < 0 Then
            curprog.codepos = endpos
            Exit Sub
        End If
        branchto = curprog.codepos + data
        If branchto >= endpos Then
            curprog.codepos = endpos
        Else
            curprog.codepos = branchto
            curprog.codepos = curprog.getcodeinc
        End If

    End Sub

    ''' <summary>
    ''' Starts an external program. The first operand is a path passed through `procpath`. The
    ''' second is the argument string, whose leading "~." or "~+" is replaced once by
    ''' `Engine.defpath` or `Module1.apppath`. Any exception from `Process.Start` is caught and
    ''' ignored, so a failed launch produces no error in the script.
    ''' </summary>
    Public Sub runapplication(ByVal curprog As EngineObj.progdef)

        Dim apppath As String
        Dim appname As String

        apppath = getstringvalue(curprog, 0)
        apppath = procpath(apppath)
        appname = getstringvalue(curprog, 0)
        If Left(appname, 2) = "~." Then appname = Replace(appname, "~.", Engine.defpath, 1, 1)
        If Left(appname, 2) = "~+" Then appname = Replace(appname, "~+", Module1.apppath, 1, 1)

        Try
            System.Diagnostics.Process.Start(apppath, appname)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Jump table like `runbranch`, but the call is made as a gosub. It pushes `endpos`, so a later
    ''' `runreturn` resumes after the table. A negative or too-large index pushes nothing and simply
    ''' continues after the table.
    ''' </summary>
    Public Sub runongosub(ByVal curprog As EngineObj.progdef)
        Dim data As Integer
        Dim branchto As Integer
        Dim endpos As Integer
        data = getvalue(curprog, 0)
        endpos = curprog.getcodeinc
        If data < 0 Then
            curprog.codepos = endpos
            Exit Sub
        End If
        branchto = curprog.codepos + data
        If branchto >= endpos Then
            curprog.codepos = endpos
        Else
            curprog.gosubstack(curprog.gosubidx) = endpos
            curprog.gosubidx += 1
            curprog.codepos = branchto
            curprog.codepos = curprog.getcodeinc
        End If

    End Sub

    Public Sub runbreak(ByVal curprog As EngineObj.progdef)

    End Sub

    Public Sub runclearlocal(ByVal curprog As EngineObj.progdef)

        curprog.clearlocalvarbs()

    End Sub

    ''' <summary>
    ''' Resets every global integer, float and string from index 0 through each current top index
    ''' inclusive. Local variables are untouched.
    ''' </summary>
    Public Sub runclearglobal(ByVal curprog As EngineObj.progdef)

        Dim count As Integer
        For count = 0 To globalindex
            globintvarbs(count) = 0
        Next
        For count = 0 To globalfloatindex
            globfloatvarbs(count) = 0.0F
        Next
        For count = 0 To globalstringindex
            globstringvarbs(count) = ""
        Next

    End Sub

    ''' <summary>
    ''' Same global reset as `runclearglobal`, plus a clear of this program's locals.
    ''' </summary>
    Public Sub runclearall(ByVal curprog As EngineObj.progdef)
        Dim count As Integer
        For count = 0 To globalindex
            globintvarbs(count) = 0
        Next
        For count = 0 To globalfloatindex
            globfloatvarbs(count) = 0.0F
        Next
        For count = 0 To globalstringindex
            globstringvarbs(count) = ""
        Next
        curprog.clearlocalvarbs()

    End Sub

    ''' <summary>
    ''' The target is an inline word. The pushed return point is `codepos` after that word was read,
    ''' so `runreturn` resumes just past the gosub. `gosubidx` always points at the next free stack
    ''' slot.
    ''' </summary>
    Public Sub rungosub(ByVal curprog As EngineObj.progdef)
        Dim branchto As Integer
        branchto = curprog.getcodeinc
        curprog.gosubstack(curprog.gosubidx) = curprog.codepos
        curprog.gosubidx = curprog.gosubidx + 1
        curprog.codepos = branchto
    End Sub

    ''' <summary>
    ''' Pops in the reverse order of `rungosub`: step the index back first, then read the saved
    ''' position.
    ''' </summary>
    Public Sub runreturn(ByVal curprog As EngineObj.progdef)

        curprog.gosubidx = curprog.gosubidx - 1
        curprog.codepos = curprog.gosubstack(curprog.gosubidx)

    End Sub


    ''' <summary>
    ''' Calls a function in a fresh `progdef`. `cpos` is the function's start address, and the three
    ''' words after it give the integer, float and string variable counts the callee needs. `cl` is
    ''' the inline position where the caller resumes. Each argument is then a type tag plus a value
    ''' evaluated in the caller's context. Each kind is numbered separately from 0: arguments (int,
    ''' string, int) fill ints 0 and 1 and string 0. The first word that is not a variable tag ends
    ''' the list.
    ''' </summary>
    Public Function runcallfunc(ByVal curprog As EngineObj.progdef) As Integer

        Dim cfprog As New EngineObj.progdef
        Dim nextint As Integer
        Dim sdata As String
        Dim ddata As Single
        Dim varb As Integer
        Dim strvarb As Integer
        Dim lv As Integer
        Dim cl As Integer
        Dim dt As Integer
        Dim intinc As Integer
        Dim cpos As Integer
        Dim tmpCf As Integer

        intinc = 0
        strvarb = 0
        varb = 0

        cpos = curprog.getcodeinc
        lv = progdata.code(cpos + 1)
        If lv > cfprog.intvarbsindex Then cfprog.setintsize(lv)
        lv = progdata.code(cpos + 2)
        If lv > cfprog.floatvarbsindex Then cfprog.setfloatsize(lv)
        lv = progdata.code(cpos + 3)
        If lv > cfprog.stringvarbsindex Then cfprog.setstringsize(lv)
        cl = curprog.getcodeinc
        cfprog.codepos = cpos

        Do

            dt = curprog.getcodeinc
            Select Case dt
                Case tINTVARB
                    nextint = getvalue(curprog, 0)
                    ' `CurFunction` is switched to the callee's address only around the store and
                    ' then restored. Evaluation of the argument itself stays in the caller's
                    ' context.
                    tmpCf = CurFunction
                    CurFunction = cpos
                    cfprog.setintvarbvalue(intinc, nextint)
                    CurFunction = tmpCf
                    intinc = intinc + 1
                Case tFLOATVARB
                    ddata = getfloatvalue(curprog, 0)
                    tmpCf = CurFunction
                    CurFunction = cpos
                    cfprog.setfloatvarbvalue(varb, ddata)
                    CurFunction = tmpCf
                    varb = varb + 1
                Case tSTRINGVARB
                    sdata = getstringvalue(curprog, 0)
                    tmpCf = CurFunction
                    CurFunction = cpos
                    cfprog.setstringvarbvalue(strvarb, sdata)
                    CurFunction = tmpCf
                    strvarb = strvarb + 1
                Case Else
                    GoTo setupdone
            End Select
        Loop
setupdone:
        cfprog.Passedfloats = varb
        cfprog.Passedints = intinc
        cfprog.Passedstrings = strvarb

        tmpCf = CurFunction
        CurFunction = cpos
        ' Runs the callee with `CurFunction` set to its address and restores the previous value
        ' afterwards, so nested calls unwind correctly. The `getvalue` after it evaluates the
        ' callee's result expression, which this variant discards.
        runmain(cfprog, 0)
        CurFunction = tmpCf
        getvalue(cfprog, 0)

        ' Jumps the caller to `cl`, past the argument list, whatever word ended the tag loop.
        curprog.codepos = cl

    End Function

    ''' <summary>
    ''' Same call sequence as `runcallfunc`, except that the value of the callee's result expression
    ''' is returned to the caller.
    ''' </summary>
    Public Function runcallintfunc(ByVal curprog As EngineObj.progdef) As Integer

        Dim cfprog As New EngineObj.progdef
        Dim nextint As Integer
        Dim sdata As String
        Dim ddata As Single
        Dim varb As Integer
        Dim strvarb As Integer
        Dim lv As Integer
        Dim cl As Integer
        Dim dt As Integer
        Dim intinc As Integer
        Dim cpos As Integer
        Dim tmpCf As Integer

        intinc = 0
        strvarb = 0
        varb = 0

        cpos = curprog.getcodeinc
        lv = progdata.code(cpos + 1)
        If lv > cfprog.intvarbsindex Then cfprog.setintsize(lv)
        lv = progdata.code(cpos + 2)
        If lv > cfprog.floatvarbsindex Then cfprog.setfloatsize(lv)
        lv = progdata.code(cpos + 3)
        If lv > cfprog.stringvarbsindex Then cfprog.setstringsize(lv)
        cl = curprog.getcodeinc
        cfprog.codepos = cpos

        Do

            dt = curprog.getcodeinc
            Select Case dt
                Case tINTVARB
                    nextint = getvalue(curprog, 0)
                    tmpCf = CurFunction
                    CurFunction = cpos
                    cfprog.setintvarbvalue(intinc, nextint)
                    CurFunction = tmpCf
                    intinc = intinc + 1
                Case tFLOATVARB
                    ddata = getfloatvalue(curprog, 0)
                    tmpCf = CurFunction
                    CurFunction = cpos
                    cfprog.setfloatvarbvalue(varb, ddata)
                    CurFunction = tmpCf
                    varb = varb + 1
                Case tSTRINGVARB
                    sdata = getstringvalue(curprog, 0)
                    tmpCf = CurFunction
                    CurFunction = cpos
                    cfprog.setstringvarbvalue(strvarb, sdata)
                    CurFunction = tmpCf
                    strvarb = strvarb + 1
                Case Else
                    GoTo setupdone
            End Select
        Loop
setupdone:
        cfprog.Passedfloats = varb
        cfprog.Passedints = intinc
        cfprog.Passedstrings = strvarb

        tmpCf = CurFunction
        CurFunction = cpos
        runmain(cfprog, 0)
        CurFunction = tmpCf
        ' Evaluated on the callee's `progdef` after `runmain` finishes, so it reads the expression
        ' at the position where the callee stopped.
        Dim ret As Integer = getvalue(cfprog, 0)

        curprog.codepos = cl

        Return ret


    End Function

End Module
