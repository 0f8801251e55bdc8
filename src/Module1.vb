''' <summary>
''' Holds the shared globals, native-call declarations and helper routines of a script language
''' processor: path and file helpers, a word splitter, a small wildcard matcher, a stack-based RPN
''' calculator that turns a name into a five-digit string, a keyword-to-token-code table, and the
''' error and warning reporters. look_up2 and docheckconversion report problems through serror and
''' swarn, which stamp each message with the codefile and codeloc held in mainobj, so mainobj must
''' point at the current source position before they run. GetRPN uses getword to split its program
''' and shares a module-level stack with push and pop, emptying it for each character. The flags
''' tered and texpd decide whether look_up2 returns codes for gated names or reports them as
''' unavailable, and the cnv settings decide how docheckconversion treats each implicit type
''' conversion.
''' </summary>
Module Module1
    Public fm1 As String
    Public fm2 As String
    Public SystemDir As String
    Public formx6 As String
    Public formx7 As String
    Public formx8 As String
    Public hst As String
    Public compiledpath As String
    ''' <summary>
    ''' serror resets this to 0 each time an error is reported; the False it assigns converts to 0
    ''' in an Int32.
    ''' </summary>
    Public eflag As Int32
    Public RemoveUnused As Int32 = 0
    Public AutoSave As Int32 = 1
    Public displocalvarbs As Integer = 0
    Public displglobalvarbs As Integer = 0
    Public Dispfunctioninfo As Integer = 1
    ''' <summary>
    ''' Gate read by look_up2: when 1, the GPS, console, bitmap, polygon, registry, clipboard,
    ''' socket, KRDB and GetTime/GetDate names map to their token codes; any other value makes
    ''' look_up2 report those names through popupregcmd and return 0 for them.
    ''' </summary>
    Public tered As Integer = 0
    ''' <summary>
    ''' Second gate in look_up2: when 0, the resource-loading, FormName, AppArgs, ColorBox, AppInfo
    ''' and Fuzzy names are reported through popupzpecmd and give 0; any nonzero value lets them map
    ''' to token codes.
    ''' </summary>
    Public texpd As Integer = 0
    Public pired As Integer = 0
    Public rname As String = ""
    Public BreakFlag As Integer = 0
    Public ConsoleMode As Integer = 0
    Public CompileType As Integer = 0
    ''' <summary>
    ''' Type ids compared by docheckconversion: 0 integer, 1 floating point (called Single in its
    ''' messages), 2 string. A target of -1 means no conversion is checked at all.
    ''' </summary>
    Public Const ctypeint As Integer = 0
    Public Const ctypefloat As Integer = 1
    Public Const ctypestring As Integer = 2
    ''' <summary>
    ''' Conversion ids that docheckconversion derives from a (from, to) pair of the type ids above;
    ''' each id selects which cnv setting below applies.
    ''' </summary>
    Public Const cSTRINGtoINT As Integer = 0
    Public Const cSTRINGtoFLOAT As Integer = 1
    Public Const cFLOATtoINT As Integer = 2
    Public Const cFLOATtoSTRING As Integer = 3
    Public Const cINTtoFLOAT As Integer = 4
    Public Const cINTtoSTRING As Integer = 5
    ''' <summary>
    ''' Per-conversion policy read by docheckconversion: 0 allows silently, 1 allows with a warning
    ''' through swarn, 2 rejects with an error through serror. All start at 0, so every conversion
    ''' is allowed until a setting is raised.
    ''' </summary>
    Public cnvSTRINGtoINT As Integer = 0
    Public cnvSTRINGtoFLOAT As Integer = 0
    Public cnvFLOATtoINT As Integer = 0
    Public cnvFLOATtoSTRING As Integer = 0
    Public cnvINTtoFLOAT As Integer = 0
    Public cnvINTtoSTRING As Integer = 0
    ''' <summary>
    ''' Mirrors the native SYSTEMTIME layout: eight unsigned 16-bit fields in exactly this order,
    ''' read or filled by the kernel32 calls below, so reordering, adding or retyping a field would
    ''' scramble every value passed across.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As System.UInt16
        Dim wMonth As System.UInt16
        Dim wDayOfWeek As System.UInt16
        Dim wDay As System.UInt16
        Dim wHour As System.UInt16
        Dim wMinute As System.UInt16
        Dim wSecond As System.UInt16
        Dim wMilliseconds As System.UInt16
    End Structure
    ''' <summary>
    ''' Declared by attribute: the empty body never runs, the runtime binds each call to the named
    ''' kernel32 entry point. GetSystemTime fills the structure with the current time in UTC, not
    ''' local time.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetSystemTime")> _
    Public Sub GetSystemTime(ByRef lpSystemTime As SYSTEMTIME)
    End Sub
    ''' <summary>
    ''' SetSystemTime reads a UTC time from the structure and returns nonzero on success or zero on
    ''' failure, so callers must convert local times before filling it.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="SetSystemTime")> _
    Public Function SetSystemTime(ByRef lpSystemTime As SYSTEMTIME) As Int32
    End Function
    '####################################################################################
    '################################### IO Stuff #######################################
    '####################################################################################
    Public FileIO(5) As FileIODef
    ''' <summary>
    ''' Six slots as well, indexed 0 through 5 like FileIO.
    ''' </summary>
    Public KRDBIO(5) As KRDB

    ''' <summary>
    ''' Groups one base stream with the text and binary reader and writer wrappers that can sit over
    ''' it, plus two integer fields for status and kind; every field is public and starts as Nothing
    ''' or 0.
    ''' </summary>
    Public Class FileIODef
        Public ST As System.IO.Stream
        Public SR As System.IO.StreamReader
        Public SW As System.IO.StreamWriter
        Public BR As System.IO.BinaryReader
        Public BW As System.IO.BinaryWriter
        Public Status As Integer
        Public Type As Integer
    End Class
    '####################################################################################
    '####################################################################################
    '####################################################################################
    Public Declare Function CreateProcess Lib "coredll.Dll" ( _
ByVal strImageName As String, _
ByVal strCmdLine As String, _
ByVal pProcessAttributes As IntPtr, _
ByVal pThreadAttributes As IntPtr, _
ByVal bInheritsHandle As Int32, _
ByVal dwCreationFlags As Int32, _
ByVal pEnvironment As IntPtr, _
ByVal pCurrentDir As IntPtr, _
ByVal bArray As Byte(), _
ByVal oProc As ProcessInfo _
  ) As Integer

    ''' <summary>
    ''' Receives the four results of CreateProcess in the order the native call writes them: process
    ''' handle, thread handle, process id, thread id; the order and the 32-bit width of these fields
    ''' must stay as they are.
    ''' </summary>
    Public Class ProcessInfo
        Public Process As Int32
        Public Thread As Int32
        Public ProcessID As Int32
        Public ThreadID As Int32
    End Class
    ''' <summary>
    ''' Token record; serror and swarn read its codefile and codeloc fields to stamp each message
    ''' with the place the problem was found.
    ''' </summary>
    Public Class tokenobj
        Public token As String
        Public tokentype As Int32
        Public tok As Int32
        Public Data As String
        Public Index As Long
        Public codefile As Int32
        Public codeloc As Int32
        Public Codestart As Int32
        Public Codeend As Int32
    End Class
    Public ZeusWindowFlag As Int32 = 0
    ''' <summary>
    ''' Twenty-seven entries, indexes 0 through 26, all starting at 0.
    ''' </summary>
    Public ZeusMenuFlags(26) As Int32
    Public ZeusWindowState As Int32 = 0
    ''' <summary>
    ''' The token whose codefile and codeloc serror and swarn quote; if it is not moved to the
    ''' current source position first, messages name a stale location.
    ''' </summary>
    Public mainobj As New tokenobj
    Public backupobj As New tokenobj
    Public ConsolePrintFlag As Int32 = 0
    ''' <summary>
    ''' Last error as stored by serror: the message text plus the codefile and codeloc of mainobj at
    ''' that moment; each later error overwrites all three.
    ''' </summary>
    Public GErrtext As String
    Public GErrfile As Int32
    Public Gerrloc As Int32
    ''' <summary>
    ''' Operand stack for GetRPN, used only through push and pop: 21 slots (0 to 20), though push
    ''' stops at 20 entries. stackidx is both the number of entries held and the next free slot.
    ''' </summary>
    Dim stackvals(20) As Int32
    Dim stackidx As Int32
    ''' <summary>
    ''' Two overloads of the same winmm entry point: the string form passes a file name, alias or
    ''' resource name, the byte-array form passes a buffer holding the sound data itself, which the
    ''' SND_MEMORY flag tells PlaySound to read as data. Auto picks the ANSI or Unicode export to
    ''' suit the platform.
    ''' </summary>
    Public Declare Auto Function PlaySound Lib "winmm.dll" Alias "PlaySound" (ByVal name As String, ByVal hmod As Int32, ByVal flags As Int32) As Int32
    Public Declare Auto Function PlaySound Lib "winmm.dll" Alias "PlaySound" (ByVal name() As Byte, ByVal hmod As Int32, ByVal flags As Int32) As Int32
    ''' <summary>
    ''' Bit flags combined with Or, e.g. SND_FILENAME Or SND_ASYNC is &amp;H20001: play the named
    ''' file and return at once. Some values already contain others: SND_RESOURCE (&amp;H40004)
    ''' carries the SND_MEMORY bit and SND_ALIAS_ID (&amp;H110000) carries the SND_ALIAS bit.
    ''' </summary>
    Public Enum SoundFlags As Integer
        SND_SYNC = &H0  ' ' play synchronously (default)
        SND_ASYNC = &H1  ' ' play asynchronously
        SND_NODEFAULT = &H2  ' ' silence (!default) if sound not found
        SND_MEMORY = &H4  ' ' pszSound points to a memory file
        SND_LOOP = &H8  ' ' loop the sound until next sndPlaySound
        SND_NOSTOP = &H10 ' ' don't stop any currently playing sound
        SND_NOWAIT = &H2000 ' ' don't wait if the driver is busy
        SND_ALIAS = &H10000 ' ' name is a WIN.INI [sounds] entry
        SND_ALIAS_ID = &H110000 ' ' name is a WIN.INI [sounds] entry identifier
        SND_FILENAME = &H20000 ' ' name is a file name
        SND_RESOURCE = &H40004 ' ' name is a resource name or atom
    End Enum

    ''' <summary>
    ''' Expands a one-character prefix on a path: "." becomes Engine.defpath, "+" becomes the
    ''' executable's folder with its trailing separator, "-" becomes the current directory plus "\".
    ''' E.g. "+data\x.txt" with the program in C:\app\ yields "C:\app\data\x.txt". Any other first
    ''' character, and an empty string, come back unchanged.
    ''' </summary>
    Public Function procpath(ByVal tdat As String) As String
        Dim ch As String
        ch = Left(tdat, 1)
        If ch = "." Then
            tdat = Replace(tdat, ".", Engine.defpath, 1, 1)
            Return (tdat)
        End If
        If ch = "+" Then
            tdat = Replace(tdat, "+", apppath, 1, 1)
            Return (tdat)
        End If
        If ch = "-" Then
            ' The current directory comes without a trailing separator except at a drive root, so
            ' "\" is appended to join it to the rest of the path.
            tdat = Replace(tdat, "-", IO.Directory.GetCurrentDirectory & "\", 1, 1)
            Return (tdat)
        End If
        Return (tdat)
    End Function
    ''' <summary>
    ''' Folder of the running executable, ending in its separator because getdir keeps the last "\"
    ''' or "/".
    ''' </summary>
    Public Function apppath() As String
        Return (getdir(Application.ExecutablePath))
    End Function
    ''' <summary>
    ''' Returns everything up to and including the last "\" or "/", e.g. "C:\a\b.txt" gives "C:\a\".
    ''' Returns "" when there is no separator.
    ''' </summary>
    Public Function getdir(ByVal dat As String) As String
        Dim z As Int32
        Dim ch As String
        z = Len(dat)
        ' Any runtime error jumps to errexit and gives "" just like the no-separator case.
        On Error GoTo errexit
        ' Scans from the end so the last separator wins: in "a/b\c" the "\" at position 4 is found
        ' first and "a/b\" comes back; Mid positions are 1-based.
        For i = z To 1 Step -1
            ch = Mid(dat, i, 1)
            If ch = "\" Or ch = "/" Then
                Return (Mid(dat, 1, i))
            End If
        Next
errexit:
        Return ("")
    End Function

    ''' <summary>
    ''' Maps each byte to one character with Chr, so the result has exactly one character per byte
    ''' and no multi-byte decoding takes place; codes 0 to 127 come out as ASCII, higher codes
    ''' follow the current code page.
    ''' </summary>
    Function byteArrayToString(ByVal b() As Byte) As String
        Dim i As Integer
        Dim sb As New System.Text.StringBuilder
        For i = 0 To b.Length - 1
            sb.Append(Chr(b(i)))
        Next
        Return sb.ToString
    End Function
    Public Function getowner() As String
        Return ("")
    End Function
    ''' <summary>
    ''' Matches pattern pat against src from 0-based index pos to the end of src. Pattern chars: "."
    ''' and "?" take any one char, "n" an ASCII digit, "a" an ASCII letter, "[...]" one char from a
    ''' set, "*" any run of chars, the empty run included; every other char must equal the source
    ''' char exactly, case included. Returns 0 when pattern and source are both used up, -1 on
    ''' failure; the "*" paths return other values on success, so only -1 means no match.
    ''' </summary>
    Public Function strmatch(ByVal pos As Int32, ByVal src As String, ByVal pat As String) As Int32
        Dim i1 As Int32
        Dim Length1 As Int32
        Dim Flag As Int32
        Dim matchstart As Int32
        Dim itemp2 As Int32
        Dim itemp1 As Int32
        Dim pos1 As Int32
        Dim q As Int32
        Dim q1 As Int32
        Dim ch As String
        Dim tset As String
        ' Flag tells whether a char-consuming token has run yet; q1 holds the last token's result
        ' and starts at 1 so the first token is not taken as a failure.
        Flag = 0
        q = 0
        pos1 = pos
        i1 = 0
        q1 = 1
        matchstart = 0
        Dim slen As Integer = src.Length
        ' An empty source, an empty pattern or a start outside 0 to slen - 1 fail at once.
        If slen = 0 Then Return -1
        If pos < 0 Then Return -1
        If pos > slen - 1 Then Return (-1)
        Length1 = pat.Length
        If Length1 = 0 Then Return (-1)
' Each pass handles the pattern token at i1 against the source char at pos1; the bottom of the
' loop then advances both by one.
Begin:
        ch = pat.Substring(i1, 1)
        If ch = "." Then
            ' matchstart records where the match began (the first token that consumes a char), so a
            ' trailing "*" can report it.
            If Flag = 0 Then
                Flag = 1
                matchstart = pos1
            End If
            ' Running out of source before the pattern is used up fails the match.
            If pos1 >= slen Then Return (-1)
        ElseIf ch = "?" Then
            If Flag = 0 Then
                Flag = 1
                matchstart = pos1
            End If
            If pos1 >= slen Then Return (-1)
        ElseIf ch = "n" Then
            If Flag = 0 Then
                Flag = 1
                matchstart = pos1
            End If
            If pos1 >= slen Then Return (-1)
            ' Codes 48 to 57 are "0" to "9". The letters "n" and "a" always act as classes in a
            ' pattern, never as literal letters.
            If Asc(src.Substring(pos1, 1)) >= 48 And Asc(src.Substring(pos1, 1)) <= 57 Then
                q1 = 1
            Else : q1 = 0
            End If
        ElseIf ch = "a" Then
            If Flag = 0 Then
                Flag = 1
                matchstart = pos1
            End If
            If pos1 >= slen Then Return (-1)
            ' Codes 65 to 90 and 97 to 122 are "A" to "Z" and "a" to "z"; accented and other
            ' letters do not count.
            If (Asc(src.Substring(pos1, 1)) >= 65 And Asc(src.Substring(pos1, 1)) <= 90) Or (Asc(src.Substring(pos1, 1)) >= 97 And Asc(src.Substring(pos1, 1)) <= 122) Then
                q1 = 1
            Else : q1 = 0
            End If
        ElseIf ch = "[" Then
            ' Steps past "["; the bottom of the loop later steps past the closing "]".
            i1 = i1 + 1
            If Flag = 0 Then
                Flag = 1
                matchstart = pos1
            End If
            If pos1 >= slen Then Return (-1)
            If pat.Substring(i1, 1) = "^" Then
                itemp1 = 1
                i1 = i1 + 1
            Else : itemp1 = 0
            End If
            ' Flips the sense so that itemp1 = 1 means a plain set and 0 a negated one.
            If itemp1 = 0 Then
                itemp1 = 1
            Else : itemp1 = 0
            End If
            ' Set chars are collected one by one, with "\" taking the next char literally; there
            ' are no ranges, so "[0-9]" matches only "0", "-" or "9". E.g. "[^abc]" against "x"
            ' gives q1 = 1 and against "b" gives q1 = 0.
            tset = ""
            While (i1 < Length1) And (Not (pat.Substring(i1, 1) = "]"))
                If pat.Substring(i1, 1) = "\" Then
                    i1 = i1 + 1
                    tset = tset & pat.Substring(i1, 1)
                Else : tset = tset & pat.Substring(i1, 1)
                End If
                i1 = i1 + 1
            End While
            If itemp1 = 1 Then
                If tset.IndexOf(src.Substring(pos1, 1)) >= 0 Then
                    q1 = 1
                Else : q1 = 0
                End If
            Else
                If tset.IndexOf(src.Substring(pos1, 1)) >= 0 Then
                    q1 = 0
                Else : q1 = 1
                End If
            End If
        ElseIf ch = "*" Then
            ' A "*" that ends the pattern accepts whatever is left: it returns matchstart, the pos
            ' where the first char-consuming token ran, or slen when nothing came before it. E.g.
            ' "xy*" on "xyzw" from 0 gives 0, and "*" alone on "abcd" gives 4.
            i1 = i1 + 1
            If i1 >= Length1 Then
                If Flag = 1 Then
                    Return (matchstart)
                End If
                Return (slen)
            End If

            ' Each recursive call below must use up its whole tail, so the rest of the pattern is
            ' anchored at the end of src.
            itemp2 = slen - pos1
            ' Tries the tails of src as matches for the rest of the pattern, starting with the
            ' last single char and growing one char at a time, back to the char after the last
            ' matched one; q counts the tails tried.
            While (itemp2 > 0 AndAlso (strmatch(0, src.Substring(pos1 + itemp2 - 1), pat.Substring(i1)) = -1))
                q = q + 1
                itemp2 = itemp2 - 1
            End While
            ' When a tail matched, slen - q - 1 equals pos1 + itemp2 - 1, the 0-based index where
            ' that tail starts. E.g. "x*z" on "xyz": after "x", pos1 = 1 and itemp2 = 2; the tail
            ' "z" at index 2 matches at once, q = 0, so 3 - 0 - 1 = 2 is returned.
            If itemp2 Then
                Return (slen - q - 1)
            Else : Return (-1)
            End If
        ElseIf ch = "\" Then
            i1 = i1 + 1
        Else
            If Flag = 0 Then
                Flag = 1
                matchstart = pos1
            End If
            If pos1 >= slen Then Return (-1)
            If src.Substring(pos1, 1) = pat.Substring(i1, 1) Then
                q1 = 1
            Else : q1 = 0
            End If
        End If
        ' Advances past the token just handled and the source char it was tested against.
        i1 = i1 + 1
        pos1 = pos1 + 1
        ' Keeps going while the token matched and pattern remains; a failed token drops through to
        ' the -1 below.
        If q1 = 1 And i1 < Length1 Then
            GoTo Begin
        End If
        ' Success needs both sides spent: "xy" against "xyz" fails because one source char is left
        ' over.
        If q1 = 1 And pos1 >= slen And i1 >= Length1 Then
            Return (0)
        End If
        Return (-1)

    End Function
    ''' <summary>
    ''' Turns a name into a five-digit string by running the space-separated RPN program RPNstr once
    ''' per character of the name, each run seeing the previous run's result as "key". E.g. name
    ''' "AB" with program "key 31 * c +": run 0 gives 0*31+65 = 65, run 1 gives 65*31+66 = 2081, so
    ''' the result is "02081". The value is always a String although the return type is Object.
    ''' </summary>
    Public Function GetRPN(ByVal tnam As String, ByVal RPNstr As String) As Object
        Dim val1 As Int32
        Dim val2 As Int32
        Dim tword As String
        Dim i As Int32
        Dim rkey As Int32 = 0
        stackidx = 0
        Dim tres As Int32
        Dim wpos As Int32
        Dim kname As String = tnam
        ' Names over 10 chars keep only their first and last 5, so at most 10 runs happen; e.g.
        ' "abcdefghijkl" becomes "abcdehijkl".
        If kname.Length > 10 Then
            kname = Left(kname, 5) & Right(kname, 5)
        End If
        Dim klen As Int32 = kname.Length
        Dim wnum As Int32
        Dim cmd As String
        ' Each character starts with an empty stack and rescans RPNstr from word 1; the run ends
        ' when getword returns -1.
        For i = 0 To klen - 1
            wnum = 1
            stackidx = 0
            Do
                wpos = getword(1, RPNstr, tword, wnum, " ")
                If wpos = -1 Then Exit Do
                cmd = LCase(tword)
                ' "i" pushes the 0-based character index, "c" the character's code, "key" the
                ' previous run's result, which is 0 for the first run.
                If cmd = "i" Then
                    push(i)
                ElseIf cmd = "==" Then
                    ' For "==", "*" and "+" the pop order does not matter; the other binary
                    ' operators pop the right operand first, so "7 2 -" gives 5 and "7 2 >" gives
                    ' 1.
                    val1 = pop()
                    val2 = pop()
                    If val1 = val2 Then
                        push(1)
                    Else
                        push(0)
                    End If
                ElseIf cmd = ">" Then
                    val2 = pop()
                    val1 = pop()
                    If val1 > val2 Then
                        push(1)
                    Else
                        push(0)
                    End If
                ElseIf cmd = "<" Then
                    val2 = pop()
                    val1 = pop()
                    If val1 < val2 Then
                        push(1)
                    Else
                        push(0)
                    End If
                ElseIf cmd = "<=" Then
                    val2 = pop()
                    val1 = pop()
                    If val1 <= val2 Then
                        push(1)
                    Else
                        push(0)
                    End If
                ElseIf cmd = ">=" Then
                    val2 = pop()
                    val1 = pop()
                    If val1 >= val2 Then
                        push(1)
                    Else
                        push(0)
                    End If
                ElseIf cmd = "!=" Then
                    val2 = pop()
                    val1 = pop()
                    If val1 <> val2 Then
                        push(1)
                    Else
                        push(0)
                    End If
                ElseIf cmd = "&" Then
                    ' "&" and "|" work bitwise on the 32-bit values, e.g. "12 10 &" gives 8 and
                    ' "12 10 |" gives 14.
                    val2 = pop()
                    val1 = pop()
                    push(val1 And val2)
                ElseIf cmd = "|" Then
                    val2 = pop()
                    val1 = pop()
                    push(val1 Or val2)
                ElseIf cmd = "%" Then
                    val2 = pop()
                    val1 = pop()
                    ' Modulo by zero yields 0, as division does.
                    Try
                        tres = val1 Mod val2
                    Catch ex As Exception
                        tres = 0
                    End Try
                    push(tres)
                ElseIf cmd = "*" Then
                    val1 = pop()
                    val2 = pop()
                    push(val1 * val2)
                ElseIf cmd = "+" Then
                    val1 = pop()
                    val2 = pop()
                    push(val1 + val2)
                ElseIf cmd = "-" Then
                    val2 = pop()
                    val1 = pop()
                    push(val1 - val2)
                ElseIf cmd = "/" Then
                    val2 = pop()
                    val1 = pop()
                    Try
                        ' Integer division truncates, so "7 2 /" gives 3; a zero divisor is caught
                        ' and pushes 0.
                        tres = val1 \ val2
                    Catch ex As Exception
                        tres = 0
                    End Try
                    push(tres)
                ElseIf cmd = "key" Then
                    push(rkey)
                ElseIf cmd = "c" Then
                    push(Asc(kname.Substring(i, 1)))
                ElseIf isdigitrpn(Asc(tword.Substring(0, 1))) = 1 Then
                    push(CInt(Val(tword)))
                Else
                    ' An unknown word aborts the whole calculation with "00000".
                    Return ("00000")
                End If
                wnum = wnum + 1
            Loop
            ' The value left on top of the stack becomes key for the next character; an empty
            ' stack gives 0.
            rkey = pop()
        Next
        ' Keeps the low 16 bits, so the result is 0 to 65535 and always fits five digits; a
        ' negative key such as -1 becomes 65535. An empty name skips the loop and gives "00000".
        rkey = rkey And 65535
        kname = rkey.ToString.PadLeft(5, "0"c)
        Return (kname)
    End Function
    ''' <summary>
    ''' Returns 1 for codes 48 to 57, the ASCII digits "0" to "9", and 0 for any other code.
    ''' </summary>
    Public Function isdigitrpn(ByVal dat As Int32) As Int32
        If dat > 47 And dat < 58 Then
            Return (1)
        End If
        Return (0)
    End Function
    ''' <summary>
    ''' Stores the value only while fewer than 20 entries are held; a 21st push is dropped without
    ''' notice.
    ''' </summary>
    Private Sub push(ByVal tnum As Int32)
        If stackidx > 19 Then
            Return
        End If
        stackvals(stackidx) = tnum
        stackidx = stackidx + 1
    End Sub
    ''' <summary>
    ''' Returns 0 instead of failing on an empty stack, so an operator short of operands works on
    ''' zeros, e.g. "5 -" computes 0 - 5 = -5.
    ''' </summary>
    Private Function pop() As Int32
        If stackidx <= 0 Then
            Return (0)
        End If
        stackidx = stackidx - 1
        Return (stackvals(stackidx))
    End Function
    ''' <summary>
    ''' Returns what follows the last "\" or "/", e.g. "C:\a\b.txt" gives "b.txt" and "C:\a\" gives
    ''' ""; a name with no separator at all also gives "", and any runtime error lands on errexit
    ''' with the same result.
    ''' </summary>
    Public Function getfile(ByVal dat As String) As String
        Dim z As Int32
        Dim ch As String
        z = Len(dat)
        On Error GoTo errexit
        For i = z To 1 Step -1
            ch = Mid(dat, i, 1)
            If ch = "\" Or ch = "/" Then
                Return (Mid(dat, i + 1))
            End If
        Next
errexit:
        Return ("")
    End Function
    ''' <summary>
    ''' Returns the word-th (1-based) word of src, scanning from 1-based position startpos, where
    ''' each char of tokens is a delimiter and a word is a run of non-delimiters. The word goes to
    ''' dest and the return value is the 1-based position just past it: getword(1, "key 31 *", d, 2,
    ''' " ") sets d to "31" and returns 7, the position of the following space. Gives -1 for empty
    ''' src or tokens, startpos or word below 1, startpos past the end, or no such word.
    ''' </summary>
    Public Function getword(ByVal startpos As Int32, ByVal src As String, ByRef dest As String, ByVal word As Int32, ByVal tokens As String) As Int32
        Dim i As Int32
        Dim i1 As Int32
        Dim length1 As Integer = src.Length
        Dim length2 As Integer = tokens.Length
        If length1 = 0 Then Return (-1)
        If startpos < 1 Or word < 1 Then Return (-1)
        If startpos > length1 Then Return (-1)
        If length2 < 1 Then Return (-1)
        i = startpos - 1
        dest = ""
        ' Skips word - 1 words: first any delimiters before each one, then its chars up to the
        ' next delimiter.
        For i3 = 1 To word - 1
            i1 = 0
            While i1 < length2
                ' A delimiter match advances i and restarts the delimiter scan at i1 = 0; the loop
                ' ends when the char at i matches no delimiter.
                If src.Substring(i, 1) = tokens.Substring(i1, 1) Then
                    i = i + 1
                    i1 = 0
                Else : i1 = i1 + 1
                End If
            End While
            i1 = 0
            While Not (src.Substring(i, 1) = tokens.Substring(i1, 1))
                If i >= length1 Then
                    Return (-1)
                End If
                i1 = i1 + 1
                If i1 >= length2 Then
                    i = i + 1
                    i1 = 0
                    If i >= length1 Then
                        Return (-1)
                    End If
                End If
            End While
        Next

        ' Skips the delimiters in front of the wanted word; reaching the end of src here means
        ' there is no such word.
        i1 = 0
        While i1 < length2
            If src.Substring(i, 1) = tokens.Substring(i1, 1) Then
                i = i + 1
                If i >= length1 Then Return (-1)
                i1 = 0
            Else : i1 = i1 + 1
            End If
        End While
        i1 = 0
        ' Copies chars until one is a delimiter or src ends; i1 reaching length2 means the char at
        ' i matched no delimiter and belongs to the word.
        While Not (src.Substring(i, 1) = tokens.Substring(i1, 1))
            i1 = i1 + 1
            If i1 >= length2 Then
                dest = dest & src.Substring(i, 1)
                i = i + 1
                i1 = 0
            End If
            If i >= length1 Then Exit While
        End While
        ' An empty word counts as not found.
        If dest.Length = 0 Then Return (-1)
        Return (i + 1)
    End Function
    ''' <summary>
    ''' Writes tdat to tfilename, creating or overwriting it as UTF-8 text. Returns 1 on success, or
    ''' shows a message box and returns 0 when the file cannot be created; errors raised during the
    ''' write itself are not caught here.
    ''' </summary>
    Public Function savefile(ByVal tfilename As String, ByVal tdat As String) As Int32
        Dim s As System.IO.StreamWriter
        Try
            s = System.IO.File.CreateText(tfilename)
        Catch e As Exception
            MsgBox("Error writing file " & tfilename)
            Return (0)
        End Try
        s.Write(tdat)
        s.Close()
        Return (1)
    End Function
    ''' <summary>
    ''' Reads a text file line by line and rejoins the lines with vbCrLf after each one, so LF-only
    ''' files come back with CRLF endings and a trailing CRLF is added even when the file has none.
    ''' A missing or unopenable file gives "", as does an empty file, so callers cannot tell the two
    ''' apart.
    ''' </summary>
    Public Function loadfile(ByVal file As String) As String
        Dim sr As System.IO.StreamReader
        Dim lx As String
        On Error GoTo nofileexit
        sr = System.IO.File.OpenText(file)
        ' Only the open is guarded; after this point read errors propagate to the caller.
        On Error GoTo 0
        loadfile = ""
        While sr.Peek >= 0
            lx = sr.ReadLine
            loadfile = loadfile & lx & vbCrLf
        End While

        sr.Close()
        Exit Function
nofileexit:
        Return ("")
    End Function
    ''' <summary>
    ''' Returns 1 when the file can be opened for reading as text and 0 when the open fails for any
    ''' reason, such as a missing file, a lock or a bad path; the reader is closed at once.
    ''' </summary>
    Public Function checkfile(ByVal file As String) As Int32
        Dim sr As System.IO.StreamReader
        On Error GoTo nofileexit
        sr = System.IO.File.OpenText(file)
        sr.Close()
        Return (1)
nofileexit:
        Return (0)
    End Function
    ''' <summary>
    ''' Decides whether an implicit conversion from type id cnvfrom to cnvto may go ahead: 1 means
    ''' go ahead, 0 means rejected. cnvto = -1, equal types and pairs not listed return 1 without
    ''' consulting any setting. Otherwise the matching cnv setting rules: string to integer with
    ''' cnvSTRINGtoINT = 1 warns "String to Integer Conversion" and returns 1, with 2 reports an
    ''' error and returns 0.
    ''' </summary>
    Public Function docheckconversion(ByVal cnvfrom, ByVal cnvto) As Integer
        Dim fromto As Integer
        If cnvto = -1 Then Return (1)
        If cnvfrom = ctypestring And cnvto = ctypeint Then
            fromto = Module1.cSTRINGtoINT
        ElseIf cnvfrom = ctypestring And cnvto = ctypefloat Then
            fromto = Module1.cSTRINGtoFLOAT
        ElseIf cnvfrom = ctypefloat And cnvto = ctypeint Then
            fromto = Module1.cFLOATtoINT
        ElseIf cnvfrom = ctypefloat And cnvto = ctypestring Then
            fromto = Module1.cFLOATtoSTRING
        ElseIf cnvfrom = ctypeint And cnvto = ctypefloat Then
            fromto = Module1.cINTtoFLOAT
        ElseIf cnvfrom = ctypeint And cnvto = ctypestring Then
            fromto = Module1.cINTtoSTRING
        Else : Return (1)
        End If

        ' A setting outside 0 to 2 matches none of the branches and reaches the end of the
        ' function without a Return, which yields 0 with no message.
        Select Case fromto
            Case Module1.cSTRINGtoINT
                If cnvSTRINGtoINT = 0 Then
                    Return (1)
                ElseIf cnvSTRINGtoINT = 1 Then
                    swarn("String to Integer Conversion")
                    Return (1)
                ElseIf cnvSTRINGtoINT = 2 Then
                    serror("String to Integer Conversion Not Allowed")
                    Return (0)
                End If
            Case Module1.cSTRINGtoFLOAT
                If cnvSTRINGtoFLOAT = 0 Then
                    Return (1)
                ElseIf cnvSTRINGtoFLOAT = 1 Then
                    swarn("String to Single Conversion")
                    Return (1)
                ElseIf cnvSTRINGtoFLOAT = 2 Then
                    serror("String to Single Conversion Not Allowed")
                    Return (0)
                End If
            Case Module1.cFLOATtoINT
                If cnvFLOATtoINT = 0 Then
                    Return (1)
                ElseIf cnvFLOATtoINT = 1 Then
                    swarn("Single to Integer Conversion")
                    Return (1)
                ElseIf cnvFLOATtoINT = 2 Then
                    serror("Single to Integer Conversion Not Allowed")
                    Return (0)
                End If
            Case Module1.cFLOATtoSTRING
                If cnvFLOATtoSTRING = 0 Then
                    Return (1)
                ElseIf cnvFLOATtoSTRING = 1 Then
                    swarn("Single to String Conversion")
                    Return (1)
                ElseIf cnvFLOATtoSTRING = 2 Then
                    serror("Single to String Conversion Not Allowed")
                    Return (0)
                End If
            Case Module1.cINTtoFLOAT
                If cnvINTtoFLOAT = 0 Then
                    Return (1)
                ElseIf cnvINTtoFLOAT = 1 Then
                    swarn("Integer to Single Conversion")
                    Return (1)
                ElseIf cnvINTtoFLOAT = 2 Then
                    serror("Integer to Single Conversion Not Allowed")
                    Return (0)
                End If
            Case Module1.cINTtoSTRING
                If cnvINTtoSTRING = 0 Then
                    Return (1)
                ElseIf cnvINTtoSTRING = 1 Then
                    swarn("Integer to String Conversion")
                    Return (1)
                ElseIf cnvINTtoSTRING = 2 Then
                    serror("Integer to String Conversion Not Allowed")
                    Return (0)
                End If
        End Select
    End Function
    ''' <summary>
    ''' Maps a keyword, case-insensitively, to its numeric token code; several spellings share a
    ''' code, e.g. func, function and sub all give 18. A name that is unknown, or gated off by tered
    ''' or texpd, returns 0, and gated names also record an error through popupregcmd or
    ''' popupzpecmd.
    ''' </summary>
    Public Function look_up2(ByVal tdat As String) As Integer
        Dim tw As Int32
        Dim ch As String
        ch = LCase(tdat)
        If ch = "getargs" Then
            tw = 36
        ElseIf ch = "getargsint" Then
            tw = 37
        ElseIf ch = "getargsfloat" Then
            tw = 38
        ElseIf ch = "getargsstring" Then
            tw = 43
        ElseIf ch = "end" Then
            tw = 226
        ElseIf ch = "goto" Then
            tw = 2
        ElseIf ch = "gosub" Then
            tw = 5
        ElseIf ch = "func" Then
            tw = 18
        ElseIf ch = "function" Then
            tw = 18
        ElseIf ch = "sub" Then
            tw = 18
        ElseIf ch = "if" Then
            tw = 11
        ElseIf ch = "endif" Then
            tw = 252
        ElseIf ch = "dim" Then
            tw = 253
        ElseIf ch = "fdim" Then
            tw = 236
        ElseIf ch = "pause" Then
            tw = 8
        ElseIf ch = "return" Then
            tw = 6
        ElseIf ch = "peek" Then
            tw = 50
        ElseIf ch = "poke" Then
            tw = 51
        ElseIf ch = "branch" Then
            tw = 45
        ElseIf ch = "ongoto" Then
            tw = 45
        ElseIf ch = "ongosub" Then
            tw = 52
        ElseIf ch = "for" Then
            tw = 16
        ElseIf ch = "next" Then
            tw = 17
        ElseIf ch = "exit" Then
            tw = 19
        ElseIf ch = "endfunc" Then
            tw = 20
        ElseIf ch = "endfunction" Then
            tw = 20
        ElseIf ch = "endsub" Then
            tw = 20
        ElseIf ch = "const" Then
            tw = 254
        ElseIf ch = "strconst" Then
            tw = 256
        ElseIf ch = "global" Then
            tw = 249
        ElseIf ch = "strlookup" Then
            tw = 13
        ElseIf ch = "strlookdown" Then
            tw = 15
        ElseIf ch = "lookup" Then
            tw = 46
        ElseIf ch = "lookdown" Then
            tw = 47
        ElseIf ch = "arrayset" Then
            tw = 49
        ElseIf ch = "arrayget" Then
            tw = 48
        ElseIf ch = "gconst" Then
            tw = 250
        ElseIf ch = "gstrconst" Then
            tw = 257
        ElseIf ch = "nop" Then
            tw = 22
        ElseIf ch = "print" Then
            tw = 248
        ElseIf ch = "include" Then
            tw = 245
        ElseIf ch = "libs" Then
            tw = 255
        ElseIf ch = "priority" Then
            tw = 30
        ElseIf ch = "clearlocal" Then
            tw = 44
        ElseIf ch = "clearglobal" Then
            tw = 55
        ElseIf ch = "clearall" Then
            tw = 56
        ElseIf ch = "else" Then
            tw = 251
        ElseIf ch = "macro" Then
            tw = 239
        ElseIf ch = "args" Then
            tw = 24
        ElseIf ch = "bitget" Then
            tw = 124
        ElseIf ch = "bitset" Then
            tw = 123
        ElseIf ch = "inc" Then
            tw = 125
        ElseIf ch = "dec" Then
            tw = 126
        ElseIf ch = "getlabel" Then
            tw = 53
        ElseIf ch = "gettics" Then
            tw = 54
        ElseIf ch = "getms" Then
            tw = 54
        ElseIf ch = "convert" Then
            tw = 130
        ElseIf ch = "instr" Then
            tw = 60
        ElseIf ch = "left" Then
            tw = 62
        ElseIf ch = "right" Then
            tw = 63
        ElseIf ch = "getword" Then
            tw = 95
        ElseIf ch = "mid" Then
            tw = 61
        ElseIf ch = "replace" Then
            tw = 65
        ElseIf ch = "len" Then
            tw = 64
        ElseIf ch = "inputbox" Then
            tw = 59
        ElseIf ch = "msgbox" Then
            tw = 58
        ElseIf ch = "strif" Then
            tw = 66
        ElseIf ch = "strcmp" Then
            tw = 66
        ElseIf ch = "option" Then
            tw = 225
        ElseIf ch = "onerror" Then
            tw = 31
        ElseIf ch = "consolecls" Then
            tw = 3
        ElseIf ch = "random" Then
            tw = 57
        ElseIf ch = "abs" Then
            tw = 73
        ElseIf ch = "acos" Then
            tw = 74
        ElseIf ch = "asin" Then
            tw = 75
        ElseIf ch = "atan" Then
            tw = 76
        ElseIf ch = "atan2" Then
            tw = 77
        ElseIf ch = "ceiling" Then
            tw = 78
        ElseIf ch = "cos" Then
            tw = 79
        ElseIf ch = "cosh" Then
            tw = 80
        ElseIf ch = "exp" Then
            tw = 81
        ElseIf ch = "floor" Then
            tw = 82
        ElseIf ch = "log" Then
            tw = 83
        ElseIf ch = "log10" Then
            tw = 84
        ElseIf ch = "max" Then
            tw = 85
        ElseIf ch = "min" Then
            tw = 86
        ElseIf ch = "pow" Then
            tw = 87
        ElseIf ch = "round" Then
            tw = 88
        ElseIf ch = "sin" Then
            tw = 89
        ElseIf ch = "sinh" Then
            tw = 90
        ElseIf ch = "sqrt" Then
            tw = 93
        ElseIf ch = "tan" Then
            tw = 91
        ElseIf ch = "tanh" Then
            tw = 92
        ElseIf ch = "fix" Then
            tw = 134
        ElseIf ch = "format" Then
            tw = 42
        ElseIf ch = "comopen" Then
            tw = 500
        ElseIf ch = "comclose" Then
            tw = 501
        ElseIf ch = "combuff" Then
            tw = 502
        ElseIf ch = "combuffer" Then
            tw = 502
        ElseIf ch = "cominput" Then
            tw = 503
        ElseIf ch = "comerrors" Then
            tw = 504
        ElseIf ch = "comcts" Then
            tw = 505
        ElseIf ch = "comdsr" Then
            tw = 506
        ElseIf ch = "comstatus" Then
            tw = 507
        ElseIf ch = "comsettings" Then
            tw = 508
        ElseIf ch = "comdtr" Then
            tw = 509
        ElseIf ch = "comrts" Then
            tw = 510
        ElseIf ch = "comoutput" Then
            tw = 511
        ElseIf ch = "compurge" Then
            tw = 512
        ElseIf ch = "comwaitforbyte" Then
            tw = 513
        ElseIf ch = "comwaitforword" Then
            tw = 514
        ElseIf ch = "combgsuspend" Then
            tw = 515
        ElseIf ch = "comgetbyte" Then
            tw = 516
        ElseIf ch = "comnowait" Then
            tw = 12
        ElseIf ch = "iw" Then
            tw = 12
        ElseIf ch = "comsendnwaitbyte" Then
            tw = 518
        ElseIf ch = "comsendnwaitword" Then
            tw = 519
        ElseIf ch = "formscreenwidth" Then
            tw = 609
        ElseIf ch = "formscreenheight" Then
            tw = 610
        ElseIf ch = "comgetpacket" Then
            tw = 517
        ElseIf ch = "comgetvpacket" Then
            tw = 521
        ElseIf ch = "comgetidpacket" Then
            tw = 522
        ElseIf ch = "timer" Then
            tw = 135
        ElseIf ch = "timerclear" Then
            tw = 135
        ElseIf ch = "combreak" Then
            tw = 520
        ElseIf ch = "writebit" Then
            tw = 131
        ElseIf ch = "readbit" Then
            tw = 132
        ElseIf ch = "formupdateautoon" Then
            tw = 567
        ElseIf ch = "formupdateautooff" Then
            tw = 568
        ElseIf ch = "formupdate" Then
            tw = 569
        ElseIf ch = "filedialog" Then
            tw = 637
        ElseIf ch = "filefolderdelete" Then
            tw = 642
        ElseIf ch = "filefoldercreate" Then
            tw = 643
        ElseIf ch = "filefolderchange" Then
            tw = 644
        ElseIf ch = "filefoldercurrent" Then
            tw = 645
        ElseIf ch = "filefolderinfo" Then
            tw = 646
        ElseIf ch = "fileinfo" Then
            tw = 638
        ElseIf ch = "filepos" Then
            tw = 639
        Else
            ' With texpd = 0 these five names record an error and leave tw at 0; any other texpd
            ' gives them codes.
            If texpd = 0 Then
                If ch = "playsoundresource" Then
                    popupzpecmd("PlaySoundResource")
                ElseIf ch = "formloadbitmapresource" Then
                    popupzpecmd("FormLoadBitmapResource")
                ElseIf ch = "fileloadresource" Then
                    popupzpecmd("FileLoadResource")
                ElseIf ch = "formname" Then
                    popupzpecmd("FormName")
                ElseIf ch = "appargs" Then
                    popupzpecmd("AppArgs")
                End If
            Else
                If ch = "playsoundresource" Then
                    tw = 136
                ElseIf ch = "formloadbitmapresource" Then
                    tw = 613
                ElseIf ch = "fileloadresource" Then
                    tw = 647
                ElseIf ch = "formname" Then
                    tw = 74
                ElseIf ch = "appargs" Then
                    tw = 141
                End If
            End If

            If ch = "select" Then
                tw = 1108
            ElseIf ch = "endselect" Then
                tw = 113
            ElseIf ch = "case" Then
                tw = 111
            ElseIf ch = "caseelse" Then
                tw = 112
            ElseIf ch = "parsevalue" Then
                tw = 104
            ElseIf ch = "lower" Then
                tw = 97
            ElseIf ch = "upper" Then
                tw = 96
            ElseIf ch = "icaps" Then
                tw = 103
            ElseIf ch = "trim" Then
                tw = 98
            ElseIf ch = "trimend" Then
                tw = 99
            ElseIf ch = "trimstart" Then
                tw = 100
            ElseIf ch = "beginswith" Then
                tw = 101
            ElseIf ch = "endswith" Then
                tw = 102
            ElseIf ch = "overlay" Then
                tw = 106
            ElseIf ch = "insert" Then
                tw = 105
            ElseIf ch = "table" Then
                tw = 233
            ElseIf ch = "break" Then
                tw = 26
            ElseIf ch = "set" Then
                tw = 7
            ElseIf ch = "let" Then
                tw = 7
            ElseIf ch = "version" Then
                tw = 122
            ElseIf ch = "instructions" Then
                tw = 133
            ElseIf ch = "wild" Then
                ' Reached only when the name is none of select through wild; tered = 1 unlocks
                ' this group, otherwise the same names are reported as unavailable.
                tw = 129
            ElseIf tered = 1 Then
                If ch = "gpsdone" Then
                    tw = 525
                ElseIf ch = "gpsload" Then
                    tw = 526
                ElseIf ch = "gpsudate" Then
                    tw = 528
                ElseIf ch = "gpsutime" Then
                    tw = 527
                ElseIf ch = "gpslongitude" Then
                    tw = 530
                ElseIf ch = "gpslatitude" Then
                    tw = 529
                ElseIf ch = "gpslongitudehem" Then
                    tw = 531
                ElseIf ch = "gpslatitudehem" Then
                    tw = 532
                ElseIf ch = "gpsdate" Then
                    tw = 534
                ElseIf ch = "gpstime" Then
                    tw = 533
                ElseIf ch = "gpssatellites" Then
                    tw = 535
                ElseIf ch = "gpsaltitude" Then
                    tw = 536
                ElseIf ch = "gpscourse" Then
                    tw = 537
                ElseIf ch = "gpsspeed" Then
                    tw = 538
                ElseIf ch = "gpsunitlat" Then
                    tw = 539
                ElseIf ch = "gpsunitlong" Then
                    tw = 540
                ElseIf ch = "gpslongitudedec" Then
                    tw = 542
                ElseIf ch = "gpslatitudedec" Then
                    tw = 541
                ElseIf ch = "gpscalcdist" Then
                    tw = 543
                ElseIf ch = "console" Then
                    tw = 9
                ElseIf ch = "platform" Then
                    tw = 94
                ElseIf ch = "cursor" Then
                    tw = 29
                ElseIf ch = "runapp" Then
                    tw = 10
                ElseIf ch = "calcrpn" Then
                    tw = 114
                ElseIf ch = "getowner" Then
                    tw = 115
                End If
            Else
                If ch = "gpsdone" Then
                    popupregcmd("GPSDone")
                ElseIf ch = "gpsload" Then
                    popupregcmd("GPSLoad")
                ElseIf ch = "gpsudate" Then
                    popupregcmd("GPSUDate")
                ElseIf ch = "gpsutime" Then
                    popupregcmd("GPSUTime")
                ElseIf ch = "gpslongitude" Then
                    popupregcmd("GPSLongitude")
                ElseIf ch = "gpslatitude" Then
                    popupregcmd("GPSLatitude")
                ElseIf ch = "gpslongitudehem" Then
                    popupregcmd("GPSLongitudeHem")
                ElseIf ch = "gpslatitudehem" Then
                    popupregcmd("GPSLatitudeHem")
                ElseIf ch = "gpsdate" Then
                    popupregcmd("GPSDate")
                ElseIf ch = "gpstime" Then
                    popupregcmd("GPSTime")
                ElseIf ch = "gpssatellites" Then
                    popupregcmd("GPSSatellites")
                ElseIf ch = "gpsaltitude" Then
                    popupregcmd("GPSAltitude")
                ElseIf ch = "gpscourse" Then
                    popupregcmd("GPSCourse")
                ElseIf ch = "gpsspeed" Then
                    popupregcmd("GPSSpeed")
                ElseIf ch = "gpsunitlat" Then
                    popupregcmd("GPSUnitLat")
                ElseIf ch = "gpsunitlong" Then
                    popupregcmd("GPSUnitLong")
                ElseIf ch = "gpslongitudedec" Then
                    popupregcmd("GPSLongitudeDec")
                ElseIf ch = "gpslatitudedec" Then
                    popupregcmd("GPSLatitudeDex")
                ElseIf ch = "gpscalcdist" Then
                    popupregcmd("GPSCalcdist")
                ElseIf ch = "console" Then
                    popupregcmd("Console")
                ElseIf ch = "platform" Then
                    popupregcmd("Platform")
                ElseIf ch = "cursor" Then
                    popupregcmd("Cursor")
                ElseIf ch = "runapp" Then
                    popupregcmd("RunApp")
                ElseIf ch = "calcrpn" Then
                    popupregcmd("CalcRPN")
                ElseIf ch = "getowner" Then
                    popupregcmd("GetOwner")
                End If

            End If
            ' Basic form names are always available; the bitmap, polygon, text-size, registry and
            ' clipboard names after them need tered = 1.
            If ch = "formtextbox" Then
                tw = 555
            ElseIf ch = "formlabel" Then
                tw = 554
            ElseIf ch = "formbutton" Then
                tw = 550
            ElseIf ch = "formallbuttons" Then
                tw = 596
            ElseIf ch = "formprint" Then
                tw = 556
            ElseIf ch = "formbgcolor" Then
                tw = 557
            ElseIf ch = "formtextcolor" Then
                tw = 558
            ElseIf ch = "formfont" Then
                tw = 559
            ElseIf ch = "formcls" Then
                tw = 552
            ElseIf ch = "formnew" Then
                tw = 553
            ElseIf ch = "formline" Then
                tw = 560
            ElseIf ch = "formrect" Then
                tw = 561
            ElseIf ch = "formrectangle" Then
                tw = 561
            ElseIf ch = "formfillrectangle" Then
                tw = 562
            ElseIf ch = "formfillrect" Then
                tw = 562
            ElseIf ch = "formellipse" Then
                tw = 563
            ElseIf ch = "formfillellipse" Then
                tw = 564
            ElseIf ch = "formpen" Then
                tw = 565
            ElseIf ch = "formbrush" Then
                tw = 566
            ElseIf ch = "formsettings" Then
                tw = 581
            ElseIf ch = "formdrawtext" Then
                tw = 570
            ElseIf ch = "formtextboxselection" Then
                tw = 600
            ElseIf tered = 1 Then
                If ch = "formloadbitmap" Then
                    tw = 571
                ElseIf ch = "formdrawbitmap" Then
                    tw = 572
                ElseIf ch = "formbitmapcolor" Then
                    tw = 573
                ElseIf ch = "formbitmapcolorclear" Then
                    tw = 574
                ElseIf ch = "formbitmapsource" Then
                    tw = 575
                ElseIf ch = "formbitmaptarget" Then
                    tw = 576
                ElseIf ch = "formupdatebitmap" Then
                    tw = 580
                ElseIf ch = "formmenu" Then
                    tw = 582
                ElseIf ch = "bitmapdrawbitmap" Then
                    tw = 583
                ElseIf ch = "bitmapline" Then
                    tw = 584
                ElseIf ch = "bitmaprectangle" Then
                    tw = 585
                ElseIf ch = "bitmaprect" Then
                    tw = 585
                ElseIf ch = "bitmapfillrectangle" Then
                    tw = 586
                ElseIf ch = "bitmapfillrect" Then
                    tw = 586
                ElseIf ch = "bitmapellipse" Then
                    tw = 587
                ElseIf ch = "bitmapfillellipse" Then
                    tw = 588
                ElseIf ch = "bitmapdrawtext" Then
                    tw = 589
                ElseIf ch = "formcreatebitmap" Then
                    tw = 590
                ElseIf ch = "formbitmapfill" Then
                    tw = 591
                ElseIf ch = "formbitmapsave" Then
                    tw = 599
                ElseIf ch = "formcreatepoly" Then
                    tw = 601
                ElseIf ch = "formaddpoint" Then
                    tw = 602
                ElseIf ch = "formdrawpoly" Then
                    tw = 603
                ElseIf ch = "formdrawfillpoly" Then
                    tw = 604
                ElseIf ch = "bitmapdrawpoly" Then
                    tw = 605
                ElseIf ch = "bitmapdrawfillpoly" Then
                    tw = 606
                ElseIf ch = "formpolypen" Then
                    tw = 607
                ElseIf ch = "formpolybrush" Then
                    tw = 608
                ElseIf ch = "formtextwidth" Then
                    tw = 611
                ElseIf ch = "formtextheight" Then
                    tw = 612
                ElseIf ch = "regcreatekey" Then
                    tw = 680
                ElseIf ch = "regdeletekey" Then
                    tw = 681
                ElseIf ch = "reggetvalue" Then
                    tw = 683
                ElseIf ch = "regsetvalue" Then
                    tw = 682
                ElseIf ch = "regdeletevalue" Then
                    tw = 684
                ElseIf ch = "clipset" Then
                    tw = 127
                ElseIf ch = "clipget" Then
                    tw = 128
                End If
            Else
                If ch = "formloadbitmap" Then
                    popupregcmd("FormLoadBitmap")
                ElseIf ch = "formdrawbitmap" Then
                    popupregcmd("FormDrawBitmap")
                ElseIf ch = "formbitmapcolor" Then
                    popupregcmd("FormBitMapColor")
                ElseIf ch = "formbitmapcolorclear" Then
                    popupregcmd("FormBitmapColorClear")
                ElseIf ch = "formbitmapsource" Then
                    popupregcmd("FormBitmapSource")
                ElseIf ch = "formbitmaptarget" Then
                    popupregcmd("FormUpdateTarget")
                ElseIf ch = "formupdatebitmap" Then
                    popupregcmd("FormUpdateBitmap")
                ElseIf ch = "formmenu" Then
                    popupregcmd("FormMenu")
                ElseIf ch = "bitmapdrawbitmap" Then
                    popupregcmd("BitMapDrawBitMap")
                ElseIf ch = "bitmapline" Then
                    popupregcmd("BitMapLine")
                ElseIf ch = "bitmaprectangle" Then
                    popupregcmd("BitMapRectangle")
                ElseIf ch = "bitmaprect" Then
                    popupregcmd("BitMapRect")
                ElseIf ch = "bitmapfillrectangle" Then
                    popupregcmd("BitMapFillRectangle")
                ElseIf ch = "bitmapfillrect" Then
                    popupregcmd("BitMapFillRect")
                ElseIf ch = "bitmapellipse" Then
                    popupregcmd("BitMapEllipse")
                ElseIf ch = "bitmapfillellipse" Then
                    popupregcmd("BitMapFillEllipse")
                ElseIf ch = "bitmapdrawtext" Then
                    popupregcmd("BitMapDrawText")
                ElseIf ch = "formcreatebitmap" Then
                    popupregcmd("FormCreateBitMap")
                ElseIf ch = "formbitmapfill" Then
                    popupregcmd("FormBitMapFill")
                ElseIf ch = "formbitmapsave" Then
                    popupregcmd("FormBitmapSave")
                ElseIf ch = "formcreatepoly" Then
                    popupregcmd("FormCreatePoly")
                ElseIf ch = "formaddpoint" Then
                    popupregcmd("FormAddPoint")
                ElseIf ch = "formdrawpoly" Then
                    popupregcmd("FormDrawPoly")
                ElseIf ch = "formdrawfillpoly" Then
                    popupregcmd("FormDrawFillPoly")
                ElseIf ch = "bitmapdrawpoly" Then
                    popupregcmd("BitmapDrawPoly")
                ElseIf ch = "bitmapdrawfillpoly" Then
                    popupregcmd("BitMapDrawFillPoly")
                ElseIf ch = "formpolypen" Then
                    popupregcmd("FormPolyPen")
                ElseIf ch = "formpolybrush" Then
                    popupregcmd("FormPolyBrush")
                ElseIf ch = "formtextwidth" Then
                    popupregcmd("FormTextWidth")
                ElseIf ch = "formtextheight" Then
                    popupregcmd("FormTextHeight")
                ElseIf ch = "regcreatekey" Then
                    popupregcmd("RegCreateKey")
                ElseIf ch = "regdeletekey" Then
                    popupregcmd("RegDeleteKey")
                ElseIf ch = "reggetvalue" Then
                    popupregcmd("RegGetValue")
                ElseIf ch = "regsetvalue" Then
                    popupregcmd("RegSetValue")
                ElseIf ch = "regdeletevalue" Then
                    popupregcmd("RegDeleteValue")
                ElseIf ch = "clipset" Then
                    popupregcmd("ClipSet")
                ElseIf ch = "clipget" Then
                    popupregcmd("ClipGet")
                End If
            End If
            ' Mouse, timing, sound, file and key names here are ungated; names matched by none of
            ' them fall through to the socket, date/time, file-operation and KRDB groups.
            If ch = "formmousedown" Then
                tw = 577
            ElseIf ch = "formmousex" Then
                tw = 578
            ElseIf ch = "formmousey" Then
                tw = 579
            ElseIf ch = "formcurmousex" Then
                tw = 592
            ElseIf ch = "formcurmousey" Then
                tw = 593
            ElseIf ch = "formmouseup" Then
                tw = 594
            ElseIf ch = "formmousemove" Then
                tw = 595
            ElseIf ch = "doevents" Then
                tw = 107
            ElseIf ch = "sleep" Then
                tw = 41
            ElseIf ch = "playsound" Then
                tw = 4
            ElseIf ch = "fileopen" Then
                tw = 620
            ElseIf ch = "fileclose" Then
                tw = 621
            ElseIf ch = "filereadline" Then
                tw = 623
            ElseIf ch = "filewriteline" Then
                tw = 622
            ElseIf ch = "fileeof" Then
                tw = 624
            ElseIf ch = "filepeek" Then
                tw = 625
            ElseIf ch = "fileseek" Then
                tw = 626
            ElseIf ch = "fileread" Then
                tw = 627
            ElseIf ch = "filereadfile" Then
                tw = 635
            ElseIf ch = "filewritefile" Then
                tw = 636
            ElseIf ch = "filewrite" Then
                tw = 628
            ElseIf ch = "filequickload" Then
                tw = 629
            ElseIf ch = "filequicksave" Then
                tw = 630
            ElseIf ch = "filequickadd" Then
                tw = 631
            ElseIf ch = "filequicksaveall" Then
                tw = 640
            ElseIf ch = "filequickloadall" Then
                tw = 641
            ElseIf ch = "keystate" Then
                tw = 116
            ElseIf ch = "keydown" Then
                tw = 117
            ElseIf ch = "settime" Then
                tw = 118
            ElseIf ch = "setdate" Then
                tw = 119
            ElseIf ch = "keyregister" Then
                tw = 120
            ElseIf ch = "keyunregister" Then
                tw = 121
            ElseIf ch = "tofloat" Then
                tw = 139
            ElseIf ch = "fromfloat" Then
                tw = 140
            Else
                ' Socket names and the FormRes/FormPos spellings need tered = 1.
                If tered = 1 Then
                    If ch = "socketconnect" Then
                        tw = 660
                    ElseIf ch = "socketclose" Then
                        tw = 662
                    ElseIf ch = "socketdata" Then
                        tw = 663
                    ElseIf ch = "socketoutput" Then
                        tw = 664
                    ElseIf ch = "socketlisten" Then
                        tw = 661
                    ElseIf ch = "socketerror" Then
                        tw = 665
                    ElseIf ch = "socketstate" Then
                        tw = 666
                    ElseIf ch = "socketgetbyte" Then
                        tw = 671
                    ElseIf ch = "socketbuff" Then
                        tw = 667
                    ElseIf ch = "socketbuffer" Then
                        tw = 667
                    ElseIf ch = "socketinput" Then
                        tw = 668
                    ElseIf ch = "socketclearerror" Then
                        tw = 669
                    ElseIf ch = "socketquickcheck" Then
                        tw = 670
                    ElseIf ch = "formres" Then
                        tw = 597
                    ElseIf ch = "formresolution" Then
                        tw = 597
                    ElseIf ch = "formpos" Then
                        tw = 598
                    ElseIf ch = "formposition" Then
                        tw = 598
                    End If
                Else
                    If ch = "socketconnect" Then
                        popupregcmd("SocketConnect")
                    ElseIf ch = "socketclose" Then
                        popupregcmd("SocketClose")
                    ElseIf ch = "socketdata" Then
                        popupregcmd("SocketStat")
                    ElseIf ch = "socketoutput" Then
                        popupregcmd("SocketOutput")
                    ElseIf ch = "socketlisten" Then
                        popupregcmd("SocketListen")
                    ElseIf ch = "socketerror" Then
                        popupregcmd("SocketError")
                    ElseIf ch = "socketstate" Then
                        popupregcmd("SocketState")
                    ElseIf ch = "socketbuff" Then
                        popupregcmd("SocketBuff")
                    ElseIf ch = "socketbuffer" Then
                        popupregcmd("SocketBuffer")
                    ElseIf ch = "socketinput" Then
                        popupregcmd("SocketInput")
                    ElseIf ch = "socketgetbyte" Then
                        popupregcmd("SocketGetByte")
                    ElseIf ch = "socketclearerror" Then
                        popupregcmd("SocketClearError")
                    ElseIf ch = "socketquickcheck" Then
                        popupregcmd("SocketQuickCheck")
                    ElseIf ch = "formres" Then
                        popupregcmd("FormRes")
                    ElseIf ch = "formresolution" Then
                        popupregcmd("FormResolution")
                    ElseIf ch = "formpos" Then
                        popupregcmd("FormPos")
                    ElseIf ch = "formposition" Then
                        popupregcmd("FormPosition")
                    End If
                End If
                ' GetTime and GetDate use the same tered gate; this test runs for every name that
                ' reached this branch.
                If tered = 1 Then
                    If ch = "gettime" Then
                        tw = 28
                    ElseIf ch = "getdate" Then
                        tw = 27
                    End If
                Else
                    If ch = "gettime" Then
                        popupregcmd("GetTime")
                    ElseIf ch = "getdate" Then
                        popupregcmd("GetDate")
                    End If
                End If
                ' FileDelete, FileMove and FileCopy are always available; only other names go on
                ' to the KRDB and ColorBox groups.
                If ch = "filedelete" Then
                    tw = 632
                ElseIf ch = "filemove" Then
                    tw = 633
                ElseIf ch = "filecopy" Then
                    tw = 634
                Else
                    If tered = 1 Then
                        If ch = "krdbopen" Then
                            tw = 650
                        ElseIf ch = "krdbclose" Then
                            tw = 651
                        ElseIf ch = "krdbaddfield" Then
                            tw = 652
                        ElseIf ch = "krdbreadrecord" Then
                            tw = 655
                        ElseIf ch = "krdbwriterecord" Then
                            tw = 656
                        ElseIf ch = "krdbgetfield" Then
                            tw = 657
                        ElseIf ch = "krdbsetfield" Then
                            tw = 658
                        ElseIf ch = "krdbrecords" Then
                            tw = 653
                        ElseIf ch = "krdbaddrecord" Then
                            tw = 654
                        ElseIf ch = "krdbresetfields" Then
                            tw = 659
                        End If
                    Else
                        If ch = "krdbopen" Then
                            popupregcmd("KRDBOpen")
                        ElseIf ch = "krdbclose" Then
                            popupregcmd("KRDBClose")
                        ElseIf ch = "krdbaddfield" Then
                            popupregcmd("KRDBAddField")
                        ElseIf ch = "krdbreadrecord" Then
                            popupregcmd("KRDBReadRecord")
                        ElseIf ch = "krdbwriterecord" Then
                            popupregcmd("KRDBWriteRecord")
                        ElseIf ch = "krdbgetfield" Then
                            popupregcmd("KRDBGetField")
                        ElseIf ch = "krdbsetfield" Then
                            popupregcmd("KRDBSetField")
                        ElseIf ch = "krdbrecords" Then
                            popupregcmd("KRDBRecords")
                        ElseIf ch = "krdbaddrecord" Then
                            popupregcmd("KRDBAddRecord")
                        ElseIf ch = "krdbresetfields" Then
                            popupregcmd("KRDBResetFields")
                        End If
                    End If
                    ' ColorBox, AppInfo and Fuzzy follow the texpd gate rather than tered.
                    If texpd = 0 Then
                        If ch = "colorbox" Then
                            popupzpecmd("ColorBox")
                        ElseIf ch = "appinfo" Then
                            popupzpecmd("AppInfo")
                        ElseIf ch = "fuzzy" Then
                            popupzpecmd("Fuzzy")
                        End If
                    Else
                        If ch = "colorbox" Then
                            tw = 137
                        ElseIf ch = "appinfo" Then
                            tw = 138
                        ElseIf ch = "fuzzy" Then
                            tw = 142
                        End If
                    End If
                End If
            End If
        End If
        ' tw starts at 0, so a name matched by no group returns 0.
        Return (tw)
    End Function
    Public Sub popupcmd(ByVal tstr As String)
        Exit Sub

    End Sub
    ''' <summary>
    ''' Records tcmd as an error through serror, with a fixed suffix naming a platform where the
    ''' command does not exist.
    ''' </summary>
    Public Sub popupxcmd(ByVal tcmd As String)
        serror(tcmd & " is not available on Pocket PC")
    End Sub
    ''' <summary>
    ''' Records tcmd as an error through serror with a fixed "not available" suffix; look_up2 calls
    ''' it for names gated by tered.
    ''' </summary>
    Public Sub popupregcmd(ByVal tcmd As String)
        serror(tcmd & " is not available in the demo")
    End Sub
    ''' <summary>
    ''' Records tcmd as an error through serror; look_up2 calls it for names gated by texpd.
    ''' </summary>
    Public Sub popupzpecmd(ByVal tcmd As String)
        serror(tcmd & " is only available with the ZPe Option")
    End Sub
    ''' <summary>
    ''' Records an error: clears eflag, beeps, stores the message with mainobj's codefile and
    ''' codeloc in GErrtext, GErrfile and Gerrloc, and passes a formatted line to winfo. E.g.
    ''' message "X" at file 2, location 15 becomes "!!! ERROR !!! &lt; X &gt; (--&gt;2 15&lt;--)".
    ''' Each later error overwrites the stored values.
    ''' </summary>
    Public Sub serror(ByVal dat As String, Optional ByVal teropos As Long = 0)
        eflag = False
        Beep()
        GErrtext = dat
        GErrfile = mainobj.codefile
        Gerrloc = mainobj.codeloc
        winfo("!!! ERROR !!! < " & dat & " > (-->" & mainobj.codefile.ToString & " " & mainobj.codeloc.ToString & "<--)")
    End Sub
    ''' <summary>
    ''' Formats a warning the same way as serror but only hands it to winfo: no beep, and eflag and
    ''' the stored error fields stay untouched.
    ''' </summary>
    Public Sub swarn(ByVal dat As String)
        winfo("!!! WARNING !!! < " & dat & " > (-->" & mainobj.codefile.ToString & " " & mainobj.codeloc.ToString & "<--)")
    End Sub

    Public Sub winfo(ByVal dat As String)

    End Sub
End Module
