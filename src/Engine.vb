' Runs a compiled program held in an EngineObj.progdef by fetching one integer opcode at a time
' and handing it to a handler, in a loop that yields to the Windows message pump every GASlice
' instructions. startmain sizes the global integer, float and string stores and resets the timers,
' menus and drawing form. It then blocks in runmain until an end, stop, proc or end-function
' opcode, an unknown opcode or an exception, and afterwards closes serial ports, sockets, files
' and databases. Module-level flags such as StopEngine and EngineRunning are state shared by the
' loop, its handlers and outside callers. A stack of select levels lets select/case opcodes nest,
' and registry opcodes pick a root hive by a numeric operand.
Imports Microsoft.Win32

Partial Module Engine

#Region "Globals"

    ''' <summary>
    ''' Empty until startmain fills it with apppath(); a path assigned before a run is kept, because
    ''' startmain only fills it when it is still empty.
    ''' </summary>
    Public defpath As String = ""
    Public Vernumber As String = "Application Version 1.0"
    Public Vinstructions As String = "No Instructions Available at this time."
    ''' <summary>
    ''' Holds 52 slots; startmain stamps each of slots 1 to 50 with the same current time in
    ''' milliseconds (Now.Ticks divided by TicksPerMillisecond), so every timer starts from the
    ''' moment the run began.
    ''' </summary>
    Public zeustimers(51) As Int64  ' Application Timer 1 to 50
    ''' <summary>
    ''' Sized 257 bytes, enough for GetKeyboardState, which writes one state byte for each of the
    ''' 256 virtual keys.
    ''' </summary>
    Private kbstate(256) As Byte

    Public Declare Function GetKeyboardState Lib "user32" (ByVal pbKeyState() As Byte) As Long

    ''' <summary>
    ''' dorungpscmd feeds string data to this decoder through GPSStream; the GPSDecoded event is
    ''' received by the handler below, which takes no action.
    ''' </summary>
    Dim WithEvents GPSDecode As New GPSdecoder()
    Private Sub Decoder_GPSDecoded(ByVal Status As Boolean) Handles GPSDecode.GPSDecoded

    End Sub

    Public tform As Form
    Public Output As TextBox

    ''' <summary>
    ''' Has 27 slots; startmain zeroes slots 0 to 25 before each run.
    ''' </summary>
    Public MenuItems(26) As Int32

    ''' <summary>
    ''' runmain checks this before every fetch and pause checks it on every pass, so setting it to 1
    ''' stops the program before its next instruction. The end opcode, a goto past the code, and
    ''' Cancel on the unknown-command box set it.
    ''' </summary>
    Public StopEngine As Int32 = 0
    ''' <summary>
    ''' Only the end opcode sets this to 1, which tells a normal end apart from other stops;
    ''' startmain clears it at the start of each run.
    ''' </summary>
    Public EndCommandReached As Int32 = 0
    Public Simulatemode As Int32 = 0
    Public SingleStep As Int32 = 0
    Public PauseMode As Int32 = 0
    Public RuntoCursorMode As Int32 = 0
    Public CursorPos As Int32 = 0
    ''' <summary>
    ''' Set to 1 just before startmain calls runmain and back to 0 only after CleanResources has
    ''' finished.
    ''' </summary>
    Public EngineRunning As Int32 = 0
    Public CodeChange As Int32 = 0
    Public CurFunction As Int32 = 0
    Public updatevarbmode As Int32 = 0
    Public updatevarbmem As Int32 = 0
    Public updatevarbvalue As String = ""
    Public updatevarbfunc As Int32 = 0
    Public updatevarbtype As Int32 = 0
    Public ZeusRandom As New Random
    Public FormFlag As Int32 = 0
    Public ConsoleFlag As Int32 = 0
    Public AllButtons As Int32 = 0
    Public ComIWFB As Int32 = 0
    ''' <summary>
    ''' Number of instructions runmain executes between calls to DoEvents. A smaller value keeps the
    ''' window more responsive but slows the script. It is 50 by default, 1 when rname is "ZeusNV",
    ''' and otherwise set by runsetpriority within 1 to 1000.
    ''' </summary>
    Public GASlice As Int32 = 50
    ''' <summary>
    ''' resetform and CleanResources use this form directly, so it must be assigned before startmain
    ''' is called.
    ''' </summary>
    Public ZWinForm As ZeusForm
    Public ZeusWindowForm As RTStartUp
    Public gtimer As Timer

    ''' <summary>
    ''' Has 7 slots, and CleanResources closes ports 1 to 5.
    ''' </summary>
    Public SerialIO(6) As SerialPort
    ''' <summary>
    ''' Slots 0 to 10. A slot whose SocketUsed entry is 1 is treated as live, and CleanResources
    ''' scans indexes 0 through SocketIndex inclusive.
    ''' </summary>
    Public SocketsC(10) As Socksc
    Public SocketUsed(10) As Int32
    Public SocketIndex As Int32 = 10

#End Region

#Region "Run Selects"

    ''' <summary>
    ''' Depth of nested select blocks; 0 means none are open. Level n keeps its type in
    ''' runselecttype(n) and its value in the matching slot of the int, float or string array. With
    ''' 51 slots, levels 1 to 50 fit, and a 51st level would index past the arrays.
    ''' </summary>
    Dim runselectidx As Int32 = 0
    ''' <summary>
    ''' 0 for integer, 1 for float, 2 for string, as chosen by the mode passed to runselect.
    ''' </summary>
    Dim runselecttype(50) As Int32
    Dim runselectvalueint(50) As Int32
    Dim runselectvaluefloat(50) As Single
    Dim runselectvaluestring(50) As String
    Dim tplaybuffer(1) As Byte

#End Region

    ''' <summary>
    ''' Prepares a fresh run and does not return until the program stops. Each global store is given
    ''' one slot more than the size passed in, counting from 0. For example, GintSpace 10 gives
    ''' globintvarbs indexes 0 to 11, with globalindex set to 10.
    ''' </summary>
    Public Sub startmain(ByVal curprog As EngineObj.progdef, ByVal GintSpace As Int32, ByVal GfloatSpace As Int32, ByVal GstringSpace As Int32)

        EndCommandReached = 0
        ReDim globintvarbs(GintSpace + 1)
        globalindex = GintSpace
        ReDim globfloatvarbs(GfloatSpace + 1)
        globalfloatindex = GfloatSpace
        ReDim globstringvarbs(GstringSpace + 1)
        globalstringindex = GstringSpace
        CurFunction = 0
        GASlice = 50
        ' All 50 timers get the same start stamp, so each one measures time from the start of the
        ' run.
        For ytimer As Int32 = 1 To 50
            zeustimers(ytimer) = CLng(Now.Ticks / TimeSpan.TicksPerMillisecond)
        Next
        ConsoleMode = 0
        AllButtons = 0
        runselectidx = 0

        ' Makes relative file names used by the script resolve against the application folder.
        System.IO.Directory.SetCurrentDirectory(apppath())
        For xm As Int32 = 0 To 25
            MenuItems(xm) = 0
        Next xm
        For xmi As Int32 = 1 To 25
            ZeusMenuFlags(xmi) = 0
        Next xmi

        ZeusWindowState = 1

        resetform()
        If defpath = "" Then
            defpath = apppath()
        End If

        EngineRunning = 1
        GASlice = 50
        ' The "ZeusNV" run name forces a yield after every instruction.
        If rname = "ZeusNV" Then
            GASlice = 1
        End If

        ' Blocks here until the program loop exits. runmain catches its own exceptions, so
        ' CleanResources still runs after a run-time error.
        runmain(curprog, 1)

        CleanResources()

        EngineRunning = 0

    End Sub

    ''' <summary>
    ''' No operands. Clears the drawing form's controls, images and polygons and restores its
    ''' settings; startmain runs it, and so does the new-form window statement (553).
    ''' </summary>
    Public Sub resetform()
        ZWinForm.Controls.Clear()
        ' After Controls.Clear has removed them from the form, each control array is reallocated
        ' to 11 empty slots, dropping the references to the earlier buttons, boxes, labels, images
        ' and polygons.
        ReDim ZWinForm.ZeusButtonArray(10)
        ReDim ZWinForm.ZeusButtons(10)
        ReDim ZWinForm.ZeusTextBoxArray(10)
        ReDim ZWinForm.ZeusTextBoxes(10)
        ReDim ZWinForm.ZeusLabelArray(10)
        ReDim ZWinForm.ZeusLabels(10)
        ReDim ZWinForm.ZeusImageArray(10)
        ReDim ZWinForm.ZeusImages(10)
        ReDim ZWinForm.ZeusPolyArray(10)
        ReDim ZWinForm.ZeusPolys(10)
        ZWinForm.tWordWrap = False
        ZWinForm.tMultiLine = True
        ZWinForm.tAlign = HorizontalAlignment.Left
        ZWinForm.tScroll = ScrollBars.None
        ZWinForm.UpdateAuto = 0
        ZWinForm.cls()
        ZWinForm.Reset()
        ' Queues a repaint so the cleared surface is shown.
        ZWinForm.Invalidate()
    End Sub

    ''' <summary>
    ''' Releases what a script may have left open. It runs in this order: bitmaps, serial ports 1 to
    ''' 5, a font reset, sockets 0 to SocketIndex, files 1 to 5, databases 1 to 5, and finally nulls
    ''' the file and database slots.
    ''' </summary>
    Public Sub CleanResources()

        ZWinForm.ZeusDisposeAllBitmaps()

        For x As Int32 = 1 To 5
            If SerialIO(x).PortOpen = True Then
                ' Setting PortOpen to False closes the port, and OpenMode is put back to 1 for the
                ' next run.
                SerialIO(x).PortOpen = False
                SerialIO(x).OpenMode = 1
            End If
        Next

        ' Restores the default drawing font of Courier New at 10.9 pixels.
        ZWinForm.curfont = New System.Drawing.Font("Courier New", 10.9F, FontStyle.Regular, GraphicsUnit.Pixel)

        For x As Int32 = 0 To SocketIndex
            If SocketUsed(x) = 1 Then
                ' The listener thread is stopped first, and DoEvents lets its shutdown be
                ' processed before the socket itself is closed.
                If SocketsC(x).ListenThreadStat = 1 Then
                    Console.WriteLine("close listener")
                    SocketsC(x).KillListen()
                    SocketsC(x).State = 0
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' listenSocket may be missing or already disposed. The empty Catch swallows that
                ' error so the rest of the sockets, files and databases are still closed.
                Try
                    If SocketsC(x).listenSocket.Handle.ToInt64 <> -1 Then
                        SocketsC(x).listenSocket.Close()
                        SocketsC(x).State = 0
                    End If
                Catch
                End Try

                ' A socket whose listenSocket closed above already has State 0, so it skips both
                ' branches here. Only sockets still in state 5 go through SockStop, and only those
                ' still in state 4 go through SockClose.
                If SocketsC(x).State = 5 Then
                    SocketsC(x).SockStop()
                    SocketsC(x).State = 0
                End If
                If SocketsC(x).State = 4 Then
                    SocketsC(x).SockClose()
                    SocketsC(x).State = 0
                End If
            End If
        Next

        For fl As Int32 = 1 To 5
            If FileIO(fl) IsNot Nothing Then
                ' Status 1 is a reader, 2 a text writer that is flushed before closing, and 3 a
                ' binary set whose writer, reader and stream are all closed. Each branch sets
                ' Status to 0, so at most one branch acts for each slot.
                If FileIO(fl).Status = 1 Then
                    FileIO(fl).SR.Close()
                    FileIO(fl).Status = 0
                End If
                If FileIO(fl).Status = 2 Then
                    FileIO(fl).SW.Flush()
                    FileIO(fl).SW.Close()
                    FileIO(fl).Status = 0
                End If
                If FileIO(fl).Status = 3 Then
                    FileIO(fl).BW.Flush()
                    FileIO(fl).BW.Close()
                    FileIO(fl).BR.Close()
                    FileIO(fl).ST.Close()
                    FileIO(fl).Status = 0
                End If
            End If
        Next

        For fdb As Int32 = 1 To 5
            If KRDBIO(fdb) IsNot Nothing Then

                If KRDBIO(fdb).FileOpen = 1 Then
                    KRDBIO(fdb).CloseDatabase()
                    KRDBIO(fdb).Reset()
                End If
            End If
        Next

        ' Nulls slots 0 to 5 of both arrays, so the IsNot Nothing checks skip them on the next run
        ' until a script opens them again.
        Array.Clear(FileIO, 0, 6)
        Array.Clear(KRDBIO, 0, 6)

    End Sub

    ''' <summary>
    ''' Waits about tvalue milliseconds, measured against globaltics, while pumping messages and
    ''' yielding on each pass. It returns early once StopEngine is 1. For example, tvalue 100
    ''' returns on the first pass where 101 or more milliseconds have passed, because the test is
    ''' strictly greater than.
    ''' </summary>
    Public Sub pause(ByVal tvalue As Int32)
        Dim mtime As Int32
        Dim mytime As Int32 = CInt((Now.Ticks - globaltics) / TimeSpan.TicksPerMillisecond)
        Do
            If StopEngine = 1 Then
                Exit Sub
            End If
            mtime = CInt((Now.Ticks - globaltics) / TimeSpan.TicksPerMillisecond)
            If mtime - mytime > tvalue Then
                Exit Sub
            End If
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(0)
        Loop
    End Sub

    ''' <summary>
    ''' The fetch-dispatch loop. Each handler reads its own operands through curprog, so codepos is
    ''' left at the next opcode when the handler returns. A call ends on the end, proc or
    ''' end-function opcode, on StopEngine, on an unknown opcode or on an exception.
    ''' </summary>
    Public Sub runmain(ByVal curprog As EngineObj.progdef, Optional ByVal Firstlevel As Int32 = 0)
        Dim inst As Int32
        Dim GPInstructionSlice As Int32

        ' The gosub index is reset to 0 on every call of runmain, not only the first.
        curprog.gosubidx = 0
        Try
            Do
                ' The counter starts at 0. With GASlice 50 the first yield comes just before the
                ' 51st instruction, and after that every 50 instructions, because the counter
                ' restarts at 1.
                GPInstructionSlice = GPInstructionSlice + 1
                If GPInstructionSlice > GASlice Then
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(0)
                    GPInstructionSlice = 1
                End If
                ' A recorded error whose lasterrorproc is 1 redirects execution to lasterrorgoto
                ' before the next fetch. The flag is cleared so the jump happens only once.
                If progdata.lasterrorflag = 1 Then
                    If progdata.lasterrorproc = 1 Then
                        progdata.lasterrorflag = 0
                        curprog.codepos = progdata.lasterrorgoto
                    End If
                End If
                If StopEngine = 1 Then
                    Exit Sub
                End If
                inst = curprog.getcodeinc()
                Select Case inst
                    Case returncode.RETURNEND
                        StopEngine = 1
                        EndCommandReached = 1
                        Exit Sub
                    Case returncode.RETURNASSIGN
                        runassign(curprog)
                    Case returncode.RETURNGOTO
                        ' The goto operand is an absolute position in progdata.code. For example,
                        ' with a code length of 200, a target of 201 shows the error box and stops
                        ' the engine.
                        Dim gote As Int32 = curprog.getcode()
                        If gote > progdata.code.Length Then
                            MsgBox("Run Time Error", MsgBoxStyle.OkCancel, "Zeus Error")
                            StopEngine = 1
                            Exit Sub
                        End If
                        curprog.codepos = gote
                    Case returncode.RETURNCONSOLECLS
                        ConsoleCLS(curprog)
                    Case returncode.RETURNPLAYSND
                        runplaysound(curprog)
                    Case returncode.RETURNPLAYSNDR
                        runplaysoundr(curprog)
                    Case returncode.RETURNGOSUB
                        rungosub(curprog)
                    Case returncode.RETURNRETURN
                        runreturn(curprog)
                    Case returncode.RETURNSET
                        runset(curprog)
                    Case returncode.RETURNPAUSE
                        runpause(curprog)
                    Case returncode.RETURNCONSOLE
                        runconsole(curprog)
                    Case returncode.RETURNAPPLICATION
                        runapplication(curprog)
                    Case returncode.RETURNIF
                        runif(curprog)
                    Case returncode.RETURNIWFB
                        ' This opcode has no operands and only raises the ComIWFB flag.
                        ComIWFB = 1
                    Case returncode.RETURNFIF
                        runfif(curprog)
                    Case returncode.RETURNFOR
                        runfor(curprog)
                    Case returncode.RETURNNEXT
                        runnext(curprog)
                    Case returncode.RETURNFUNC
                        runfunc(curprog)
                    Case returncode.RETURNPROC
                        ' Leaves this runmain level without calling a handler and returns control
                        ' to whoever called runmain.
                        Exit Sub
                    Case returncode.RETURNENDFUNC
                        runendfunc(curprog)
                        Exit Sub
                    Case returncode.RETURNCALLFUNC
                        runcallfunc(curprog)
                    ' A no-op that uses up only the opcode itself.
                    Case returncode.RETURNNULL
                    Case returncode.RETURNPRINT
                        runprint(curprog)
                    Case returncode.RETURNASSIGNFLOAT
                        runassignfloat(curprog)
                    Case returncode.RETURNBREAK
                        runbreak(curprog)
                    Case returncode.RETURNCURSOR
                        runcursor(curprog)
                    Case returncode.RETURNSETPRIORITY
                        runsetpriority(curprog)
                    Case returncode.RETURNONERROR
                        dorunonerror(curprog)
                    Case returncode.RETURNASSIGNSTRING
                        runassignstring(curprog)
                    Case returncode.RETURNASSIGNARRAY
                        ' The second argument separates the two forms of each array assignment: 1
                        ' for the plain opcodes and 0 for the ones ending in 0.
                        runassignarray(curprog, 1)
                    Case returncode.RETURNASSIGNFARRAY
                        runassignfarray(curprog, 1)
                    Case returncode.RETURNASSIGNSARRAY
                        runassignsarray(curprog, 1)
                    Case returncode.RETURNASSIGNARRAY0
                        runassignarray(curprog, 0)
                    Case returncode.RETURNASSIGNFARRAY0
                        runassignfarray(curprog, 0)
                    Case returncode.RETURNCLEARLOCAL
                        runclearlocal(curprog)
                    Case returncode.RETURNBRANCH
                        runbranch(curprog)
                    Case returncode.RETURNARRAYGET
                        runarrayget(curprog)
                    Case returncode.RETURNARRAYSET
                        runarrayset(curprog)
                    Case returncode.RETURNPOKE
                        runpoke(curprog)
                    Case returncode.RETURNONGOSUB
                        runongosub(curprog)
                    Case returncode.RETURNCLEARGLOBAL
                        runclearglobal(curprog)
                    Case returncode.RETURNCLEARALL
                        runclearall(curprog)
                    Case returncode.RETURNMSGBOX
                        runmsgbox(curprog)
                    Case returncode.RETURNSIF
                        runsif(curprog)
                    Case returncode.RETURNFFOR
                        runffor(curprog)
                    Case returncode.RETURNFNEXT
                        runfnext(curprog)
                    Case returncode.RETURNASSIGNSARRAY0
                        runassignsarray(curprog, 0)
                    Case returncode.RETURNSLEEP
                        runsleep(curprog)
                    Case returncode.RETURNDOEVENTS
                        System.Windows.Forms.Application.DoEvents()
                    Case returncode.RETURNSELECT
                        runselect(curprog, 0)
                    Case returncode.RETURNSELECTF
                        runselect(curprog, 1)
                    Case returncode.RETURNSELECTS
                        runselect(curprog, 2)
                    Case returncode.RETURNCASE
                        runcase(curprog)
                    Case returncode.RETURNCASEELSE
                        runcaseelse(curprog)
                    Case returncode.RETURNSETTIME
                        runsettime(curprog)
                    Case returncode.RETURNSETDATE
                        runsetdate(curprog)
                    Case returncode.RETURNKEYREG
                        runkeyreg(curprog)
                    Case returncode.RETURNKEYUNREG
                        runkeyunreg(curprog)
                    Case returncode.RETURNREVISION
                        ' Takes one string operand and stores it as the version text; the
                        ' instructions opcode below does the same for Vinstructions.
                        Vernumber = getstringvalue(curprog, 0)
                    Case returncode.RETURNBITSET
                        runbitset(curprog, 0)
                    Case returncode.RETURNINC
                        runinc(curprog)
                    Case returncode.RETURNDEC
                        rundec(curprog)
                    Case returncode.RETURNCLIPSET
                        runclipset(curprog)
                    Case returncode.RETURNWRITEBIT
                        runwritebit(curprog)
                    Case returncode.RETURNINSTRUCTIONS
                        Vinstructions = getstringvalue(curprog, 0)
                    Case returncode.RETURNCLEARTIMER
                        doruncleartimer(curprog)
                    Case returncode.RETURNFROMFLOAT
                        runfromfloat(curprog)
                    Case returncode.RETURNCOMMAND
                        doruncom(curprog, 0)
                    Case returncode.RETURNGPSCMD
                        dorungpscmd(curprog)
                    Case returncode.RETURNWINDOW
                        runwindow(curprog)
                    Case returncode.RETURNFILE
                        runfile(curprog)
                    Case returncode.RETURNFILE2
                        runfile2(curprog)
                    Case returncode.RETURNKRDB
                        runKRDB(curprog)
                    Case returncode.RETURNSOCKET
                        dorunsock(curprog, 0)

                        'Registry commands

                    Case returncode.RETURNREGSTUFF
                        runregstuff(curprog)
                    Case Else
                        ' Stops only when the user presses Cancel. In either case this runmain
                        ' level exits, so after OK the caller continues with StopEngine still 0.
                        Dim agg As Int32 = MsgBox("Unhandled Commad " & inst.ToString & " (runmain)", MsgBoxStyle.OkCancel)
                        If agg = vbCancel Then
                            StopEngine = 1
                        End If
                        Exit Sub
                End Select
            Loop
        Catch ex As Exception
            ' Any exception from a handler ends this runmain call after the message box.
            ' StopEngine is not set here.
            MsgBox("Unhandled Error: " & ex.Message, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' Pushes a new select level and stores its value in the array that matches the mode. For
    ''' example, a select nested inside another raises runselectidx from 1 to 2, and the inner level
    ''' is popped before the outer cases are tested.
    ''' </summary>
    Public Sub runselect(ByVal curprog As EngineObj.progdef, ByVal mode As Int32)
        runselectidx = runselectidx + 1
        Select Case mode
            Case 0
                runselectvalueint(runselectidx) = getvalue(curprog, 0)
                runselecttype(runselectidx) = 0
            Case 1
                runselectvaluefloat(runselectidx) = getfloatvalue(curprog, 0)
                runselecttype(runselectidx) = 1
            Case 2
                runselectvaluestring(runselectidx) = getstringvalue(curprog, 0)
                runselecttype(runselectidx) = 2
        End Select
    End Sub

    ''' <summary>
    ''' Reads a value operand of the current level's type and then a code position. On a match the
    ''' position is read and discarded, the level is popped and the case body runs next. On a miss,
    ''' codepos jumps to that position. For example, for select 3 with case 1 and case 3: case 1
    ''' misses and jumps to case 3, which keeps the level; case 3 then matches and pops it.
    ''' </summary>
    Public Sub runcase(ByVal curprog As EngineObj.progdef)
        Dim inti As Int32
        Dim floati As Single
        Dim stringi As String

        Select Case runselecttype(runselectidx)
            Case 0
                inti = getvalue(curprog, 0)
                If inti <> runselectvalueint(runselectidx) Then
                    curprog.codepos = curprog.getcodeinc
                    GoTo casemissed
                End If
            Case 1
                floati = getfloatvalue(curprog, 0)
                ' Floats are compared for exact equality, so a value that differs in its last bit
                ' counts as a miss.
                If floati <> runselectvaluefloat(runselectidx) Then
                    curprog.codepos = curprog.getcodeinc
                    GoTo casemissed
                End If
            Case 2
                stringi = getstringvalue(curprog, 0)
                If stringi <> runselectvaluestring(runselectidx) Then
                    curprog.codepos = curprog.getcodeinc
                    GoTo casemissed
                End If
        End Select
        inti = curprog.getcodeinc
        ' A select level is popped by the first matching case, by case else, or by a last case
        ' that misses.
        runselectidx = runselectidx - 1
        Exit Sub
casemissed:
        ' A miss whose target is neither another case nor case else leaves the select unmatched.
        If progdata.code(curprog.codepos) <> returncode.RETURNCASE And progdata.code(curprog.codepos) <> returncode.RETURNCASEELSE Then runselectidx = runselectidx - 1
    End Sub

    ''' <summary>
    ''' Reaching case else means no earlier case matched, so the level is popped without reading any
    ''' operand.
    ''' </summary>
    Public Sub runcaseelse(ByVal curprog As EngineObj.progdef)
        runselectidx = runselectidx - 1
    End Sub

    ''' <summary>
    ''' Clamps the delay to between 0 and 1000 ms. Sleep does not pump messages, so the window stops
    ''' responding for up to one second per call.
    ''' </summary>
    Public Sub runsleep(ByVal curprog As EngineObj.progdef)
        Dim inti As Int32 = getvalue(curprog, 0)
        If inti < 0 Then
            inti = 0
        End If
        If inti > 1000 Then
            inti = 1000
        End If
        System.Threading.Thread.Sleep(inti)
    End Sub


    ''' <summary>
    ''' Clamps the operand to between 1 and 1000 before storing it as GASlice; for example, 0
    ''' becomes 1 and 5000 becomes 1000. Under "ZeusNV" the slice stays at 1 whatever the operand.
    ''' </summary>
    Public Sub runsetpriority(ByVal curprog As EngineObj.progdef)
        Dim inti As Int32 = getvalue(curprog, 0)
        If inti < 1 Then
            inti = 1
        End If
        If inti > 1000 Then
            inti = 1000
        End If
        If rname = "ZeusNV" Then
            GASlice = 1
        Else
            GASlice = inti
        End If
    End Sub


    Public Function dorungpscmd(ByVal curprog As EngineObj.progdef)
        ' tGPSLOAD reads a string operand; any other sub-opcode uses up only the sub-opcode.
        Dim operation As Int32 = curprog.getcodeinc
        Select Case operation
            Case tGPSLOAD
                GPSDecode.GPSStream(getstringvalue(curprog, 0))
        End Select
    End Function


    Public Sub runregstuff(ByVal curprog As EngineObj.progdef)
        ' Reads a sub-opcode and dispatches on it. The 1/0 or string result of each handler is
        ' discarded here.
        Dim operation As Int32 = curprog.getcodeinc
        Select Case operation
            Case tREGCREATEKEY
                runregcreate(curprog)
            Case tREGDELETEKEY
                runregdelete(curprog)
            Case tREGSETVALUE
                runregsetvalue(curprog)
            Case tREGGETVALUE
                runreggetvalue(curprog)
            Case tREGDELETEVALUE
                runregdeletevalue(curprog)
        End Select

    End Sub


    ''' <summary>
    ''' Operands are a hive number and a key path: 0 is ClassesRoot, 1 CurrentUser, 2 LocalMachine
    ''' and 3 Users. Both operands are read before the hive is checked, so codepos advances the same
    ''' way even for an invalid hive, which returns 0. CreateSubKey also opens a key that already
    ''' exists, and any exception, such as denied access, returns 0.
    ''' </summary>
    Public Function runregcreate(ByVal curprog As EngineObj.progdef) As Int32
        Dim realkey As Int32 = getvalue(curprog, 0)
        Dim keyname As String = getstringvalue(curprog, 0)
        Select Case realkey
            Case 0
                Dim oKey As RegistryKey = Registry.ClassesRoot
                Try
                    oKey = oKey.CreateSubKey(keyname)
                Catch
                    runregcreate = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 1
                Dim oKey As RegistryKey
                oKey = Registry.CurrentUser
                Try
                    oKey = oKey.CreateSubKey(keyname)
                Catch
                    runregcreate = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 2
                Dim oKey As RegistryKey
                oKey = Registry.LocalMachine
                Try
                    oKey = oKey.CreateSubKey(keyname)
                Catch
                    runregcreate = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 3
                Dim oKey As RegistryKey
                oKey = Registry.Users
                Try
                    oKey = oKey.CreateSubKey(keyname)
                Catch
                    runregcreate = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case Else
                Return 0
        End Select
    End Function


    ''' <summary>
    ''' Uses the same hive numbering and operands as runregcreate. DeleteSubKey throws when the key
    ''' is missing or still has subkeys, and either case returns 0 instead of ending the run.
    ''' </summary>
    Public Function runregdelete(ByVal curprog As EngineObj.progdef) As Int32
        Dim realkey As Int32 = getvalue(curprog, 0)
        Dim keyname As String = getstringvalue(curprog, 0)
        Select Case realkey
            Case 0
                Dim oKey As RegistryKey = Registry.ClassesRoot
                Try
                    oKey.DeleteSubKey(keyname)
                Catch
                    runregdelete = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 1
                Dim oKey As RegistryKey
                oKey = Registry.CurrentUser
                Try
                    oKey.DeleteSubKey(keyname)
                Catch
                    runregdelete = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 2
                Dim oKey As RegistryKey
                oKey = Registry.LocalMachine
                Try
                    oKey.DeleteSubKey(keyname)
                Catch
                    runregdelete = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 3
                Dim oKey As RegistryKey
                oKey = Registry.Users
                Try
                    oKey.DeleteSubKey(keyname)
                Catch
                    runregdelete = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case Else
                Return 0
        End Select
    End Function


    ''' <summary>
    ''' Operands are a hive, a key path and a value name. A missing key makes OpenSubKey return
    ''' Nothing, so GetValue throws and "" is returned. A missing value returns Nothing. A DWORD is
    ''' converted to its text, and a binary value fails the cast and returns "".
    ''' </summary>
    Public Function runreggetvalue(ByVal curprog As EngineObj.progdef) As String
        Dim rov As String
        Dim realkey As Int32 = getvalue(curprog, 0)
        Dim keyname As String = getstringvalue(curprog, 0)
        Dim valuename As String = getstringvalue(curprog, 0)
        Select Case realkey
            Case 0
                Dim oKey As RegistryKey = Registry.ClassesRoot
                Try
                    oKey = oKey.OpenSubKey(keyname)
                Catch
                    runreggetvalue = ""
                    Exit Function
                End Try
                Try
                    rov = CType(oKey.GetValue(valuename), String)
                Catch
                    If oKey IsNot Nothing Then
                        oKey.Close()
                    End If
                    runreggetvalue = ""
                    Exit Function
                End Try
                oKey.Close()
                Return rov
            Case 1
                Dim oKey As RegistryKey
                oKey = Registry.CurrentUser
                Try
                    oKey = oKey.OpenSubKey(keyname)
                Catch
                    runreggetvalue = ""
                    Exit Function
                End Try
                Try
                    rov = CType(oKey.GetValue(valuename), String)
                Catch
                    If oKey IsNot Nothing Then
                        oKey.Close()
                    End If
                    runreggetvalue = ""
                    Exit Function
                End Try
                oKey.Close()
                Return rov
            Case 2
                Dim oKey As RegistryKey
                oKey = Registry.LocalMachine
                Try
                    oKey = oKey.OpenSubKey(keyname)
                Catch
                    runreggetvalue = ""
                    Exit Function
                End Try
                Try
                    rov = CType(oKey.GetValue(valuename), String)
                Catch
                    If oKey IsNot Nothing Then
                        oKey.Close()
                    End If
                    runreggetvalue = ""
                    Exit Function
                End Try
                oKey.Close()
                Return rov
            Case 3
                Dim oKey As RegistryKey
                oKey = Registry.Users
                Try
                    oKey = oKey.OpenSubKey(keyname)
                Catch
                    runreggetvalue = ""
                    Exit Function
                End Try
                Try
                    rov = CType(oKey.GetValue(valuename), String)
                Catch
                    If oKey IsNot Nothing Then
                        oKey.Close()
                    End If
                    runreggetvalue = ""
                    Exit Function
                End Try
                oKey.Close()
                Return rov
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Operands are a hive, a key path, a value name and the text to store. The key is opened for
    ''' writing and the value is stored as a string. A missing key leaves oKey Nothing, so SetValue
    ''' throws and 0 is returned; success returns 1.
    ''' </summary>
    Public Function runregsetvalue(ByVal curprog As EngineObj.progdef) As Int32
        Dim realkey As Int32 = getvalue(curprog, 0)
        Dim keyname As String = getstringvalue(curprog, 0)
        Dim valuename As String = getstringvalue(curprog, 0)
        Dim valuevalue As String = getstringvalue(curprog, 0)
        Select Case realkey
            Case 0
                Dim oKey As RegistryKey = Registry.ClassesRoot
                Try
                    oKey = oKey.OpenSubKey(keyname, True)
                Catch
                    runregsetvalue = 0
                    Exit Function
                End Try
                Try
                    oKey.SetValue(valuename, valuevalue)
                Catch
                    If oKey IsNot Nothing Then oKey.Close()
                    runregsetvalue = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 1
                Dim oKey As RegistryKey
                oKey = Registry.CurrentUser
                Try
                    oKey = oKey.OpenSubKey(keyname, True)
                Catch
                    runregsetvalue = 0
                    Exit Function
                End Try
                Try
                    oKey.SetValue(valuename, valuevalue)
                Catch
                    If oKey IsNot Nothing Then oKey.Close()
                    runregsetvalue = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 2
                Dim oKey As RegistryKey
                oKey = Registry.LocalMachine
                Try
                    oKey = oKey.OpenSubKey(keyname, True)
                Catch
                    runregsetvalue = 0
                    Exit Function
                End Try
                Try
                    oKey.SetValue(valuename, valuevalue)
                Catch
                    If oKey IsNot Nothing Then oKey.Close()
                    runregsetvalue = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case 3
                Dim oKey As RegistryKey
                oKey = Registry.Users
                Try
                    oKey = oKey.OpenSubKey(keyname, True)
                Catch
                    runregsetvalue = 0
                    Exit Function
                End Try
                Try
                    oKey.SetValue(valuename, valuevalue)
                Catch
                    If oKey IsNot Nothing Then oKey.Close()
                    runregsetvalue = 0
                    Exit Function
                End Try
                oKey.Close()
                Return 1
            Case Else
                Return 0
        End Select
    End Function

End Module
