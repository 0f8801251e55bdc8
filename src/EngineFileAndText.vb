' Implements the engine's file, folder, error-mode and string built-ins. Every Public routine
' except cvthttp reads its operands from the running program's code through curprog.getcodeinc,
' getvalue and getstringvalue, in a fixed order. runfile2 handles file opcodes over the shared
' FileIO table, where a slot's Status records what it holds: 0 closed, 1 a text reader, 2 a text
' writer, 3 a binary reader and writer over one stream. Stream opcodes act only on a slot opened
' by fopen, while the whole-file helpers open and close their own writer within one call. The
' string functions wrap VB runtime calls in Try blocks that turn exceptions into an empty, zero or
' unchanged result, and rungetword keeps its scan position in the module field w between calls.
Imports System.IO
Partial Module Engine
    ''' <summary>
    ''' Scan position shared by successive rungetword calls: a call whose start is 0 or less resumes
    ''' from where the previous getword call left it.
    ''' </summary>
    Dim w As Integer
    ''' <summary>
    ''' Reads one opcode word and runs that file or folder operation; stream opcodes then read a
    ''' stream id naming a FileIO slot. Most failures are caught and reported as 0, or -1 for the
    ''' peek, seek, read and position queries. Any case that leaves the Select without a Return
    ''' yields runfile2's default of 0.
    ''' </summary>
    Public Function runfile2(ByVal curprog As EngineObj.progdef) As Integer
        Dim tint As Integer
        Dim ch As Byte
        tint = curprog.getcodeinc
        Select Case tint
            Case tFILEOPEN    'fopen
                ' Operands are read as stream id, path, then mode, all before any early return, so
                ' every operand is consumed even when the call bails out.
                Dim streamid As Integer = curprog.getcodeinc
                Dim str1 As String = getstringvalue(curprog, 0)
                str1 = procpath(str1)
                Dim amode As Integer = curprog.getcodeinc
                ' The slot object is created on first use and kept after close, so later opens
                ' reuse it. A slot that already holds an open stream is left as is, and the call
                ' still reports 1.
                If FileIO(streamid) Is Nothing Then FileIO(streamid) = New FileIODef
                If FileIO(streamid).Status > 0 Then Return 1

                Select Case amode
                    Case tFileModeOpen  'open for read
                        Try
                            ' OpenText fails if the file is missing; the catch reports 0 and
                            ' leaves Status unchanged, so the slot stays closed.
                            FileIO(streamid).SR = System.IO.File.OpenText(str1)
                            FileIO(streamid).Status = 1
                            runfile2 = 1
                        Catch
                            runfile2 = 0
                        End Try

                    Case tFileModeCreate  'open for write(new file)
                        Try
                            ' CreateText truncates an existing file or creates a new one.
                            FileIO(streamid).SW = System.IO.File.CreateText(str1)
                            FileIO(streamid).Status = 2
                            runfile2 = 1
                        Catch
                            runfile2 = 0
                        End Try
                    Case tFileModeAppend  'open for write(append)
                        Try
                            ' AppendText creates the file if it is missing and places writes at
                            ' its end.
                            FileIO(streamid).SW = System.IO.File.AppendText(str1)
                            FileIO(streamid).Status = 2
                            runfile2 = 1
                        Catch
                            runfile2 = 0
                        End Try
                    ' Plain binary read and write modes open nothing, leave Status unchanged and
                    ' return 0.
                    Case tFileModeRead  'read binary
                        'do nothing
                    Case tFileModeWrite  'write binary
                        'do nothing
                    Case tFileModeBinaryOpen  'read-write in non-destructive mode (BROKEN???)
                        Try
                            FileIO(streamid).ST = System.IO.File.Open(str1, System.IO.FileMode.Open)
                            ' Reader and writer wrap the same FileStream, so reads and writes
                            ' share one position, which fseek moves and fposition reports.
                            FileIO(streamid).BR = New BinaryReader(FileIO(streamid).ST)
                            FileIO(streamid).BW = New BinaryWriter(FileIO(streamid).ST)
                            FileIO(streamid).Status = 3
                            runfile2 = 1
                        Catch
                            runfile2 = 0
                        End Try
                    Case tFileModeBinaryCreate  'create RW file (destructive)
                        Try
                            ' FileMode.Create empties an existing file, unlike the Open mode
                            ' above, which needs the file to exist.
                            FileIO(streamid).ST = System.IO.File.Open(str1, System.IO.FileMode.Create)
                            FileIO(streamid).BR = New BinaryReader(FileIO(streamid).ST)
                            FileIO(streamid).BW = New BinaryWriter(FileIO(streamid).ST)
                            FileIO(streamid).Status = 3
                            runfile2 = 1
                        Catch
                            runfile2 = 0
                        End Try
                    Case tFileModeBinaryAppend  'open RW file in append mode
                        Try
                            FileIO(streamid).ST = System.IO.File.Open(str1, System.IO.FileMode.OpenOrCreate)
                            ' OpenOrCreate starts at offset 0, so this seek moves to the end;
                            ' reads from here hit end of file until fseek moves back.
                            FileIO(streamid).ST.Seek(0, SeekOrigin.End)
                            FileIO(streamid).BR = New BinaryReader(FileIO(streamid).ST)
                            FileIO(streamid).BW = New BinaryWriter(FileIO(streamid).ST)
                            FileIO(streamid).Status = 3
                            runfile2 = 1
                        Catch
                            runfile2 = 0
                        End Try
                End Select
            Case tFILECLOSE    'fclose
                ' A closed slot (Status 0) leaves the Select and returns 0; an open one is closed
                ' according to its Status and reports 1.
                Dim streamid As Integer = curprog.getcodeinc

                If FileIO(streamid) Is Nothing Then
                    Return 0    'already closed/not open
                End If
                If FileIO(streamid).Status = 0 Then Exit Select
                If FileIO(streamid).Status = 1 Then
                    Try
                        FileIO(streamid).SR.Close()
                    Catch
                    End Try
                End If
                If FileIO(streamid).Status = 2 Then
                    Try
                        FileIO(streamid).SW.Flush()
                        FileIO(streamid).SW.Close()
                    Catch
                    End Try
                End If
                If FileIO(streamid).Status = 3 Then
                    ' The writer is flushed before the reader and the shared stream are closed, so
                    ' buffered bytes reach the file.
                    FileIO(streamid).BW.Flush()
                    FileIO(streamid).BW.Close()
                    FileIO(streamid).BR.Close()
                    FileIO(streamid).ST.Close()
                    FileIO(streamid).Status = 0
                End If
                ' Status goes back to 0 whatever the branch above did, so the slot can be opened
                ' again.
                FileIO(streamid).Status = 0
                Return 1
            Case tFILEWRITELINE    'fwrite
                ' Only a slot open for text writing (Status 2) gets the line, with a line
                ' terminator added; any existing slot reports 1, even when nothing was written.
                Dim streamid As Integer = curprog.getcodeinc
                Dim outstr As String = getstringvalue(curprog, 0)

                If FileIO(streamid) Is Nothing Then
                    Return 0
                End If
                If FileIO(streamid).Status = 2 Then
                    Try
                        FileIO(streamid).SW.WriteLine(outstr)
                    Catch
                    End Try
                End If

                Return 1
            Case tFILEEOF    'feof
                ' Returns 1 at end of data and 0 otherwise, including for a slot that is closed or
                ' open only for writing.
                Dim streamid As Integer = curprog.getcodeinc
                Dim t As Integer


                If FileIO(streamid) Is Nothing Then
                    Return 0
                End If
                If FileIO(streamid).Status = 1 Then
                    t = FileIO(streamid).SR.Peek
                    If t = -1 Then Return 1 Else Return 0
                End If
                If FileIO(streamid).Status = 3 Then
                    Try
                        ' PeekChar decodes one character without consuming it and gives -1 at end
                        ' of stream; any exception it raises counts as not at end.
                        t = FileIO(streamid).BR.PeekChar
                        If t = -1 Then
                            runfile2 = 1
                        Else
                            runfile2 = 0
                        End If
                    Catch
                        runfile2 = 0
                    End Try
                Else
                    Return 0
                End If

            Case tFILEPEEK    'fpeek
                ' Returns the next character code without consuming it. It returns -1 at end of
                ' data, for a missing slot, or for a slot not open for reading.
                Dim streamid As Integer = curprog.getcodeinc

                If FileIO(streamid) Is Nothing Then
                    Return -1
                End If
                If FileIO(streamid).Status = 1 Then
                    Return FileIO(streamid).SR.Peek
                End If
                If FileIO(streamid).Status = 3 Then
                    Return FileIO(streamid).BR.PeekChar
                End If
                Return -1
            Case tFILESEEK    'fseek
                ' The target is an absolute offset from the start of the file. Any existing slot
                ' returns 0, including a closed one, which leaves the Select.
                Dim streamid As Integer = curprog.getcodeinc
                Dim loc As Integer = getvalue(curprog, 0)

                If FileIO(streamid) Is Nothing Then Return -1
                If FileIO(streamid).Status = 0 Then Exit Select
                If FileIO(streamid).Status = 1 Then
                    FileIO(streamid).SR.BaseStream.Seek(loc, SeekOrigin.Begin)
                    ' StreamReader keeps characters it read ahead from the old position;
                    ' discarding them makes the next read start at loc.
                    FileIO(streamid).SR.DiscardBufferedData()
                End If
                If FileIO(streamid).Status = 2 Then
                    FileIO(streamid).SW.BaseStream.Seek(loc, SeekOrigin.Begin)
                End If
                If FileIO(streamid).Status = 3 Then
                    ' BW.BaseStream is the same stream BR reads from, so this moves both.
                    FileIO(streamid).BW.BaseStream.Seek(loc, IO.SeekOrigin.Begin)
                End If
                Return 0
            Case tFILEREAD    'fread
                ' Text mode returns a character code, or -1 at end. Binary mode returns one byte
                ' from 0 to 255, or -1 once ReadByte throws at end of stream.
                Dim streamid As Integer = curprog.getcodeinc
                Dim t As Integer

                If FileIO(streamid) Is Nothing Then
                    Return -1
                End If
                If FileIO(streamid).Status = 1 Then
                    Try
                        ' If Read throws, t keeps its initial 0, and that is what is returned.
                        t = FileIO(streamid).SR.Read
                    Catch
                    End Try
                    Return t
                End If
                If FileIO(streamid).Status = 3 Then
                    Try
                        t = FileIO(streamid).BR.ReadByte
                    Catch
                        t = -1
                    End Try
                    Return t
                End If
                Return -1
            Case tFILEWRITE    'fwriteb
                ' Writes the string with no line terminator, and returns 0 on every path.
                Dim streamid As Integer = curprog.getcodeinc
                Dim outstr As String = getstringvalue(curprog, 0)

                ' An empty string becomes a single NUL character, so one character or byte is
                ' still written.
                If outstr = "" Then outstr = vbNullChar

                If FileIO(streamid) Is Nothing Then
                    Return 0
                End If
                If FileIO(streamid).Status = 2 Then
                    Try
                        FileIO(streamid).SW.Write(outstr)
                    Catch
                    End Try
                End If
                If FileIO(streamid).Status = 3 Then
                    Try
                        Dim i As Integer
                        For i = 1 To Len(outstr)
                            ' Each character becomes one byte through its Asc code, so "A" writes
                            ' byte 65. If Asc yields a code above 255, CByte throws, and the catch
                            ' keeps the bytes already written and drops the rest.
                            ch = CByte(Asc(Mid$(outstr, i, 1)))
                            FileIO(streamid).BW.Write(ch)
                        Next
                    Catch
                    End Try
                End If
                Return 0
            Case tFILEWRITEFILE    'fwriteln
                Dim streamid As Integer = curprog.getcodeinc
                ' Behaves like the previous case. Len and Length agree here because the empty
                ' check has already replaced Nothing, and neither mode appends a line terminator.
                Dim outstr As String = getstringvalue(curprog, 0)

                If outstr = "" Then outstr = vbNullChar

                If FileIO(streamid) Is Nothing Then
                    Return 0
                End If
                If FileIO(streamid).Status = 2 Then
                    Try
                        FileIO(streamid).SW.Write(outstr)
                    Catch
                    End Try
                End If
                If FileIO(streamid).Status = 3 Then
                    Try
                        Dim i As Integer
                        For i = 1 To outstr.Length
                            ch = CByte(Asc(Mid$(outstr, i, 1)))
                            FileIO(streamid).BW.Write(ch)
                        Next
                    Catch
                    End Try
                End If
                Return 0

            Case tFILEQUICKSAVE    'savestring
                ' Operands are the file path, then the text. The file is created or truncated,
                ' written with a trailing line terminator and closed within this call, with no
                ' FileIO slot involved.
                Dim s As String = getstringvalue(curprog, 0) 'file name to save to
                Dim outstr As String 'string to output (text data)
                Dim SW As System.IO.StreamWriter
                s = procpath(s)
                outstr = getstringvalue(curprog, 0)

                Try
                    SW = System.IO.File.CreateText(s)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try

                Try
                    ' If the write fails, the writer is closed before returning 0 so the file
                    ' handle is released.
                    SW.WriteLine(outstr)
                Catch
                    SW.Close()
                    runfile2 = 0
                    Exit Function
                End Try

                Try
                    SW.Flush()
                    SW.Close()
                Catch
                End Try
                Return 1

            Case tFILEQUICKSAVEALL    'savestringb
                ' Same as savestring, but the text is written without a line terminator, so the
                ' file holds exactly the string.
                Dim s As String = getstringvalue(curprog, 0) 'file name to save to
                Dim outstr As String 'string to output (text data)
                Dim SW As System.IO.StreamWriter
                s = procpath(s)
                outstr = getstringvalue(curprog, 0)

                Try
                    SW = System.IO.File.CreateText(s)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try

                Try
                    SW.Write(outstr)
                Catch
                    SW.Close()
                    runfile2 = 0
                    Exit Function
                End Try

                Try
                    SW.Flush()
                    SW.Close()
                Catch
                End Try
                Return 1

            Case tFILEQUICKADD    'appendstring
                ' Appends the text plus a line terminator, creating the file if it does not exist.
                Dim s As String = getstringvalue(curprog, 0) 'file name to save to
                Dim outstr As String 'string to output (text data)
                Dim SW As System.IO.StreamWriter
                s = procpath(s)
                outstr = getstringvalue(curprog, 0)

                Try
                    SW = System.IO.File.AppendText(s)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try

                Try
                    SW.WriteLine(outstr)
                Catch
                    SW.Close()
                    runfile2 = 0
                    Exit Function
                End Try

                Try
                    SW.Flush()
                    SW.Close()
                Catch
                End Try
                Return 1
            Case tFILEDELETE    'deletefile
                ' File.Delete does not throw for a missing file, so that case still reports 1; a
                ' file that cannot be deleted reports 0.
                Dim s As String = getstringvalue(curprog, 0) 'file name to delete
                s = procpath(s)
                Try
                    System.IO.File.Delete(s)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try
                Return 1
            Case tFILEMOVE    'renamefile
                ' Operands are the source path, then the destination path; File.Move fails, giving
                ' 0, if the destination already exists.
                Dim s As String = getstringvalue(curprog, 0)
                s = procpath(s)
                Dim t As String = getstringvalue(curprog, 0)
                t = procpath(t)
                Try
                    System.IO.File.Move(s, t)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try
                Return 1
            Case tFILECOPY    'copyfile
                ' The copy does not overwrite, so an existing destination gives 0.
                Dim s As String = getstringvalue(curprog, 0)
                s = procpath(s)
                Dim t As String = getstringvalue(curprog, 0)
                t = procpath(t)
                Try
                    System.IO.File.Copy(s, t)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try
                Return 1
            Case tFILEPOS    'fposition
                ' Only binary slots (Status 3) report a position; every other slot gives -1.
                Dim streamid As Integer = curprog.getcodeinc
                Dim t As Integer

                If FileIO(streamid) Is Nothing Then Return -1
                If FileIO(streamid).Status = 3 Then
                    Try
                        ' Position is a Long; past Integer.MaxValue the implicit narrowing throws,
                        ' and -1 is returned.
                        t = FileIO(streamid).BW.BaseStream.Position
                    Catch
                        t = -1
                    End Try

                Else : t = -1
                End If
                Return t
            Case tFOLDERDELETE    'delfolder
                Dim s As String = getstringvalue(curprog, 0) 'folder to delete
                s = procpath(s)
                Try
                    ' Directory.Delete without the recursive flag fails on a non-empty folder,
                    ' giving 0.
                    System.IO.Directory.Delete(s)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try
                Return 1

            Case tFOLDERCREATE    'makefolder
                Dim s As String = getstringvalue(curprog, 0) 'folder to create
                s = procpath(s)
                Try
                    ' CreateDirectory succeeds for a folder that already exists, so that case also
                    ' reports 1.
                    If Not (System.IO.Directory.CreateDirectory(s).Exists) Then
                        runfile2 = 0
                        Exit Function
                    End If
                Catch
                    runfile2 = 0
                    Exit Function
                End Try
                Return 1
            Case tFOLDERCHANGE    'changefolder
                Dim s As String = getstringvalue(curprog, 0) 'folder to chdir to
                s = procpath(s)
                Try
                    ' Changes the process-wide working directory, which relative paths given to
                    ' later System.IO calls resolve against.
                    System.IO.Directory.SetCurrentDirectory(s)
                Catch
                    runfile2 = 0
                    Exit Function
                End Try
                Return 1
        End Select
        Return runfile2
    End Function
    ''' <summary>
    ''' Stores the error mode from the next code word in progdata.lasterrorproc. Mode 1 carries one
    ''' more word, stored as lasterrorgoto; other modes carry none, so the number of words consumed
    ''' depends on the mode.
    ''' </summary>
    Public Sub dorunonerror(ByVal curprog As EngineObj.progdef)
        Dim errtype As Integer
        errtype = curprog.getcodeinc
        EngineObj.progdata.lasterrorproc = errtype
        ' A new mode starts with no pending error, so only errors raised after it jump.
        EngineObj.progdata.lasterrorflag = 0
        If errtype = 1 Then
            EngineObj.progdata.lasterrorgoto = curprog.getcodeinc
        End If
    End Sub
    ''' <summary>
    ''' Operands are the string, a 1-based start and a length: Mid$("hello", 2, 3) gives "ell". A
    ''' start past the end gives "", and a start below 1 or a negative length throws, which also
    ''' gives "".
    ''' </summary>
    Public Function runmid(ByVal curprog As EngineObj.progdef) As String
        Dim s As String 'source string
        Dim a As Integer 'start
        Dim b As Integer 'length
        s = getstringvalue(curprog, 0)
        a = getvalue(curprog, 0)
        b = getvalue(curprog, 0)

        Try
            runmid = Mid$(s, a, b)
        Catch
            runmid = ""
        End Try
    End Function
    ''' <summary>
    ''' Operands are the string, a 1-based position and the text to insert. With s = "abc", loc = 2
    ''' and t = "X", index 1 gives "aXbc". A position more than one past the end throws, and s comes
    ''' back unchanged.
    ''' </summary>
    Public Function runinsert(ByVal curprog As EngineObj.progdef) As String
        Dim s As String
        Dim loc As Integer
        Dim t As String
        s = getstringvalue(curprog, 0)
        loc = getvalue(curprog, 0)
        t = getstringvalue(curprog, 0)

        Try
            loc = loc - 1
            ' Position 0 or less becomes index 0, before the first character.
            If loc < 0 Then loc = 0
            runinsert = s.Insert(loc, t)
        Catch
            runinsert = s
        End Try
    End Function
    ''' <summary>
    ''' Overwrites characters of s in place with the Mid statement, which never changes the length
    ''' of s. At most ln characters are replaced, or all of sample when ln is 0 or less, and never
    ''' more than sample holds. For s = "abcdef", loc = 2, ln = 3 and sample = "XYZW", the result is
    ''' "aXYZef".
    ''' </summary>
    Public Function runoverlay(ByVal curprog As EngineObj.progdef) As String
        Dim s As String 'orig str
        Dim sample As String 'substring
        Dim loc As Integer, ln As Integer
        s = getstringvalue(curprog, 0)
        loc = getvalue(curprog, 0)
        ln = getvalue(curprog, 0)
        sample = getstringvalue(curprog, 0)
        Try
            If ln > 0 Then
                Mid$(s, loc, ln) = sample
            Else
                Mid$(s, loc) = sample
            End If
            Return s
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Left$ returns the whole string when the length exceeds it; a negative length throws and
    ''' gives "".
    ''' </summary>
    Public Function runleft(ByVal curprog As EngineObj.progdef) As String
        Dim s As String 'source string
        Dim a As Integer 'length
        s = getstringvalue(curprog, 0)
        a = getvalue(curprog, 0)

        Try
            runleft = Left$(s, a)
        Catch
            runleft = ""
        End Try
    End Function
    ''' <summary>
    ''' Like runleft, but counts from the end; a negative length gives "".
    ''' </summary>
    Public Function runright(ByVal curprog As EngineObj.progdef) As String
        Dim s As String 'source string
        Dim a As Integer 'length
        s = getstringvalue(curprog, 0)
        a = getvalue(curprog, 0)

        Try
            runright = Right$(s, a)
        Catch
            runright = ""
        End Try
    End Function
    ''' <summary>
    ''' Operands are the string searched, a 1-based start and the substring. For "banana", start 3
    ''' and "an", the result is 4. No match, or a start past the end, gives 0; a start below 1
    ''' throws, and the False returned converts to 0.
    ''' </summary>
    Public Function runinstr(ByVal curprog As EngineObj.progdef) As Integer
        Dim s As String
        Dim src As Integer
        Dim sub1 As String
        s = getstringvalue(curprog, 0)
        src = getvalue(curprog, 0)
        sub1 = getstringvalue(curprog, 0)

        Try
            Return InStr(src, s, sub1, CompareMethod.Binary)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes the 1-based start minus one to strmatch and adds one to whatever it returns; an
    ''' exception gives 0.
    ''' </summary>
    Public Function runwild(ByVal curprog As EngineObj.progdef) As Integer
        Dim s As String 'source string
        Dim a As Integer 'start
        Dim b As String 'target match string
        Dim i As Integer
        s = getstringvalue(curprog, 0)
        a = getvalue(curprog, 0)
        b = getstringvalue(curprog, 0)

        Try
            i = strmatch(a - 1, s, b)
        Catch
            Return 0
        End Try
        Return i + 1
    End Function
    ''' <summary>
    ''' Formats the integer with a .NET numeric format string: 255 with "X" gives "FF", with "X4"
    ''' gives "00FF", and -1 with "X" gives "FFFFFFFF". An invalid format gives "".
    ''' </summary>
    Public Function runhex(ByVal curprog As EngineObj.progdef) As String
        Dim t As Integer
        Dim s As String
        t = getvalue(curprog, 0)
        s = getstringvalue(curprog, 0)
        Try
            runhex = t.ToString(s)
        Catch
            runhex = ""
        End Try
    End Function
    Public Function runlen(ByVal curprog As EngineObj.progdef) As Integer
        runlen = getstringvalue(curprog, 0).Length
    End Function
    ''' <summary>
    ''' String.EndsWith(String) compares using the current culture, and an empty suffix always
    ''' matches, returning 1.
    ''' </summary>
    Public Function runendswith(ByVal curprog As EngineObj.progdef) As Integer
        Dim s As String
        Dim t As String
        s = getstringvalue(curprog, 0)
        t = getstringvalue(curprog, 0)
        Try
            If (s.EndsWith(t)) Then Return 1
            runendswith = 0
        Catch
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Same rules as runendswith, applied to the start of the string.
    ''' </summary>
    Public Function runbeginswith(ByVal curprog As EngineObj.progdef) As Integer
        Dim s As String
        Dim t As String
        s = getstringvalue(curprog, 0)
        t = getstringvalue(curprog, 0)
        Try
            If (s.StartsWith(t)) Then Return 1
            runbeginswith = 0
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Operands are the source, a start, a key st and the sourcestarter string. The value after the
    ''' key is read by getword, which is passed sourcestarter. A negative start is used as its
    ''' positive value, and the value found is then decoded by cvthttp.
    ''' </summary>
    Public Function runparsevalue(ByVal curprog As EngineObj.progdef) As String
        Dim ss As String
        Dim tint As Integer
        Dim st As String
        Dim word As String
        Dim t As Integer
        ss = getstringvalue(curprog, 0)
        tint = getvalue(curprog, 0)
        If tint < 0 Then
            tint = tint * -1
            t = 1
        End If
        st = getstringvalue(curprog, 0)
        Dim sourcestarter As String
        sourcestarter = getstringvalue(curprog, 0)
        ' For ss = "a=1&name=bob", start 1 and st = "name=", InStr gives 5, and the value starts
        ' at 5 + 5 = 10, the "b".
        tint = InStr(tint, ss, st, CompareMethod.Binary)
        If tint = 0 Then Return ""
        tint = tint + st.Length
        ' A value beginning past the final character gives "".
        If tint > ss.Length Then Return ""
        ' A value whose first character is one of the sourcestarter characters counts as empty.
        If InStr(sourcestarter, Mid$(ss, tint, 1), CompareMethod.Binary) > 0 Then Return ""
        word = ""
        getword(tint, ss, word, 1, sourcestarter)
        If t = 1 Then word = cvthttp(word)
        Return word
    End Function
    ''' <summary>
    ''' Decodes form-style text: '+' (43) becomes a space, and '%' (37) with the next two characters
    ''' is read as a hex code. "a%41+b" becomes "aA b". Each %XX yields its own character, so
    ''' multi-byte sequences are not combined.
    ''' </summary>
    Public Function cvthttp(ByVal tstr As String) As String
        Dim tint As Integer
        Dim sp As Integer
        Dim vl As String
        Dim s1 As Text.StringBuilder
        s1 = New Text.StringBuilder
        For sp = 1 To Len(tstr)
            tint = Asc(Mid$(tstr, sp, 1))
            If tint = 43 Then tint = 32
            If tint = 37 Then
                sp = sp + 1
                vl = Mid$(tstr, sp, 1)
                sp = sp + 1
                vl &= Mid$(tstr, sp, 1)
                tint = CInt(Val("&H" & vl))
            End If
            s1.Append(Chr(tint))
        Next
        Return s1.ToString
    End Function
    ''' <summary>
    ''' Mode 0 trims both ends, 1 the end and 2 the start, removing any character found in chars; an
    ''' empty chars string trims white space instead.
    ''' </summary>
    Public Function runtrim(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As String
        Dim s As String
        Dim chars As String
        s = getstringvalue(curprog, 0)
        chars = getstringvalue(curprog, 0)
        Try
            Select Case mode
                Case 0
                    Return s.Trim(chars.ToCharArray)
                Case 1
                    Return s.TrimEnd(chars.ToCharArray)
                Case 2
                    Return s.TrimStart(chars.ToCharArray)
            End Select
        Catch
            Return s
        End Try
    End Function
    ''' <summary>
    ''' Operands are the source string, a start, the rtnwhich value, ts and a flag. When the flag is
    ''' 1, the index of an integer variable follows, and that variable receives the new position. A
    ''' start above 0 sets w; otherwise scanning resumes from w, which is kept at 1 or more.
    ''' </summary>
    Public Function rungetword(ByVal curprog As EngineObj.progdef) As String
        Dim ts As String 'target string
        Dim tss As String 'source string
        Dim word As String = ""
        Dim i As Integer
        Dim rtn As Integer
        Dim retloc As Integer
        tss = getstringvalue(curprog, 0)
        i = getvalue(curprog, 0)
        If i > 0 Then w = i
        If w < 1 Then w = 1
        rtn = getvalue(curprog, 0) 'rtnwhich
        ts = getstringvalue(curprog, 0)
        Dim outi As Integer
        outi = curprog.getcodeinc
        If outi = 1 Then retloc = curprog.getcodeinc
        Try
            ' If getword throws, word is "" and w keeps its old value.
            w = getword(w, tss, word, rtn, ts)
        Catch
            word = ""
        End Try
        If outi = 1 Then curprog.setintvarbvalue(retloc, w)
        Return word
    End Function
    ''' <summary>
    ''' The operand layout varies: string, find, replacement, then a flag, where 0 replaces every
    ''' match. Otherwise a start and a second flag follow; 0 replaces from the start onward, and any
    ''' other value reads a count and replaces at most that many matches.
    ''' </summary>
    Public Function runreplace(ByVal curprog As EngineObj.progdef) As String
        Dim s As String '	: 34 = input value
        Dim sub1 As String '		: 31 = target substring
        Dim sub2 As String '		: 31 = new substring
        Dim i As Integer '		: 5 = start position
        Dim t As Integer
        s = getstringvalue(curprog, 0)
        sub1 = getstringvalue(curprog, 0)
        sub2 = getstringvalue(curprog, 0)
        t = curprog.getcodeinc
        If t = 0 Then
            Try
                runreplace = Replace$(s, sub1, sub2)
            Catch
                Return ""
            End Try
            Exit Function
        End If
        i = getvalue(curprog, 0)
        t = curprog.getcodeinc

        If t = 0 Then
            Try
                If i > 1 Then
                    ' Replace$ with a start drops the characters before it, so they are put back:
                    ' "aaaa", "a" to "b" and start 3 give "aa" & "bb" = "aabb".
                    Return Mid$(s, 1, i - 1) & Replace$(s, sub1, sub2, i)
                Else : Return Replace$(s, sub1, sub2, 1)
                End If
            Catch
                Return s
            End Try
        End If

        Dim count As Integer 'count of replacements to make
        count = getvalue(curprog, 0)
        Try
            If i > 1 Then
                ' With count 2 and start 1, "aaaa" becomes "bbaa". A start below 1 or an invalid
                ' count throws, and s is returned.
                Return Mid$(s, 1, i - 1) & Replace$(s, sub1, sub2, i, count)
            Else : Return Replace$(s, sub1, sub2, i, count)
            End If
        Catch
            Return s
        End Try
    End Function
End Module
