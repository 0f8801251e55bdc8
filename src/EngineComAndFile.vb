' Carries out the serial-port and file opcodes of an interpreted program, where each handler reads
' its opcode from curprog.getcodeinc and then reads its arguments from curprog in a fixed order.
' runcomI and runcomS decode the same serial opcode table; the first returns numbers and the
' second returns the same results as strings. proccomsettings and proccomopen read option codes in
' a loop until tcomendargs, collecting or applying each option on the way. runfile handles text
' and binary reads, file dialogs, file and folder queries, and embedded resources. The shared slot
' arrays SerialIO (slots 1 to 5) and FileIO, and the break flag ComIWFB, hold the state these
' routines share with the rest of the module.
Imports System.IO
Imports System.Reflection

Partial Module Engine

#Region "Serial"
#End Region

#Region "Diag"
#End Region


    ''' <summary>
    ''' Integer form of the serial opcode dispatcher. Every branch returns at once, so the value of
    ''' the selected case is the function's result, and any exception raised while reading arguments
    ''' or touching a port becomes 0.
    ''' </summary>
    Public Function runcomI(ByVal curprog As progdef) As Integer         ''''''''''''''Integer functions
        Dim comport As Integer
        Dim tcodeinc As Integer

        ' The Try wraps argument reading too, so a failing getvalue or getstringvalue call also
        ' yields 0 rather than passing the error up to the caller.
        Try
            ' The opcode comes straight from the code stream, so the Case values below must match
            ' the codes the program emits for serial operations.
            tcodeinc = curprog.getcodeinc

            Select Case tcodeinc

                ' These first seven opcodes hand curprog to helper functions, which read any
                ' arguments they need; runcomS calls the same helpers, so both dispatchers stay in
                ' step for these codes.
                Case tCOMDTR            'UIC_IO_GETCOM_DTR
                    Return runcomdtr(curprog)

                Case tCOMRTS            'UIC_IO_GETCOM_RTS
                    Return runcomrts(curprog)

                Case tCOMPURGE            'UIC_IO_GETCOM_PURGE
                    Return runcompurge(curprog)

                Case tCOMBGSUSPEND            'UIC_IO_GETCOM_SUSPEND
                    Return runcomsuspend(curprog)

                Case tCOMGETPACKET            'UIC_IO_GETCOM_GETPACKET
                    Return runcomgetpacket(curprog)

                Case tCOMCLOSE            'UIC_IO_GETCOM_CLOSE_CMD
                    Return runcomclose(curprog)

                Case tCOMOUTPUT            'UIC_IO_GETCOM_OUTPUT
                    Return runcomoutput(curprog)

                Case tCOMBUFF            'UIC_IO_GETCOM_INBUFFER
                    ' Port slot clamping, repeated in every branch: a value below 1 becomes 1 and
                    ' a value above 5 becomes 5, so 0 selects slot 1 and 9 selects slot 5. An
                    ' out-of-range port number therefore reaches a real slot and never causes an
                    ' index error.
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).InBufferCount

                Case tCOMINPUT            'UIC_IO_GETCOM_STATUS
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    ' Val parses the leading numeric part of the input string, so "12abc" gives 12
                    ' and "" gives 0. CInt then rounds to the nearest even integer, so "2.5" gives
                    ' 2. A value beyond the Integer range throws and the Catch returns 0.
                    Return CInt(Val(SerialIO(comport).InputString))

                Case tCOMOPEN
                    ''''''''''runcomopen
                    Return doruncom(curprog, 1)

                Case tCOMERRORS            'UIC_IO_GETCOM_GETERRORS
                    ''''''''''''''''getcomerros
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    ' The port clamp here works the same way as in the branches above; only the
                    ' member read from the slot differs.
                    Return SerialIO(comport).Comerrors()

                Case tCOMCTS            'UIC_IO_GETCOM_CTS
                    ''''''''''''''getcomcts
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).CTS

                Case tCOMDSR            'UIC_IO_GETCOM_DSR
                    '''''''''''''''''getcomdsr
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).DSR

                Case tCOMSTATUS            'UIC_IO_GETCOM_SERIALSTATUS
                    ''''''''''''''getcomstatus
                    comport = getvalue(curprog, 0)

                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).Comstatus

                Case tCOMWAITFORBYTE            'UIC_IO_GETCOM_WAITBYTE
                    ''''''''''''Waitbyte with fall through break check
                    Dim wTmpa As Integer
                    Dim wTmpb As Integer

                    ' Two values are read in order: the port (clamped), then the byte value to
                    ' wait for.
                    wTmpa = getvalue(curprog, 0)            'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If

                    ' The second value is read before the break check below, so the same arguments
                    ' are consumed whether or not the wait is skipped.
                    wTmpb = getvalue(curprog, 0)        'byte

                    'If running in the background look to see if the form has captured the break and return that it has
                    '''''handles the wait fall into a nothing situation where the app breaks and no one ever consumes the break down the chain
                    If (ComIWFB = 1) Then 'the form has captured the break
                        ' Clearing the flag means one captured break skips exactly one pending
                        ' wait. In an Integer function Return Nothing yields 0.
                        ComIWFB = 0
                        Return Nothing 'do not change the return values
                    End If

                    Return SerialIO(wTmpa).waitbyte(wTmpb)

                Case tCOMWAITFORWORD            'UIC_IO_GETCOM_WAITWORD
                    ''''''''''waitword with fall through break check
                    Dim wTmpa As Integer
                    Dim wTmpb As Integer

                    ' Same layout as the byte wait: the port is read and clamped first, then the
                    ' word value.
                    wTmpa = getvalue(curprog, 0)        'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If

                    wTmpb = getvalue(curprog, 0)        'byte

                    'If running in the background look to see if the form has captured the break and return that it has
                    '''''handles the wait fall into a nothing situation where the app breaks and no one ever consumes the break down the chain
                    If (ComIWFB = 1) Then 'the form has captured the break
                        ComIWFB = 0
                        Return Nothing 'do not change the return values
                    End If

                    ' This point is reached only when no break is pending, so the wait runs on the
                    ' clamped slot.
                    Return SerialIO(wTmpa).waitword(wTmpb)

                Case tCOMGETBYTE            'UIC_IO_GETCOM_GETBYTE
                    'Timeout
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If


                    Return SerialIO(comport).getbyte()

                Case tCOMSENDWAITBYTE            'UIC_IO_COM_SENDWAITBYTE
                    'Int, Timeout
                    '''''handles the wait fall into a nothing situation where the app breaks and no one ever consumes the break down the chain
                    Dim wTmpa As Integer
                    Dim wTmpb As String
                    Dim wTmpc As Integer

                    ' Three values are read in order: the port (clamped), the string to send, then
                    ' the timeout. All three are read before the break check.
                    wTmpa = getvalue(curprog, 0)            'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If


                    wTmpb = getstringvalue(curprog, 0)  'string
                    wTmpc = getvalue(curprog, 0)            'Timeout

                    ' A pending break skips both the send and the wait and is cleared, so nothing
                    ' is transmitted for this call.
                    If (ComIWFB = 1) Then 'the form has captured the break
                        ComIWFB = 0
                        Return Nothing 'do not change the return values
                    End If

                    Return SerialIO(wTmpa).sendwaitbyte(wTmpb, wTmpc)

                Case tCOMSENDWAITWORD            'UIC_IO_COM_SENDWAITWORD
                    'Int, Timeout
                    '''''handles the wait fall into a nothing situation where the app breaks and no one ever consumes the break down the chain
                    Dim wTmpa As Integer
                    Dim wTmpb As String
                    Dim wTmpc As Integer

                    ' Same argument order and break handling as the send-and-wait-byte case,
                    ' ending in sendwaitword instead.
                    wTmpa = getvalue(curprog, 0)            'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If

                    wTmpb = getstringvalue(curprog, 0)  'string
                    wTmpc = getvalue(curprog, 0)            'Timeout
                    If (ComIWFB = 1) Then
                        ComIWFB = 0
                        Return Nothing
                    End If

                    Return SerialIO(wTmpa).sendwaitword(wTmpb, wTmpc)

                ' This code returns 0 at once without reading any argument.
                Case 508            'UIC_IO_GETCOM_SENDBYTE
                    Return 0

                Case Else
                    ' An unknown opcode also returns 0 and reads no arguments.
                    Return 0

            End Select

        Catch
            Return 0
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' String form of the same opcode table as runcomI. Numeric results are turned into text with
    ''' ToString. The input opcode returns the raw InputString without numeric parsing. Because the
    ''' literal 0 is returned from a String function, the fallback results here come out as the text
    ''' "0".
    ''' </summary>
    Public Function runcomS(ByVal curprog As progdef) As String         ''''''''''''''String functions
        Dim comport As Integer
        Dim tcodeinc As Integer
        Dim tstr As String
        Try
            tcodeinc = curprog.getcodeinc
            Select Case tcodeinc

                Case tCOMDTR            'UIC_IO_GETCOM_DTR
                    ' These calls match runcomI's delegations; only the ToString conversion
                    ' differs.
                    Return runcomdtr(curprog).ToString

                Case tCOMRTS            'UIC_IO_GETCOM_RTS
                    Return runcomrts(curprog).ToString

                Case tCOMPURGE            'UIC_IO_GETCOM_PURGE
                    Return runcompurge(curprog).ToString

                Case tCOMBGSUSPEND            'UIC_IO_GETCOM_SUSPEND
                    Return runcomsuspend(curprog).ToString

                Case tCOMGETPACKET            'UIC_IO_GETCOM_GETPACKET
                    Return runcomgetpacket(curprog).ToString

                Case tCOMCLOSE            'UIC_IO_GETCOM_CLOSE_CMD
                    Return runcomclose(curprog).ToString

                Case tCOMOUTPUT            'UIC_IO_GETCOM_OUTPUT
                    Return runcomoutput(curprog).ToString

                Case tCOMBUFF            'UIC_IO_GETCOM_INBUFFER
                    ' The port is clamped to slots 1 to 5, as in runcomI.
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).InBufferCount.ToString

                Case tCOMINPUT            'UIC_IO_GETCOM_STATUS
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    ' Unlike runcomI, the text is returned unchanged, so "12abc" stays "12abc"
                    ' here.
                    Return SerialIO(comport).InputString()

                Case tCOMOPEN
                    ''''''''''runcomopen
                    Return doruncom(curprog, 1).ToString

                Case tCOMERRORS            'UIC_IO_GETCOM_GETERRORS
                    ''''''''''''''''getcomerros
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    ' Boolean results such as CTS and DSR below become "True" or "False" through
                    ' ToString, not 1 or 0.
                    Return SerialIO(comport).Comerrors().ToString

                Case tCOMCTS            'UIC_IO_GETCOM_CTS
                    ''''''''''''''getcomcts
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).CTS.ToString

                Case tCOMDSR            'UIC_IO_GETCOM_DSR
                    '''''''''''''''''getcomdsr
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).DSR.ToString

                Case tCOMSTATUS            'UIC_IO_GETCOM_SERIALSTATUS
                    ''''''''''''''getcomstatus
                    comport = getvalue(curprog, 0)

                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).Comstatus.ToString

                Case tCOMWAITFORBYTE            'UIC_IO_GETCOM_WAITBYTE
                    Dim wTmpa As Integer
                    Dim wTmpb As Integer

                    ' The port and byte are read before the break check, matching runcomI, so both
                    ' dispatchers consume the same arguments.
                    wTmpa = getvalue(curprog, 0)            'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If

                    wTmpb = getvalue(curprog, 0)            'byte

                    If (ComIWFB = 1) Then 'the form has captured the break
                        ComIWFB = 0
                        ' In this String function Return Nothing yields a null string, not "0", so
                        ' callers see a different value for a skipped wait than for an error.
                        Return Nothing 'do not change the return values
                    End If

                    Return SerialIO(wTmpa).waitbyte(wTmpb).ToString

                Case tCOMWAITFORWORD            'UIC_IO_GETCOM_WAITWORD
                    ''''''''''waitword
                    Dim wTmpa As Integer
                    Dim wTmpb As Integer

                    ' The port is read and clamped first, then the word value, as in runcomI.
                    wTmpa = getvalue(curprog, 0)        'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If

                    wTmpb = getvalue(curprog, 0)        'byte

                    If (ComIWFB = 1) Then 'the form has captured the break
                        ComIWFB = 0
                        Return Nothing 'do not change the return values
                    End If

                    Return SerialIO(wTmpa).waitword(wTmpb).ToString

                Case tCOMGETBYTE            'UIC_IO_GETCOM_GETBYTE
                    'Timeout
                    comport = getvalue(curprog, 0)
                    If (comport < 1) Then
                        comport = 1
                    End If

                    If (comport > 5) Then
                        comport = 5
                    End If

                    Return SerialIO(comport).getbyte.ToString

                Case tCOMSENDWAITBYTE            'UIC_IO_COM_SENDWAITBYTE
                    'Int, Timeout
                    Dim wTmpa As Integer
                    Dim wTmpb As String
                    Dim wTmpc As Integer

                    ' Argument order is port, string, timeout, the same as runcomI, so the code
                    ' stream is laid out identically for both forms.
                    wTmpa = getvalue(curprog, 0)            'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If

                    wTmpb = getstringvalue(curprog, 0)  'string
                    wTmpc = getvalue(curprog, 0)            'Timeout

                    ' A pending break is cleared and the send is skipped, returning a null string.
                    If (ComIWFB = 1) Then
                        ComIWFB = 0
                        Return Nothing
                    End If

                    Return SerialIO(wTmpa).sendwaitbyte(wTmpb, wTmpc).ToString

                Case tCOMSENDWAITWORD            'UIC_IO_COM_SENDWAITWORD
                    'Int, Timeout
                    Dim wTmpa As Integer
                    Dim wTmpb As String
                    Dim wTmpc As Integer

                    ' The port, string and timeout are read in that order before the break check.
                    wTmpa = getvalue(curprog, 0)            'port
                    If (wTmpa < 1) Then
                        wTmpa = 1
                    End If

                    If (wTmpa > 5) Then
                        wTmpa = 5
                    End If

                    wTmpb = getstringvalue(curprog, 0)  'string
                    wTmpc = getvalue(curprog, 0)            'Timeout
                    If (ComIWFB = 1) Then
                        ComIWFB = 0
                        Return Nothing
                    End If

                    Return SerialIO(wTmpa).sendwaitword(wTmpb, wTmpc).ToString

                ' This code reads no arguments; the integer 0 is converted to the string "0".
                Case 508            'UIC_IO_GETCOM_SENDBYTE
                    Return 0

                Case Else
                    ' Unknown opcodes also give "0" and read no arguments.
                    Return 0

            End Select
            Return 0

        Catch
            ' Assigning the integer 0 to a String stores "0", so any exception ends with the
            ' function returning "0".
            tstr = 0
        End Try
        Return tstr

    End Function


    ''' <summary>
    ''' Reads a port slot, then a run of setting codes, each followed by its value, until
    ''' tcomendargs. Priority and timeout take effect as they are read. Receive and transmit buffer
    ''' sizes are only stored, and are applied by a single uptdatebuffers call at the end.
    ''' </summary>
    Public Sub proccomsettings(ByVal curprog As progdef)
        Dim tcodeinc As Integer
        Dim comport As Integer

        Dim tInbuffer As Integer = 5000
        Dim tOutbuffer As Integer = 5000
        Dim tTimeout As Integer = 10
        Dim tPriority As Integer = 5
        ' This flag is set only by the two buffer-size codes, so uptdatebuffers runs once and only
        ' when a buffer size was given.
        Dim changes As Integer = 0

        ' Errors jump to the handler after the loop, which reports the error and then either
        ' raises it again or continues with the next statement.
        On Error GoTo procerror
        ' The first value is the port slot, clamped to 1 to 5 in the same way as the serial
        ' opcodes.
        comport = getvalue(curprog, 0)
        If (comport < 1) Then
            comport = 1
        End If

        If (comport > 5) Then
            comport = 5
        End If


        ' The loop has no Exit Do; it ends only through Exit Sub, so the handler label below is
        ' reached only through an error.
        Do
            tcodeinc = curprog.getcodeinc
            Select Case tcodeinc

                ' The terminator applies the pending buffer sizes. For example, a receive size
                ' followed by a transmit size gives one update that covers both.
                Case tcomendargs
                    If (changes = 1) Then
                        SerialIO(comport).uptdatebuffers()
                    End If
                    ' After the terminator returns, the next code in the stream is left for the
                    ' caller to read.
                    Exit Sub

                Case tcomsetrxbuffer
                    tInbuffer = getvalue(curprog, 0)
                    SerialIO(comport).rxbuffer = tInbuffer
                    changes = 1

                Case tcomsettxbuffer
                    tOutbuffer = getvalue(curprog, 0)
                    SerialIO(comport).txbuffer = tOutbuffer
                    changes = 1

                Case tcomsetpriority
                    tPriority = getvalue(curprog, 0)
                    SerialIO(comport).Priority = tPriority

                ' The timeout is applied at once with updatetimeouts, unlike the buffer sizes, so
                ' its position in the list does not matter.
                Case tcomsettimeout
                    tTimeout = getvalue(curprog, 0)
                    SerialIO(comport).Timeout = tTimeout
                    SerialIO(comport).updatetimeouts()

                ' An unexpected code ends processing without calling uptdatebuffers, so buffer
                ' sizes stored earlier in this call are set on the slot but not applied.
                Case Else
                    Exit Sub
            End Select

        Loop

' Shared error path: procerror records the failure on curprog.
procerror:
        procerror(curprog)

        'on error
        If ProgData.lasterrorproc = 3 Then
            Err.Raise(Err.Number)
        End If
        Resume Next

    End Sub
    ''' <summary>
    ''' Opens a serial port in one slot. It reads a slot number, then any number of option codes
    ''' with values, until tcomendargs. It then applies the collected port number, stop bits, data
    ''' bits, parity and baud rate in that order. It returns 1 only when the port reports itself
    ''' open.
    ''' </summary>
    Public Function proccomopen(ByVal curprog As progdef, ByVal mode As Integer) As Integer

        Dim tcodeinc As Integer
        ' Defaults used for any option the program leaves out: port 1, 115200 baud, 8 data bits,
        ' parity code 0 and one stop bit. The terminator code alone therefore opens with exactly
        ' these settings.
        Dim tportnumber As Integer = 1
        Dim tBaudrate As Integer = 115200
        Dim tDatabits As Integer = 8
        Dim tParity As Integer = 0
        Dim tStopbits As Single = 1
        ' comport selects which SerialIO slot to use (1 to 5); tportnumber is the separate value
        ' written to that slot's CommPort.
        Dim comport As Integer

        On Error GoTo procerror
        comport = getvalue(curprog, 0)
        If (comport < 1) Then
            comport = 1
        End If

        If (comport > 5) Then
            comport = 5
        End If

        ' Options may come in any order and may repeat; a later value for the same option
        ' overwrites the earlier one, since nothing is applied until the terminator.
        Do
            tcodeinc = curprog.getcodeinc
            Select Case tcodeinc

                Case tcomendargs
                    'set
                    SerialIO(comport).CommPort = tportnumber
                    If SerialIO(comport).setStopBits(tStopbits) = 0 Then
                        Return 0
                    End If
                    If (SerialIO(comport).setDataBits(tDatabits) = 0) Then
                        Return 0
                    End If
                    If (SerialIO(comport).Parity(tParity) = 0) Then
                        Return 0
                    End If
                    If (SerialIO(comport).setbaud(tBaudrate) = 0) Then
                        Return 0
                    End If
                    ' The open state is read back after it is set, so a failed open shows up as 0
                    ' rather than being assumed to have worked.
                    SerialIO(comport).PortOpen = True

                    If SerialIO(comport).PortOpen Then
                        Return 1
                    Else
                        Return 0
                    End If

                Case tcomsetport
                    ' This is the port number given to CommPort, not the slot index read at the
                    ' start.
                    tportnumber = getvalue(curprog, 0)

                Case tcomsetbaud
                    'baud
                    tBaudrate = getvalue(curprog, 0)

                Case tcomsetbits
                    'databits
                    tDatabits = getvalue(curprog, 0)

                Case tcomsetparity
                    'parity
                    tParity = getvalue(curprog, 0)

                Case tcomsetstop
                    'stop bits
                    tStopbits = getfloatvalue(curprog, 0)

                ' An unknown option code returns 0 at once, and none of the collected settings are
                ' applied to the slot.
                Case Else
                    Return 0

            End Select

        Loop

' The error handling is the same as in proccomsettings: the error is reported, raised again when
' lasterrorproc is 3, and otherwise execution resumes after the failing statement.
procerror:
        'on error
        procerror(curprog)
        If ProgData.lasterrorproc = 3 Then
            Err.Raise(Err.Number)
        End If
        Resume Next

    End Function
    ''' <summary>
    ''' File and folder opcode dispatcher. It reads the opcode, then its arguments in a per-opcode
    ''' order, and returns text. Stream opcodes act on FileIO slots opened elsewhere and check each
    ''' slot's Status value. The other opcodes work on paths passed through procpath. Errors are
    ''' mostly caught inside each branch.
    ''' </summary>
    Public Function runfile(ByVal curprog As progdef) As String
        Dim rstr As String
        Dim tstr As String
        ' The opcode is read when the variable is declared, so it is taken before any argument.
        Dim tcodeinc As Integer = curprog.getcodeinc 'get parm from thisindex

        Dim tvar As Integer
        Dim streamid As Integer
        Dim SR As StreamReader
        Dim SR2 As StreamReader
        Dim i As Integer
        Dim tbyte() As Byte
        Dim tbytesread As Integer
        Dim tstrBuild As New System.Text.StringBuilder
        Dim fi As FileInfo
        Dim tlen As Integer
        Dim di As DirectoryInfo
        Dim filenames() As String
        Dim dirnames() As String
        Dim fname As String
        Dim indx As Integer
        Dim loopresults As String
        Dim dname As String
        Dim dindx As Integer
        Dim builtstr As String
        Dim tmode As Integer
        Dim tflag As Integer
        Dim ttitle As String
        Dim tdefaultname As String

        Select Case tcodeinc
            Case tFILEREADLINE 'read file line
                'Cmd, Keep open command, should be open with a file name, if not error

                streamid = curprog.getcodeinc
                ' An empty slot returns "" without reading.
                If (FileIO(streamid) Is Nothing) Then
                    Return ""
                End If

                ' Only a slot with Status 1 is read as text. A read that fails leaves tstr
                ' unassigned, and ReadLine gives Nothing at end of stream, so the caller can get a
                ' null string in either case.
                If FileIO(streamid).Status = 1 Then 'ready to read
                    Try
                        tstr = FileIO(streamid).SR.ReadLine
                    Catch

                    End Try
                    Return tstr
                Else
                    Return ""
                End If


            Case tFILEDIALOG 'file button
                'mode, initial directory, title, file name
                tflag = 0
                ' Arguments are read in order: mode, initial directory, title, default file name.
                ' All four are read before any mode test, so the code stream advances by the same
                ' amount for every mode.
                tmode = getvalue(curprog, 0)
                ' Mode 3 is handled as mode 1 (Open) and mode 4 as mode 2 (Save), so 1 and 3 show
                ' the same dialog.
                If (tmode = 3) Then
                    tmode = 1
                    tflag = 1
                End If

                If (tmode = 4) Then
                    tmode = 2
                    tflag = 1
                End If

                tstr = getstringvalue(curprog, 0)
                ' Only the initial directory goes through procpath; the default file name is used
                ' as given.
                tstr = procpath(tstr)
                ttitle = getstringvalue(curprog, 0)
                tdefaultname = getstringvalue(curprog, 0)

                If (tmode = 1) Then
                    ZeusWindowForm.OpenFileDialog1.FileName = tdefaultname
                    ZeusWindowForm.OpenFileDialog1.InitialDirectory = tstr
                    ZeusWindowForm.OpenFileDialog1.Title = ttitle
                    ' Cancelling or closing the dialog returns "", so "" means no file was chosen.
                    If ZeusWindowForm.OpenFileDialog1.ShowDialog() <> DialogResult.OK Then
                        Return ""
                    End If
                    Return ZeusWindowForm.OpenFileDialog1.FileName
                End If

                If (tmode = 2) Then
                    ZeusWindowForm.SaveFileDialog1.FileName = tdefaultname
                    ZeusWindowForm.SaveFileDialog1.InitialDirectory = tstr
                    ZeusWindowForm.SaveFileDialog1.Title = ttitle
                    If ZeusWindowForm.SaveFileDialog1.ShowDialog() <> DialogResult.OK Then
                        Return ""
                    End If
                    Return ZeusWindowForm.SaveFileDialog1.FileName
                End If

                ' Any mode other than 1 to 4 shows no dialog and returns "-1".
                Return "-1"

            Case tFILEQUICKLOAD 'read about
                'Str, fname
                tstr = getstringvalue(curprog, 0)
                ' Returns only the first line of the file. Each step has its own Try, so if the
                ' open fails, SR stays Nothing, the read and close fail silently, and Nothing is
                ' returned.
                tstr = procpath(tstr)

                Try
                    SR = File.OpenText(tstr)
                Catch

                End Try

                Try
                    rstr = SR.ReadLine
                Catch

                End Try

                Try
                    SR.Close()
                Catch

                End Try

                Return rstr

            Case tFILEQUICKLOADALL 'read file 'calendar
                'str, fname
                tstr = getstringvalue(curprog, 0)
                ' Same pattern as the single-line load, but ReadToEnd returns the whole file as
                ' one string. An empty file gives "", and a file that cannot be opened gives
                ' Nothing.
                tstr = procpath(tstr)

                Try
                    SR2 = File.OpenText(tstr)
                Catch

                End Try

                Try
                    rstr = SR2.ReadToEnd
                Catch

                End Try

                Try
                    SR2.Close()
                Catch

                End Try

                Return rstr

            Case tFILEREADFILE 'read 'histmgr
                'File cmd, keep open command, always should be open with a file name, if not error
                streamid = curprog.getcodeinc 'get file number
                If (FileIO(streamid) Is Nothing) Then
                    ' Because the function returns a String, this gives the text "-1" for a
                    ' missing slot. The other failure paths in this branch return "".
                    Return -1
                End If

                ' Status 1 is a text stream: the rest of it is read with ReadToEnd. A failed read
                ' leaves rstr unassigned.
                If FileIO(streamid).Status = 1 Then 'ready to read
                    Try
                        rstr = FileIO(streamid).SR.ReadToEnd
                    Catch

                    End Try

                    Return rstr
                End If

                ' Status 3 is a binary stream. The length is taken from the whole base stream, so
                ' an empty file returns "" before anything is allocated.
                If FileIO(streamid).Status = 3 Then
                    'read binary

                    tlen = FileIO(streamid).BR.BaseStream.Length
                    If (tlen = 0) Then
                        Return ""
                    End If
                    ' ReDim with tlen allocates tlen + 1 elements. Read returns how many bytes were
                    ' left from the current position, and only those are used.
                    ReDim tbyte(tlen)
                    Try
                        tbytesread = FileIO(streamid).BR.Read(tbyte, 0, tlen)
                        rstr = ""
                        tstrBuild = New System.Text.StringBuilder
                        ' Each byte becomes one character through Chr, so the result holds one
                        ' character per byte read; bytes 0 to 127 give the matching ASCII
                        ' characters. For example, bytes 72 and 105 give "Hi".
                        For i = 0 To tbytesread - 1
                            tstrBuild.Append(Chr(tbyte(i)))
                        Next
                        rstr = tstrBuild.ToString
                    Catch
                        Return ""
                    End Try
                    Return rstr
                End If

                ' Any other Status, such as a slot not open for reading, returns "".
                Return ""

            Case tFOLDERCURRENT 'current directory

                Try
                    ' This is the process working directory; if it cannot be read, "" is returned.
                    tstr = System.IO.Directory.GetCurrentDirectory
                Catch
                    tstr = ""
                End Try
                Return tstr

            Case tFILEINFO 'Get file Information     'propgmgr

                ' Arguments are read in order: path, then mode. procpath is applied after both are
                ' read, so a failure in it still leaves both consumed.
                tstr = getstringvalue(curprog, 0) 'file name/path
                tvar = getvalue(curprog, 0) 'file mode
                tstr = procpath(tstr)
                Try
                    fi = New FileInfo(tstr)
                    ' Modes 1 to 19 choose one property. Date parts come from local times and are
                    ' not zero-padded, so March gives "3". Boolean values come out as "True" or
                    ' "False".
                    Select Case tvar
                        Case 1 'length
                            ' For a file that does not exist, Length throws and the Catch gives
                            ' "-1", while mode 2 still returns "False".
                            tstr = fi.Length.ToString
                        Case 2 'Exists
                            tstr = fi.Exists.ToString
                        Case 3 'Type
                            tstr = fi.Extension
                        Case 4 'Parent
                            tstr = fi.DirectoryName
                        Case 5 'CreationTime year
                            tstr = fi.CreationTime.Year.ToString
                        Case 6 'CreationTime month
                            tstr = fi.CreationTime.Month.ToString
                        Case 7 'CreationTime day
                            tstr = fi.CreationTime.Day.ToString
                        Case 8 'CreationTime hour
                            tstr = fi.CreationTime.Hour.ToString
                        Case 9 'CreationTime minute
                            tstr = fi.CreationTime.Minute.ToString
                        Case 10 'CreationTime second
                            tstr = fi.CreationTime.Second.ToString
                        Case 11 'CreationTime
                            tstr = fi.CreationTime.ToString
                        Case 12 'LastAccessTime year
                            tstr = fi.LastAccessTime.Year.ToString()
                        Case 13 'LastAccessTime month
                            tstr = fi.LastAccessTime.Month.ToString()
                        Case 14 'LastAccessTime day
                            tstr = fi.LastAccessTime.Day.ToString()
                        Case 15 'LastAccessTime hour
                            tstr = fi.LastAccessTime.Hour.ToString()
                        Case 16 'LastAccessTime minute
                            tstr = fi.LastAccessTime.Minute.ToString()
                        Case 17 'LastAccessTime second
                            tstr = fi.LastAccessTime.Second.ToString()
                        Case 18 'LastAccessTime
                            tstr = fi.LastAccessTime.ToString()
                        Case 19 'name
                            tstr = fi.Name

                        Case Else
                            ' A mode outside 1 to 19 gives "-1", which is the same text as a
                            ' failure, so the two cannot be told apart.
                            tstr = "-1"
                    End Select

                Catch
                    tstr = "-1"
                End Try
                Return tstr

            Case tFOLDERINFO 'Get folder Information            'propgmgr

                ' Arguments come in the same order as for file queries, path then mode. tstr still
                ' holds the processed path when the listing cases below use it, because each case
                ' reads it before assigning a new value.
                tstr = getstringvalue(curprog, 0) 'dir name/path
                tvar = getvalue(curprog, 0) 'folder mode
                tstr = procpath(tstr)

                Try
                    di = New DirectoryInfo(tstr)
                    Select Case tvar
                        Case 1 'root path
                            tstr = di.Root.FullName
                        Case 2 'Exists
                            tstr = di.Exists.ToString
                        Case 3 'Parent
                            ' For a root folder Parent is Nothing, so reading FullName throws and
                            ' the outer Catch returns "-1".
                            tstr = di.Parent.FullName
                        Case 4 'Full Name Path
                            tstr = di.FullName
                        Case 5 'CreationTime year
                            tstr = di.CreationTime.Year.ToString
                        Case 6 'CreationTime month
                            tstr = di.CreationTime.Month.ToString
                        Case 7 'CreationTime day
                            tstr = di.CreationTime.Day.ToString
                        Case 8 'CreationTime hour
                            tstr = di.CreationTime.Hour.ToString
                        Case 9 'CreationTime minute
                            tstr = di.CreationTime.Minute.ToString
                        Case 10 'CreationTime second
                            tstr = di.CreationTime.Second.ToString
                        Case 11 'CreationTime
                            tstr = di.CreationTime.ToString
                        Case 12 'LastAccessTime year
                            tstr = di.LastAccessTime.Year.ToString()
                        Case 13 'LastAccessTime month
                            tstr = di.LastAccessTime.Month.ToString()
                        Case 14 'LastAccessTime day
                            tstr = di.LastAccessTime.Day.ToString()
                        Case 15 'LastAccessTime hour
                            tstr = di.LastAccessTime.Hour.ToString()
                        Case 16 'LastAccessTime minute
                            tstr = di.LastAccessTime.Minute.ToString()
                        Case 17 'LastAccessTime second
                            tstr = di.LastAccessTime.Second.ToString()
                        Case 18 'LastAccessTime
                            tstr = di.LastAccessTime.ToString()
                        Case 19 'name
                            tstr = di.Name
                        Case 20 'files count
                            Try
                                ' Only files directly inside the folder are counted, not those in
                                ' subfolders; an error such as a missing folder gives "-1".
                                filenames = System.IO.Directory.GetFiles(tstr)
                                tstr = filenames.Length.ToString
                            Catch
                                tstr = "-1"
                            End Try
                        Case 21 'filesnames()
                            ' The getfile results are joined with commas, with no comma before the
                            ' first one. Two files give "a,b". An empty folder never assigns
                            ' loopresults, so Nothing is returned instead of "".
                            indx = 0
                            Try
                                filenames = System.IO.Directory.GetFiles(tstr)
                                For Each fname In filenames
                                    indx = indx + 1
                                    If indx = 1 Then
                                        loopresults = getfile(fname)
                                    Else
                                        loopresults = loopresults & "," & getfile(fname)
                                    End If
                                Next fname
                                tstr = loopresults
                            Catch
                                tstr = "-1"
                            End Try
                        Case 22 'Directory count
                            Try
                                ' Only folders directly inside the path are counted; failures give
                                ' "-1".
                                dirnames = System.IO.Directory.GetDirectories(tstr)
                                tstr = dirnames.Length.ToString
                            Catch
                                tstr = "-1"
                            End Try
                        Case 23 'dirnames
                            ' Built the same way as the file list, with the subfolder entries
                            ' passed through getfile and joined by commas. With no subfolders
                            ' builtstr stays unassigned and Nothing is returned.
                            dindx = 0
                            Try
                                dirnames = System.IO.Directory.GetDirectories(tstr)
                                For Each dname In dirnames
                                    dindx = dindx + 1
                                    If dindx = 1 Then
                                        builtstr = getfile(dname)
                                    Else
                                        builtstr = builtstr & "," & getfile(dname)
                                    End If
                                Next dname
                                tstr = builtstr
                            Catch
                                tstr = "-1"
                            End Try
                        Case Else
                            tstr = "-1"
                    End Select
                Catch
                    tstr = "-1"
                End Try
                Return tstr

            Case tFILELOADRESOURCE 'get embedded resource
                'assembly name, fname

                Dim tassemblyfullname As String
                Dim tresourcefile As String

                ' Arguments are read in order: the assembly name as given to Assembly.Load, then
                ' the resource file name.
                tassemblyfullname = getstringvalue(curprog, 0)
                tresourcefile = getstringvalue(curprog, 0)

                Dim casembly As [System].Reflection.Assembly
                Dim stmResources As Stream
                Dim ResourceName As String

                Try
                    casembly = Assembly.Load(tassemblyfullname)
                    ' The manifest name is formed as the assembly's simple name, a dot, and the
                    ' given file name. For example, assembly "Foo" and "data.txt" give
                    ' "Foo.data.txt", so the file name must include any folder prefix that is part
                    ' of the resource name.
                    ResourceName = casembly.GetName.Name & "." & tresourcefile
                    stmResources = Assembly.Load(tassemblyfullname).GetManifestResourceStream(ResourceName)

                    ' A resource that is not in the assembly returns "" rather than raising an
                    ' error.
                    If (stmResources Is Nothing) Then
                        Return ""
                    End If

                    ' tplaybuffer is not declared in this function, so the resource bytes are
                    ' written into a buffer kept outside it and stay there after the call returns.
                    ReDim tplaybuffer(stmResources.Length)
                    stmResources.Read(tplaybuffer, 0, stmResources.Length)
                    tstrBuild = New System.Text.StringBuilder
                    ' Each byte becomes one character through Chr, the same mapping as the binary
                    ' file read, giving one character per byte of the resource.
                    For i = 0 To stmResources.Length - 1
                        tstrBuild.Append(Chr(tplaybuffer(i)))
                    Next
                    rstr = tstrBuild.ToString()

                    stmResources.Close()
                    Return rstr
                Catch
                    ' Any failure to load the assembly or read the stream returns "".
                    Return ""
                End Try

            Case Else
                ' An opcode not handled here returns Nothing, which differs from the "" and "-1"
                ' results of the handled opcodes.
                Return Nothing
        End Select

    End Function

End Module
