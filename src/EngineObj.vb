''' <summary>
''' Holds the interpreter's shared state: the code word array and literal tables filled by loadrun,
''' the global variable arrays, and progdef, which walks the code through codepos. Every read method
''' takes its operands with getcodeinc, so the order of its calls fixes the operand layout in the
''' code stream. Variable indexes of 1000000 and above address the module-level global arrays at the
''' index minus 1000000. Smaller indexes address the progdef's local arrays, whose writable size is
''' set by setintsize, setfloatsize and setstringsize.
''' </summary>
Module EngineObj
    Public globaltics As Long


    ''' <summary>
    ''' This is a single shared instance, and every progdef reads its code words from here rather
    ''' than from a copy of its own.
    ''' </summary>
    Public progdata As New progdatadef
    Public prog As New progdef

    ''' <summary>
    ''' A declared bound of 20 gives slots 0 to 20, and loadrun keeps this array when there are up
    ''' to 19 literals.
    ''' </summary>
    Public floatstorage(20) As Single
    Public floatstorageindex As Integer = 0
    Public stringstorage(20) As String
    Public stringstorageindex As Integer = 0

    ''' <summary>
    ''' As declared, each array has two slots, which serve indexes 1000000 and 1000001.
    ''' </summary>
    Public globintvarbs(1) As Integer
    Public globalindex As Integer = 0
    Public globfloatvarbs(1) As Single
    Public globalfloatindex As Integer = 0
    Public globstringvarbs(1) As String
    Public globalstringindex As Integer = 0

    Public Class progdatadef
        Public code(200) As Integer
        Public codetext(200) As String
        Public codefile(200) As Integer
        Public codeloc(200) As Integer
        Public codelookups(200) As Integer
        Public startcodepos As Integer
        Public codeindex As Integer = 100
        Public loadedinclude(50) As String
        Public loadedindex As Integer
        Public curfile As String
        Public lasterrormsg As String
        Public lasterrorcodepos As Integer
        Public lasterrornum As Integer
        Public lasterrorflag As Integer = 0
        Public lasterrorproc As Integer = 2
        Public lasterrorgoto As Integer = 0
    End Class

    Public Class progdef
        Public codepos As Integer
        Public codesize As Integer
        Public curdimsize As Integer
        Public cmdstat As Integer
        Public gosubstack(25) As Integer
        Public gosubidx As Integer
        ''' <summary>
        ''' Each array has bound 16 (17 slots), and its matching index field starts at 16. The
        ''' setters accept only indexes below the index field, while the getters and clearlocalvarbs
        ''' reach the last slot as well.
        ''' </summary>
        Public intvarbs(16) As Integer
        Public intvarbsindex As Integer = 16
        Public floatvarbs(16) As Single
        Public floatvarbsindex As Integer = 16
        Public stringvarbs(16) As String
        Public stringvarbsindex As Integer = 16
        Public Passedints As Integer = 0
        Public Passedfloats As Integer = 0
        Public Passedstrings As Integer = 0
        ''' <summary>
        ''' ReDim Preserve keeps the existing values up to the new bound and drops any slots above
        ''' it. The new bound becomes the write limit that setintvarbvalue checks.
        ''' </summary>
        Public Sub setintsize(ByVal tsize As Integer)
            ReDim Preserve intvarbs(tsize)
            intvarbsindex = tsize
        End Sub
        Public Sub setfloatsize(ByVal tsize As Integer)
            ReDim Preserve floatvarbs(tsize)
            floatvarbsindex = tsize
        End Sub
        Public Sub setstringsize(ByVal tsize As Integer)
            ReDim Preserve stringvarbs(tsize)
            stringvarbsindex = tsize
        End Sub
        ''' <summary>
        ''' Each loop runs up to the stored bound inclusive, so every slot is reset, and strings
        ''' become empty rather than Nothing.
        ''' </summary>
        Public Sub clearlocalvarbs()
            Dim i As Integer
            For i = 0 To intvarbsindex
                intvarbs(i) = 0
            Next
            For i = 0 To floatvarbsindex
                floatvarbs(i) = 0
            Next
            For i = 0 To stringvarbsindex
                stringvarbs(i) = ""
            Next
        End Sub

        ''' <summary>
        ''' Index 1000003 writes globintvarbs(3). A local index at or past intvarbsindex is not
        ''' stored: a warning goes to ConsoleWriteLine and the value is dropped.
        ''' </summary>
        Public Sub setintvarbvalue(ByVal varbindex As Integer, ByVal tvalue As Integer)
            If varbindex >= 1000000 Then
                globintvarbs(varbindex - 1000000) = tvalue
                If Simulatemode = 1 Then
                End If
            Else
                If varbindex >= intvarbsindex Then
                    ConsoleWriteLine(Me, "!!! Warning !!! Passing unhandled integer data to function")
                Else
                    intvarbs(varbindex) = tvalue
                    If Simulatemode = 1 Then
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' This uses the same split as the setter but makes no limit check, so a local index past
        ''' the array bound raises IndexOutOfRangeException instead of producing a warning.
        ''' </summary>
        Public Function getintvarbvalue(ByVal varbindex As Integer) As Integer
            If varbindex >= 1000000 Then
                getintvarbvalue = globintvarbs(varbindex - 1000000)
            Else
                getintvarbvalue = intvarbs(varbindex)
            End If
        End Function
        ''' <summary>
        ''' Takes one code word as the base index. With mode 1 an offset from getvalue is added,
        ''' which gives one-dimensional indexing: base 5 plus offset 2 reads slot 7, and base
        ''' 1000000 plus 2 reads globintvarbs(2).
        ''' </summary>
        Public Function readintvarbvalue(Optional ByVal mode As Integer = 0) As Integer
            Dim varbindex As Integer
            varbindex = getcodeinc()
            If mode = 1 Then
                varbindex = varbindex + getvalue(Me, 0)
            End If
            readintvarbvalue = getintvarbvalue(varbindex)
        End Function
        ''' <summary>
        ''' Takes a base index and a row size from the code, then two getvalue results, using the
        ''' first as the column and the second as the row. For example, base 4, row size 3, column 2
        ''' and row 1 give 4 + 1*3 + 2 = 9.
        ''' </summary>
        Public Function readintmvarbvalue() As Integer
            Dim varbindex As Integer
            Dim arraylev As Integer
            Dim dimsize As Integer
            Dim dimval As Integer
            varbindex = getcodeinc()
            dimsize = getcodeinc()
            dimval = getvalue(Me, 0)
            arraylev = getvalue(Me, 0)
            varbindex = varbindex + ((arraylev * dimsize) + dimval)
            readintmvarbvalue = getintvarbvalue(varbindex)
        End Function
        ''' <summary>
        ''' Mirrors setintvarbvalue for floats, with floatvarbsindex as the local write limit.
        ''' </summary>
        Public Sub setfloatvarbvalue(ByVal varbindex As Integer, ByVal tvalue As Single)
            If varbindex >= 1000000 Then
                globfloatvarbs(varbindex - 1000000) = tvalue
                If Simulatemode = 1 Then
                End If
            Else
                If varbindex >= floatvarbsindex Then
                    ConsoleWriteLine(Me, "!!! Warning !!! Passing unhandled float data to function")
                Else
                    floatvarbs(varbindex) = tvalue
                    If Simulatemode = 1 Then
                    End If
                End If
            End If
        End Sub
        Public Function getfloatvarbvalue(ByVal varbindex As Integer) As Single
            If varbindex >= 1000000 Then
                getfloatvarbvalue = globfloatvarbs(varbindex - 1000000)
            Else
                getfloatvarbvalue = floatvarbs(varbindex)
            End If
        End Function
        ''' <summary>
        ''' One code word indexes the literal table that loadrun filled.
        ''' </summary>
        Public Function readfloatliteralvalue() As Single
            readfloatliteralvalue = floatstorage(getcodeinc())
        End Function
        Public Function readfloatvarbvalue(Optional ByVal mode As Integer = 0) As Single
            Dim varbindex As Integer
            varbindex = getcodeinc()
            If mode = 1 Then
                varbindex = varbindex + getvalue(Me, 0)
            End If
            readfloatvarbvalue = getfloatvarbvalue(varbindex)
        End Function
        ''' <summary>
        ''' Uses the same operand layout and index arithmetic as readintmvarbvalue.
        ''' </summary>
        Public Function readfloatmvarbvalue() As Single
            Dim varbindex As Integer
            Dim arraylev As Integer
            Dim dimsize As Integer
            Dim dimval As Integer
            varbindex = getcodeinc()
            dimsize = getcodeinc()
            dimval = getvalue(Me, 0)
            arraylev = getvalue(Me, 0)
            varbindex = varbindex + ((arraylev * dimsize) + dimval)
            readfloatmvarbvalue = getfloatvarbvalue(varbindex)
        End Function
        ''' <summary>
        ''' Mirrors the integer setter, so local writes need an index below stringvarbsindex.
        ''' </summary>
        Public Sub setstringvarbvalue(ByVal varbindex As Integer, ByVal tvalue As String)
            If varbindex >= 1000000 Then
                globstringvarbs(varbindex - 1000000) = tvalue
                If Simulatemode = 1 Then
                End If
            Else
                If varbindex >= stringvarbsindex Then
                    ConsoleWriteLine(Me, "!!! Warning !!! Passing unhandledstring data to function")
                Else
                    stringvarbs(varbindex) = tvalue
                    If Simulatemode = 1 Then
                    End If
                End If
            End If
        End Sub
        Public Function getstringvarbvalue(ByVal varbindex As Integer) As String
            If varbindex >= 1000000 Then
                getstringvarbvalue = globstringvarbs(varbindex - 1000000)
            Else
                getstringvarbvalue = stringvarbs(varbindex)
            End If
        End Function
        ''' <summary>
        ''' One code word indexes stringstorage as loadrun filled it.
        ''' </summary>
        Public Function readstringliteralvalue() As String
            readstringliteralvalue = stringstorage(getcodeinc())
        End Function
        Public Function readstringvarbvalue(Optional ByVal mode As Integer = 0) As String
            Dim varbindex As Integer
            varbindex = getcodeinc()
            If mode = 1 Then
                varbindex = varbindex + getvalue(Me, 0)
            End If

            readstringvarbvalue = getstringvarbvalue(varbindex)
        End Function
        Public Function readstringmvarbvalue() As String
            Dim varbindex As Integer
            Dim arraylev As Integer
            Dim dimsize As Integer
            Dim dimval As Integer
            varbindex = getcodeinc()
            dimsize = getcodeinc()
            dimval = getvalue(Me, 0)
            arraylev = getvalue(Me, 0)
            varbindex = varbindex + ((arraylev * dimsize) + dimval)
            readstringmvarbvalue = getstringvarbvalue(varbindex)
        End Function
        ''' <summary>
        ''' Returns the word at codepos and advances by one, so each call consumes exactly one
        ''' operand, and every read method depends on this ordering.
        ''' </summary>
        Public Function getcodeinc() As Integer
            getcodeinc = EngineObj.progdata.code(codepos)
            codepos = codepos + 1
        End Function
        ''' <summary>
        ''' Peeks at the current word without moving codepos, so a following getcodeinc returns the
        ''' same word.
        ''' </summary>
        Public Function getcode() As Integer
            getcode = EngineObj.progdata.code(codepos)
        End Function

    End Class

End Module
