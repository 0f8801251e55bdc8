Partial Module Engine

    ''' <summary>
    ''' Serial statement (mode 0: reads the sub-op) or open function (mode 1: sub-op 500 already
    ''' read). 500 open and 508 settings read their own operands through proccomopen and
    ''' proccomsettings (v port first); 520 break reads v port, v ms. Any other sub-op steps back
    ''' one word and runs through runcomI. Returns open's 1 or 0, or runcomI's result.
    ''' </summary>
    Public Function doruncom(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Integer
        Dim tcodeinc As Integer = tCOMOPEN
        Dim comport As Integer
        Dim tms As Integer

        If mode = 0 Then tcodeinc = curprog.getcodeinc

        Select Case tcodeinc

            Case tCOMOPEN
                Return proccomopen(curprog, mode)

            Case tCOMSETTINGS
                proccomsettings(curprog)

            Case tCOMBREAK
                comport = getvalue(curprog, 0)
                tms = getvalue(curprog, 0)
                If (comport < 1) Then comport = 1
                If (comport > 5) Then comport = 5
                SerialIO(comport).SendBreak(tms)

            Case Else
                curprog.codepos -= 1
                Return runcomI(curprog)

        End Select

        Return 0

    End Function

    ''' <summary>
    ''' 509: v port (clamped to 1..5), v state: sets DTREnable (non-zero is on). Returns 1.
    ''' </summary>
    Public Function runcomdtr(ByVal curprog As EngineObj.progdef) As Integer
        Dim comport As Integer = getvalue(curprog, 0)
        Dim tstate As Integer = getvalue(curprog, 0)
        If (comport < 1) Then comport = 1
        If (comport > 5) Then comport = 5
        SerialIO(comport).DTREnable = (tstate <> 0)
        Return 1
    End Function

    ''' <summary>
    ''' 510: v port (clamped to 1..5), v state: sets RTSEnable (non-zero is on). Returns 1.
    ''' </summary>
    Public Function runcomrts(ByVal curprog As EngineObj.progdef) As Integer
        Dim comport As Integer = getvalue(curprog, 0)
        Dim tstate As Integer = getvalue(curprog, 0)
        If (comport < 1) Then comport = 1
        If (comport > 5) Then comport = 5
        SerialIO(comport).RTSEnable = (tstate <> 0)
        Return 1
    End Function

    ''' <summary>
    ''' 512: v port (clamped to 1..5): Purge. Returns 1.
    ''' </summary>
    Public Function runcompurge(ByVal curprog As EngineObj.progdef) As Integer
        Dim comport As Integer = getvalue(curprog, 0)
        If (comport < 1) Then comport = 1
        If (comport > 5) Then comport = 5
        SerialIO(comport).Purge()
        Return 1
    End Function

    ''' <summary>
    ''' 515: v port (clamped to 1..5), v flag: the read thread's OpenMode (1 reads, any other value
    ''' suspends reading). Returns 1.
    ''' </summary>
    Public Function runcomsuspend(ByVal curprog As EngineObj.progdef) As Integer
        Dim comport As Integer = getvalue(curprog, 0)
        Dim tflag As Integer = getvalue(curprog, 0)
        If (comport < 1) Then comport = 1
        If (comport > 5) Then comport = 5
        SerialIO(comport).OpenMode = tflag
        Return 1
    End Function

    ''' <summary>
    ''' 517: v port (clamped to 1..5), v count (bytes, 1..3), v timeout (ms): waitforbyte, or
    ''' -1 on timeout. A break captured by the form (ComIWFB) is consumed and gives 0, as in 513.
    ''' </summary>
    Public Function runcomgetpacket(ByVal curprog As EngineObj.progdef) As Integer
        Dim comport As Integer = getvalue(curprog, 0)
        Dim tcount As Integer = getvalue(curprog, 0)
        Dim ttimeout As Integer = getvalue(curprog, 0)
        If (comport < 1) Then comport = 1
        If (comport > 5) Then comport = 5

        If (ComIWFB = 1) Then 'the form has captured the break
            ComIWFB = 0
            Return Nothing 'do not change the return values
        End If

        Return SerialIO(comport).waitforbyte(ttimeout, tcount)
    End Function

    ''' <summary>
    ''' 501: v port (clamped to 1..5): PortOpen = False, OpenMode = 1. Returns 1.
    ''' </summary>
    Public Function runcomclose(ByVal curprog As EngineObj.progdef) As Integer
        Dim comport As Integer = getvalue(curprog, 0)
        If (comport < 1) Then comport = 1
        If (comport > 5) Then comport = 5
        SerialIO(comport).PortOpen = False
        SerialIO(comport).OpenMode = 1
        Return 1
    End Function

    ''' <summary>
    ''' 511: v port (clamped to 1..5), s text: Output. Returns 1.
    ''' </summary>
    Public Function runcomoutput(ByVal curprog As EngineObj.progdef) As Integer
        Dim comport As Integer = getvalue(curprog, 0)
        Dim tstr As String = getstringvalue(curprog, 0)
        If (comport < 1) Then comport = 1
        If (comport > 5) Then comport = 5
        SerialIO(comport).Output(tstr)
        Return 1
    End Function

End Module
