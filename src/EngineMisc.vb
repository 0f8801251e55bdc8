Imports Microsoft.Win32

Partial Module Engine

    Public Declare Function RegisterHotKey Lib "user32" (ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As Integer, ByVal vk As Integer) As Integer
    Public Declare Function UnregisterHotKey Lib "user32" (ByVal hWnd As IntPtr, ByVal id As Integer) As Integer

    ''' <summary>
    ''' Operand: timer number (1 to 50). Gives the ms since startmain or the last clear of that timer.
    ''' </summary>
    Public Function doruntimer(ByVal curprog As EngineObj.progdef) As Long
        Dim n As Integer = getvalue(curprog, 0)
        Return CLng(Now.Ticks / TimeSpan.TicksPerMillisecond) - zeustimers(n)
    End Function

    ''' <summary>
    ''' Operand: timer number (1 to 50). Restarts that timer at the current time in ms.
    ''' </summary>
    Public Sub doruncleartimer(ByVal curprog As EngineObj.progdef)
        Dim n As Integer = getvalue(curprog, 0)
        zeustimers(n) = CLng(Now.Ticks / TimeSpan.TicksPerMillisecond)
    End Sub

    ''' <summary>
    ''' No operands. The clipboard text, or "" when there is none or it can't be read.
    ''' </summary>
    Public Function runclipget(ByVal curprog As EngineObj.progdef) As String
        Try
            Return Clipboard.GetText()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Operand: the text. An empty text clears the clipboard.
    ''' </summary>
    Public Sub runclipset(ByVal curprog As EngineObj.progdef)
        Dim s As String = getstringvalue(curprog, 0)
        If s = "" Then
            Clipboard.Clear()
        Else
            Clipboard.SetText(s)
        End If
    End Sub

    ''' <summary>
    ''' Operand: the index of an int variable (a code word). Adds one, stores and returns it.
    ''' </summary>
    Public Function runinc(ByVal curprog As EngineObj.progdef) As Integer
        Dim idx As Integer = curprog.getcodeinc
        runinc = curprog.getintvarbvalue(idx) + 1
        curprog.setintvarbvalue(idx, runinc)
    End Function

    Public Function rundec(ByVal curprog As EngineObj.progdef) As Integer
        Dim idx As Integer = curprog.getcodeinc
        rundec = curprog.getintvarbvalue(idx) - 1
        curprog.setintvarbvalue(idx, rundec)
    End Function

    ''' <summary>
    ''' Operand: the index of a float variable. Adds one, stores and returns it.
    ''' </summary>
    Public Function runincF(ByVal curprog As EngineObj.progdef) As Single
        Dim idx As Integer = curprog.getcodeinc
        runincF = curprog.getfloatvarbvalue(idx) + 1
        curprog.setfloatvarbvalue(idx, runincF)
    End Function

    Public Function rundecF(ByVal curprog As EngineObj.progdef) As Single
        Dim idx As Integer = curprog.getcodeinc
        rundecF = curprog.getfloatvarbvalue(idx) - 1
        curprog.setfloatvarbvalue(idx, rundecF)
    End Function

    ''' <summary>
    ''' Operand: the index of a string variable. Its Val plus one is stored back as text and returned.
    ''' </summary>
    Public Function runincS(ByVal curprog As EngineObj.progdef) As String
        Dim idx As Integer = curprog.getcodeinc
        runincS = (Val(curprog.getstringvarbvalue(idx)) + 1).ToString
        curprog.setstringvarbvalue(idx, runincS)
    End Function

    Public Function rundecS(ByVal curprog As EngineObj.progdef) As String
        Dim idx As Integer = curprog.getcodeinc
        rundecS = (Val(curprog.getstringvarbvalue(idx)) - 1).ToString
        curprog.setstringvarbvalue(idx, rundecS)
    End Function

    ''' <summary>
    ''' Operands: value, bit number. Gives that bit, 0 or 1.
    ''' </summary>
    Public Function runbitget(ByVal curprog As EngineObj.progdef) As Integer
        Dim value As Integer = getvalue(curprog, 0)
        Dim bit As Integer = getvalue(curprog, 0)
        Return (value >> bit) And 1
    End Function

    ''' <summary>
    ''' Mode 0 (statement): variable index (a code word), bit number, state; the bit is set (state
    ''' not 0) or cleared in the variable. Mode 1 (function): value, bit number, state; gives the
    ''' value with that bit set or cleared.
    ''' </summary>
    Public Function runbitset(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Integer
        Dim idx, value As Integer
        If mode = 0 Then
            idx = curprog.getcodeinc
            value = curprog.getintvarbvalue(idx)
        Else
            value = getvalue(curprog, 0)
        End If
        Dim bit As Integer = getvalue(curprog, 0)
        Dim state As Integer = getvalue(curprog, 0)
        If state <> 0 Then
            value = value Or (1 << bit)
        Else
            value = value And Not (1 << bit)
        End If
        If mode = 0 Then curprog.setintvarbvalue(idx, value)
        Return value
    End Function

    ''' <summary>
    ''' Operands: variable index (a code word), bit number. Gives that bit of the variable.
    ''' </summary>
    Public Function runreadbit(ByVal curprog As EngineObj.progdef) As Integer
        Dim idx As Integer = curprog.getcodeinc
        Dim bit As Integer = getvalue(curprog, 0)
        Return (curprog.getintvarbvalue(idx) >> bit) And 1
    End Function

    ''' <summary>
    ''' Operands: variable index (a code word), bit number, state. Writes the bit and gives the
    ''' variable's new value.
    ''' </summary>
    Public Function runwritebit(ByVal curprog As EngineObj.progdef) As Integer
        Return runbitset(curprog, 0)
    End Function

    ''' <summary>
    ''' Operand: an Integer. Gives the Single with the same 32 bits.
    ''' </summary>
    Public Function runtofloat(ByVal curprog As EngineObj.progdef) As Single
        Return BitConverter.ToSingle(BitConverter.GetBytes(getvalue(curprog, 0)), 0)
    End Function

    ''' <summary>
    ''' Operands: the index of an int variable (a code word), a float. Stores the float's 32 bits
    ''' in the variable and gives the float.
    ''' </summary>
    Public Function runfromfloat(ByVal curprog As EngineObj.progdef) As Single
        Dim idx As Integer = curprog.getcodeinc
        runfromfloat = getfloatvalue(curprog, 0)
        curprog.setintvarbvalue(idx, BitConverter.ToInt32(BitConverter.GetBytes(runfromfloat), 0))
    End Function

    ''' <summary>
    ''' Operands: hour, minute, second (local time). Sets the clock through kernel32; Windows only,
    ''' elsewhere nothing changes.
    ''' </summary>
    Public Sub runsettime(ByVal curprog As EngineObj.progdef)
        Dim h As Integer = getvalue(curprog, 0)
        Dim m As Integer = getvalue(curprog, 0)
        Dim s As Integer = getvalue(curprog, 0)
        setclock(New DateTime(Now.Year, Now.Month, Now.Day, h, m, s))
    End Sub

    ''' <summary>
    ''' Operands: year, month, day (local time). Sets the date through kernel32; Windows only.
    ''' </summary>
    Public Sub runsetdate(ByVal curprog As EngineObj.progdef)
        Dim y As Integer = getvalue(curprog, 0)
        Dim m As Integer = getvalue(curprog, 0)
        Dim d As Integer = getvalue(curprog, 0)
        setclock(New DateTime(y, m, d, Now.Hour, Now.Minute, Now.Second))
    End Sub

    Private Sub setclock(ByVal localtime As DateTime)
        Dim u As DateTime = localtime.ToUniversalTime
        Dim st As New SYSTEMTIME
        st.wYear = u.Year : st.wMonth = u.Month : st.wDay = u.Day
        st.wHour = u.Hour : st.wMinute = u.Minute : st.wSecond = u.Second
        Try
            SetSystemTime(st)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Operand: the key code. Registers it as a hot key of the window; Windows only.
    ''' </summary>
    Public Sub runkeyreg(ByVal curprog As EngineObj.progdef)
        Dim key As Integer = getvalue(curprog, 0)
        Try
            RegisterHotKey(ZeusWindowForm.Handle, key, 0, key)
        Catch
        End Try
    End Sub

    Public Sub runkeyunreg(ByVal curprog As EngineObj.progdef)
        Dim key As Integer = getvalue(curprog, 0)
        Try
            UnregisterHotKey(ZeusWindowForm.Handle, key)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Operands as runreggetvalue: hive (0 ClassesRoot, 1 CurrentUser, 2 LocalMachine, 3 Users),
    ''' key, value name. Deletes the value; 1 on success, 0 on any failure.
    ''' </summary>
    Public Function runregdeletevalue(ByVal curprog As EngineObj.progdef) As Int32
        Dim realkey As Int32 = getvalue(curprog, 0)
        Dim keyname As String = getstringvalue(curprog, 0)
        Dim valuename As String = getstringvalue(curprog, 0)
        Dim hives() As RegistryKey = {Registry.ClassesRoot, Registry.CurrentUser, Registry.LocalMachine, Registry.Users}
        Try
            Dim oKey As RegistryKey = hives(realkey).OpenSubKey(keyname, True)
            oKey.DeleteValue(valuename)
            oKey.Close()
            Return 1
        Catch
            Return 0
        End Try
    End Function

End Module
