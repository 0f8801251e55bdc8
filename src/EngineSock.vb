Partial Module Engine

    ''' <summary>
    ''' Runs one socket statement. Operands: w sub-op (660 to 671), v socket number, then by sub-op:
    ''' 660 connect (s host, v port), 661 listen (v port), 662 close, 664 output (s text), 669 clear
    ''' error; the others read nothing more. Opening a socket marks it in SocketUsed, so
    ''' CleanResources closes it when the run ends. mode is not used. Gives the socket's State.
    ''' </summary>
    Public Function dorunsock(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Int32
        Dim subop As Integer = curprog.getcodeinc
        Dim n As Integer = getvalue(curprog, 0)
        Select Case subop
            Case tSOCKCON
                Dim host As String = getstringvalue(curprog, 0)
                Dim port As Integer = getvalue(curprog, 0)
                SocketUsed(n) = 1
                SocketsC(n).Connect(host, port)
            Case tSOCKLIS
                Dim port As Integer = getvalue(curprog, 0)
                SocketUsed(n) = 1
                SocketsC(n).Listen(port)
            Case tSOCKCLOSE
                SocketsC(n).SockClose()
            Case tSOCKOUTPUT
                SocketsC(n).Output(getstringvalue(curprog, 0))
            Case tSOCKCLEARE
                SocketsC(n).LastError = 0
        End Select
        Return SocketsC(n).State
    End Function

    ''' <summary>
    ''' Sub-op 663, already read. Operand: v socket number. Gives the text received (InputString).
    ''' </summary>
    Public Function procsockdata(ByVal curprog As EngineObj.progdef) As String
        Return SocketsC(getvalue(curprog, 0)).InputString
    End Function

    ''' <summary>
    ''' code is the sub-op, already read. Operand: v socket number. Gives 665 the last error, 666 the
    ''' state, 667 the bytes waiting, 670 the quick check (1 connected, 0 not).
    ''' </summary>
    Public Function procsockdata2(ByVal curprog As EngineObj.progdef, ByVal code As Integer) As Int32
        Dim n As Integer = getvalue(curprog, 0)
        Select Case code
            Case tSOCKERROR
                Return SocketsC(n).LastError
            Case tSOCKSTATE
                Return SocketsC(n).State
            Case tSOCKBUFF
                Return SocketsC(n).Waiting
            Case tSOCKQUICKCHECK
                Return SocketsC(n).QuickCheck
        End Select
        Return 0
    End Function

End Module
