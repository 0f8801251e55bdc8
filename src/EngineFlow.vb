' Runs the flow-control instructions of a bytecode interpreter: calls to user functions that
' return a float or a string, chained IF comparisons on integer, float and string operands,
' integer and float FOR/NEXT loops, and keyboard queries. Each routine reads its operands from the
' program's code stream with getcodeinc and the get*value evaluators, so the order of reads must
' match the order the words were laid out. Jumps are made by assigning codepos. A function call
' builds a fresh progdef for the callee and sets the shared CurFunction to the callee's address
' around each store and around runmain, restoring it afterwards. NEXT reuses its FOR's operand
' words by jumping back into them.
Partial Module Engine

    ''' <summary>
    ''' Calls a user function and returns its float result. The code stream holds the function's
    ''' code address, a resume position, then a run of type tags, each followed by an argument
    ''' expression; the first word that is not a variable tag ends the list. For example, the tags
    ''' int, float and then a terminator fill int slot 0 and float slot 0, giving Passedints 1 and
    ''' Passedfloats 1.
    ''' </summary>
    Public Function runcallfloatfunc(ByVal curprog As progdef) As Single
        Dim cfprog As progdef = New progdef
        Dim nextint As Integer
        Dim nextfloat As Single
        Dim nextstring As String
        Dim oldfunc As Integer
        Dim intinc, floatinc, stringinc, parminc, pcode, returncodepos As Integer
        Dim intsize, floatsize, stringsize As Integer

        intinc = 0
        stringinc = 0
        floatinc = 0
        ' The header at the function's address stores its int, float and string variable counts in
        ' the next three words. The slot arrays are only grown here, never shrunk.
        pcode = curprog.getcodeinc
        intsize = progdata.code(pcode + 1)
        If intsize > cfprog.intvarbsindex Then cfprog.setintsize(intsize)
        floatsize = progdata.code(pcode + 2)
        If floatsize > cfprog.floatvarbsindex Then cfprog.setfloatsize(floatsize)
        stringsize = progdata.code(pcode + 3)
        If stringsize > cfprog.stringvarbsindex Then cfprog.setstringsize(stringsize)
        ' The resume position is read before the arguments. The terminator word consumed in Case
        ' Else therefore does no harm, because codepos is reset to this value at the end.
        returncodepos = curprog.getcodeinc
        cfprog.codepos = pcode
        While True
            parminc = curprog.getcodeinc
            Select Case parminc
                Case tINTVARB
                    ' The argument is evaluated under the caller's CurFunction; only the store
                    ' into the callee's slot runs with CurFunction set to pcode.
                    nextint = getvalue(curprog, 0)
                    oldfunc = CurFunction
                    CurFunction = pcode
                    cfprog.setintvarbvalue(intinc, nextint)
                    CurFunction = oldfunc
                    intinc = intinc + 1
                Case tFLOATVARB
                    nextfloat = getfloatvalue(curprog, 0)
                    oldfunc = CurFunction
                    CurFunction = pcode
                    cfprog.setfloatvarbvalue(floatinc, nextfloat)
                    CurFunction = oldfunc
                    floatinc = floatinc + 1
                Case tSTRINGVARB
                    nextstring = getstringvalue(curprog, 0)
                    oldfunc = CurFunction
                    CurFunction = pcode
                    cfprog.setstringvarbvalue(stringinc, nextstring)
                    CurFunction = oldfunc
                    stringinc = stringinc + 1
                Case Else
                    Exit While
            End Select
        End While
        ' Records how many arguments of each type were actually passed.
        cfprog.Passedfloats = floatinc
        cfprog.Passedints = intinc
        cfprog.Passedstrings = stringinc
        oldfunc = CurFunction
        CurFunction = pcode
        ' After runmain returns, cfprog.codepos is wherever the body stopped, and the return value
        ' is evaluated from the code found at that point.
        runmain(cfprog, 0)
        CurFunction = oldfunc

        runcallfloatfunc = getfloatvalue(cfprog, 0)
        curprog.codepos = returncodepos
    End Function

    ''' <summary>
    ''' Same call sequence and layout as runcallfloatfunc; only the final evaluation differs,
    ''' reading a string from the callee's stream.
    ''' </summary>
    Public Function runcallstringfunc(ByVal curprog As progdef) As String
        Dim cfprog As progdef = New progdef
        Dim nextint As Integer
        Dim nextfloat As Single
        Dim nextstring As String
        Dim oldfunc As Integer
        Dim intinc, floatinc, stringinc, parminc, pcode, returncodepos As Integer
        Dim intsize, floatsize, stringsize As Integer

        intinc = 0
        stringinc = 0
        floatinc = 0
        pcode = curprog.getcodeinc
        intsize = progdata.code(pcode + 1)
        If intsize > cfprog.intvarbsindex Then cfprog.setintsize(intsize)
        floatsize = progdata.code(pcode + 2)
        If floatsize > cfprog.floatvarbsindex Then cfprog.setfloatsize(floatsize)
        stringsize = progdata.code(pcode + 3)
        If stringsize > cfprog.stringvarbsindex Then cfprog.setstringsize(stringsize)
        returncodepos = curprog.getcodeinc
        cfprog.codepos = pcode
        While True
            parminc = curprog.getcodeinc
            Select Case parminc
                Case tINTVARB
                    nextint = getvalue(curprog, 0)
                    oldfunc = CurFunction
                    CurFunction = pcode
                    cfprog.setintvarbvalue(intinc, nextint)
                    CurFunction = oldfunc
                    intinc = intinc + 1
                Case tFLOATVARB
                    nextfloat = getfloatvalue(curprog, 0)
                    oldfunc = CurFunction
                    CurFunction = pcode
                    cfprog.setfloatvarbvalue(floatinc, nextfloat)
                    CurFunction = oldfunc
                    floatinc = floatinc + 1
                Case tSTRINGVARB
                    nextstring = getstringvalue(curprog, 0)
                    oldfunc = CurFunction
                    CurFunction = pcode
                    cfprog.setstringvarbvalue(stringinc, nextstring)
                    CurFunction = oldfunc
                    stringinc = stringinc + 1
                Case Else
                    Exit While
            End Select
        End While
        cfprog.Passedfloats = floatinc
        cfprog.Passedints = intinc
        cfprog.Passedstrings = stringinc
        oldfunc = CurFunction
        CurFunction = pcode
        runmain(cfprog, 0)
        CurFunction = oldfunc

        runcallstringfunc = getstringvalue(cfprog, 0)
        curprog.codepos = returncodepos
    End Function

    ''' <summary>
    ''' Evaluates a chain of string comparisons. Two addresses, newpos and pos, come first; then
    ''' each condition is operand, operator, operand and a link word. A met condition with link 0
    ''' falls through past the chain, with link 1 jumps to newpos and skips the rest, and with any
    ''' other link goes on to the next condition. An unmet condition with link 1 goes on; any other
    ''' link jumps to pos. Link 1 thus acts as OR and other nonzero links as AND.
    ''' </summary>
    Public Sub runsif(ByVal curprog As progdef)
        Dim operand1, operand2 As String
        Dim myopr, newpos, pos As Integer
        Dim linktype As Integer

        newpos = curprog.getcodeinc
        pos = curprog.getcodeinc
        While True
            operand1 = getstringvalue(curprog, 0)
            myopr = curprog.getcodeinc
            operand2 = getstringvalue(curprog, 0)
            linktype = curprog.getcodeinc
            ' An operator code that matches no case leaves the condition treated as met.
            Select Case myopr
                Case tEQU
                    If operand1 <> operand2 Then GoTo notmet
                Case tLT
                    If operand1 >= operand2 Then GoTo notmet
                Case tGT
                    If operand1 <= operand2 Then GoTo notmet
                Case tNE
                    If operand1 = operand2 Then GoTo notmet
                Case tLTE
                    If operand1 > operand2 Then GoTo notmet
                Case tGTE
                    If operand1 < operand2 Then GoTo notmet
            End Select
            If linktype = 0 Then Exit Sub
            If linktype <> 1 Then Continue While
            curprog.codepos = newpos
            Exit Sub
notmet:
            ' With link 0 this is the last condition, so failure jumps to pos straight away. Other
            ' non-1 links leave the loop and reach the same jump below.
            If linktype = 0 Then curprog.codepos = pos : Exit Sub
            If linktype <> 1 Then Exit While
        End While
        curprog.codepos = pos
    End Sub

    ''' <summary>
    ''' Float form of runsif, with the same layout and link rules.
    ''' </summary>
    Public Sub runfif(ByVal curprog As progdef)
        Dim operand1, operand2 As Single
        Dim myopr, newpos, pos As Integer
        Dim linktype As Integer

        newpos = curprog.getcodeinc
        pos = curprog.getcodeinc
        While True
            operand1 = getfloatvalue(curprog, 0)
            myopr = curprog.getcodeinc
            operand2 = getfloatvalue(curprog, 0)
            linktype = curprog.getcodeinc
            Select Case myopr
                Case tEQU
                    If operand1 <> operand2 Then GoTo notmet
                Case tLT
                    ' Written as Not(...) so that a NaN operand fails LT, GT, LTE and GTE. With
                    ' NaN, EQU also fails while NE is met.
                    If Not (operand1 < operand2) Then GoTo notmet
                Case tGT
                    If Not (operand1 > operand2) Then GoTo notmet
                Case tNE
                    If operand1 = operand2 Then GoTo notmet
                Case tLTE
                    If Not (operand1 <= operand2) Then GoTo notmet
                Case tGTE
                    If Not (operand1 >= operand2) Then GoTo notmet
            End Select
            If linktype = 0 Then Exit Sub
            If linktype <> 1 Then Continue While
            curprog.codepos = newpos
            Exit Sub
notmet:
            If linktype = 0 Then curprog.codepos = pos : Exit Sub
            If linktype <> 1 Then Exit While
        End While
        curprog.codepos = pos
    End Sub

    ''' <summary>
    ''' Integer form of runsif, with the same layout and link rules.
    ''' </summary>
    Public Sub runif(ByVal curprog As progdef)
        Dim operand1, operand2 As Integer
        Dim myopr, newpos, pos As Integer
        Dim linktype As Integer

        newpos = curprog.getcodeinc
        pos = curprog.getcodeinc
        While True
            operand1 = getvalue(curprog, 0)
            myopr = curprog.getcodeinc
            operand2 = getvalue(curprog, 0)
            linktype = curprog.getcodeinc
            Select Case myopr
                Case tEQU
                    If operand1 <> operand2 Then GoTo notmet
                Case tLT
                    If operand1 >= operand2 Then GoTo notmet
                Case tGT
                    If operand1 <= operand2 Then GoTo notmet
                Case tNE
                    If operand1 = operand2 Then GoTo notmet
                Case tLTE
                    If operand1 > operand2 Then GoTo notmet
                Case tGTE
                    If operand1 < operand2 Then GoTo notmet
            End Select
            If linktype = 0 Then Exit Sub
            If linktype <> 1 Then Continue While
            curprog.codepos = newpos
            Exit Sub
notmet:
            If linktype = 0 Then curprog.codepos = pos : Exit Sub
            If linktype <> 1 Then Exit While
        End While
        curprog.codepos = pos
    End Sub

    ''' <summary>
    ''' Float FOR: evaluates the start value, reads the loop variable's slot index and stores the
    ''' start. It then runs the loop test in entry mode (mode 1), which does not apply the step.
    ''' </summary>
    Public Sub runffor(ByVal curprog As progdef)
        Dim operand As Single
        Dim varbpos As Integer

        operand = getfloatvalue(curprog, 0)
        varbpos = curprog.getcodeinc
        curprog.setfloatvarbvalue(varbpos, operand)
        procrunffor(curprog, varbpos, 1)
    End Sub

    Public Sub runfnext(ByVal curprog As progdef)
        Dim varbpos As Integer

        ' NEXT holds the code position of its FOR's variable-index word. Jumping there and
        ' rereading it makes procrunffor reread the direction, limit and step words, so limit and
        ' step are re-evaluated on every pass.
        varbpos = curprog.getcodeinc
        curprog.codepos = varbpos
        varbpos = curprog.getcodeinc
        procrunffor(curprog, varbpos, 0)
    End Sub

    ''' <summary>
    ''' After the variable index the layout is: a direction word (1 counts down, any other value
    ''' counts up), the limit, the step, and an exit address. Past the limit, control jumps to the
    ''' exit address; otherwise the value is stored and execution continues after the exit word,
    ''' into the body.
    ''' </summary>
    Public Sub procrunffor(ByVal curprog As progdef, ByVal varbindex As Integer, ByVal mode As Integer)
        Dim operand1, operand2, newvalue As Single
        Dim myopr, newpos As Integer

        myopr = curprog.getcodeinc
        operand1 = getfloatvalue(curprog, 0)
        operand2 = getfloatvalue(curprog, 0)
        newvalue = curprog.getfloatvarbvalue(varbindex)
        ' Example counting up from 1 to 3 with step 1. Entry keeps 1, and each NEXT stores 2 and
        ' then 3. The following NEXT computes 4, which is greater than 3, so it jumps to the exit
        ' and the variable stays at 3.
        If myopr = 1 Then
            If mode <> 1 Then
                newvalue -= operand2
                ' The exit address word has not been read yet, so it is fetched at getnext before
                ' the jump.
                If newvalue < operand1 Then GoTo getnext
            End If
            newpos = curprog.getcodeinc
            ' In entry mode, a start value already past the limit skips the body entirely.
            If newvalue < operand1 Then curprog.codepos = newpos : Exit Sub
        Else
            If mode <> 1 Then
                newvalue += operand2
                If newvalue > operand1 Then GoTo getnext
            End If
            newpos = curprog.getcodeinc
            If newvalue > operand1 Then curprog.codepos = newpos : Exit Sub
        End If
        ' In entry mode this writes back the start value unchanged.
        curprog.setfloatvarbvalue(varbindex, newvalue)
        Exit Sub
getnext:
        newpos = curprog.getcodeinc
        curprog.codepos = newpos
    End Sub

    ''' <summary>
    ''' Integer FOR, with the same layout and entry behaviour as runffor.
    ''' </summary>
    Public Sub runfor(ByVal curprog As progdef)
        Dim operand, varbpos As Integer

        operand = getvalue(curprog, 0)
        varbpos = curprog.getcodeinc
        curprog.setintvarbvalue(varbpos, operand)
        procrunfor(curprog, varbpos, 1)
    End Sub

    ''' <summary>
    ''' Integer NEXT: like runfnext, it jumps back into its FOR's operand words so the limit and
    ''' step are re-evaluated.
    ''' </summary>
    Public Sub runnext(ByVal curprog As progdef)
        Dim varbpos As Integer

        varbpos = curprog.getcodeinc
        curprog.codepos = varbpos
        varbpos = curprog.getcodeinc
        procrunfor(curprog, varbpos, 0)
    End Sub

    ''' <summary>
    ''' Integer form of procrunffor. newpos first holds the direction word (1 counts down) and is
    ''' then reused for the exit address.
    ''' </summary>
    Public Sub procrunfor(ByVal curprog As progdef, ByVal varbindex As Integer, ByVal mode As Integer)
        Dim operand1, operand2, newvalue, newpos As Integer

        newpos = curprog.getcodeinc
        operand1 = getvalue(curprog, 0)
        operand2 = getvalue(curprog, 0)
        newvalue = curprog.getintvarbvalue(varbindex)
        If newpos = 1 Then
            If mode <> 1 Then
                newvalue -= operand2
                If newvalue < operand1 Then GoTo getnext
            End If
            newpos = curprog.getcodeinc
            If newvalue < operand1 Then curprog.codepos = newpos : Exit Sub
        Else
            If mode <> 1 Then
                newvalue += operand2
                If newvalue > operand1 Then GoTo getnext
            End If
            newpos = curprog.getcodeinc
            If newvalue > operand1 Then curprog.codepos = newpos : Exit Sub
        End If
        curprog.setintvarbvalue(varbindex, newvalue)
        Exit Sub
getnext:
        newpos = curprog.getcodeinc
        curprog.codepos = newpos
    End Sub

    ''' <summary>
    ''' Returns the raw state byte of a virtual key. Masking with 255 keeps the index within the 256
    ''' entries that GetKeyboardState fills, so 321 (256 + 65) reads key 65.
    ''' </summary>
    Public Function runkeystate(ByVal tkey As Integer) As Integer
        GetKeyboardState(kbstate)
        tkey = tkey And 255
        runkeystate = kbstate(tkey)
    End Function

    Public Function runkeydown(ByVal tkey As Integer) As Integer
        GetKeyboardState(kbstate)
        tkey = tkey And 255
        ' GetKeyboardState sets the high bit (128) of a key's byte while the key is down and the
        ' low bit for toggle state. Testing > 1 returns 1 for a pressed key and ignores a byte
        ' that holds only the toggle bit.
        If kbstate(tkey) > 1 Then Return 1
        Return 0
    End Function
End Module
