''' <summary>
''' Stores fixed-length records in a binary file, holding one record in memory at a time, plus a
''' separate file of 32-bit integers addressed by 1-based slot. The caller defines the layout with
''' the Add*Field methods, then opens the file; the layout is not saved in the file, so it must
''' match whatever wrote it. StrField, IntField and SngField convert values between the three field
''' types, and the write methods and ReadRecord move them to and from disk. Each record begins with
''' a status byte (1 live, 0 deleted), and record n starts at RecordLen*(n-1).
''' </summary>
Public Class KRDB
    Public FileName As String
    Private KRDBFileSystem As System.IO.FileStream 'The File system
    Public RecordRead As System.IO.BinaryReader    'A BinaryReader used for reading
    Public RecordWrite As System.IO.BinaryWriter   'A BinaryWRiter used for writing
    ''' <summary>
    ''' Set to 1 by OpenDatabase and to False (0) on close; tests such as If FileOpen treat any
    ''' nonzero value as open.
    ''' </summary>
    Public FileOpen As Int32 = False                    'Is a file currently open
    Public IDXFileSystem As System.IO.FileStream
    Public IDXRead As System.IO.BinaryReader
    Public IDXWrite As System.IO.BinaryWriter
    Public IDXFileOpen As Int32 = False
    ''' <summary>
    ''' Layout arrays are indexed 0 to 40, so at most 41 fields fit and one more throws an index
    ''' error. For a string field, FieldLens minus FieldAdd is always its text byte budget tLen.
    ''' </summary>
    Private FieldLens(40) As Int32 'The Lengths of the fields
    Public FieldType(40) As Int32 'The Types of the fields
    Private FieldPos(40) As Int32
    Private FieldAdd(40) As Int32
    ''' <summary>
    ''' Number of fields defined so far; every field loop runs from 0 to FieldIndex-1.
    ''' </summary>
    Public FieldIndex As Int32 = 0
    Private FieldOffset As Int32 = 1
    ''' <summary>
    ''' Values of the current record, one slot per field; field i uses only the array matching
    ''' FieldType(i).
    ''' </summary>
    Private CurRecordStrings(40) As String
    Private CurRecordIntegers(40) As Int32
    Private CurRecordSingles(40) As Single
    Private RecordDeleted As Int32
    ''' <summary>
    ''' Bytes per record, starting at 1 for the status byte. Example: a 10-char string, an integer
    ''' and a single give 1+11+4+4 = 20.
    ''' </summary>
    Private RecordLen As Int32 = 1
    ''' <summary>
    ''' BinaryWriter writes a string as a 7-bit-encoded length prefix plus its UTF-8 bytes; the
    ''' prefix takes one byte for lengths up to 127 and two beyond, so the slot is tLen+1 or tLen+2.
    ''' Example: tLen 200 gives FieldLens 202 and FieldAdd 2, and adds 202 to RecordLen.
    ''' </summary>
    Public Sub AddStringField(ByVal tLen As Int32) 'Adds a string field
        FieldType(FieldIndex) = 1
        FieldPos(FieldIndex) = FieldOffset
        If tLen > &H7F Then
            ' Starting at an empty string means the byte counting and padding in the write methods
            ' never meet Nothing for a field that was never set.
            CurRecordStrings(FieldIndex) = ""
            FieldAdd(FieldIndex) = 2
            FieldLens(FieldIndex) = tLen + 2
            FieldOffset = FieldOffset + tLen + 2
            FieldIndex += 1
            RecordLen += tLen + 2
        Else
            CurRecordStrings(FieldIndex) = ""
            FieldAdd(FieldIndex) = 0
            FieldLens(FieldIndex) = tLen
            FieldOffset = FieldOffset + tLen + 1
            FieldIndex += 1
            RecordLen += tLen + 1
        End If
    End Sub
    ''' <summary>
    ''' BinaryWriter writes an Int32 as 4 raw bytes, so the slot has no prefix.
    ''' </summary>
    Public Sub AddIntegerField() 'Adds a Integer field (Lengrh is always 4)
        FieldAdd(FieldIndex) = 0
        FieldType(FieldIndex) = 2
        FieldPos(FieldIndex) = FieldOffset
        FieldLens(FieldIndex) = 4
        FieldOffset = FieldOffset + 4
        FieldIndex += 1
        RecordLen += 4
    End Sub
    Public Sub AddSingleField() 'Adds a Single field (Lengrh is always 4)
        FieldAdd(FieldIndex) = 0
        FieldType(FieldIndex) = 3
        FieldPos(FieldIndex) = FieldOffset
        FieldLens(FieldIndex) = 4
        FieldOffset = FieldOffset + 4
        FieldIndex += 1
        RecordLen += 4
    End Sub
    ''' <summary>
    ''' tmode is cast straight to System.IO.FileMode, whose members 1 to 6 run from CreateNew to
    ''' Append. An already open file, any other value or a failing FileStream constructor returns
    ''' False (0); success returns 1.
    ''' </summary>
    Public Function OpenDatabase(ByVal fname As String, ByVal tmode As Byte) As Int32
        If FileOpen = 1 Then
            Return False
        End If
        If tmode <= 0 Or tmode > 6 Then
            Return False
        End If
        Try
            KRDBFileSystem = New System.IO.FileStream(fname, CType(tmode, System.IO.FileMode))
        Catch
            FileOpen = False
            OpenDatabase = False
            Exit Function
        End Try
        ' Reader and writer wrap the same stream, so a seek through either one moves the single
        ' shared position.
        RecordRead = New System.IO.BinaryReader(KRDBFileSystem)
        RecordWrite = New System.IO.BinaryWriter(KRDBFileSystem)
        FileName = fname
        FileOpen = 1
        Return 1
    End Function
    ''' <summary>
    ''' Works like OpenDatabase, but for the index file that the Index property uses.
    ''' </summary>
    Public Function OpenIDX(ByVal fname As String, ByVal tmode As Byte) As Int32
        If IDXFileOpen = 1 Then
            Return False
        End If
        If tmode <= 0 Or tmode > 6 Then
            Return False
        End If
        Try
            IDXFileSystem = New System.IO.FileStream(fname, CType(tmode, System.IO.FileMode))
        Catch
            IDXFileOpen = False
            Return False
        End Try
        IDXRead = New System.IO.BinaryReader(IDXFileSystem)
        IDXWrite = New System.IO.BinaryWriter(IDXFileSystem)
        IDXFileOpen = 1
        Return 1
    End Function
    ''' <summary>
    ''' Clears only the counters. The old layout arrays remain but are ignored past FieldIndex. Call
    ''' this before redefining fields, since Add*Field otherwise appends to the existing layout;
    ''' changing the layout while records exist shifts every record offset.
    ''' </summary>
    Public Function Reset()
        FieldIndex = 0
        FieldOffset = 1
        RecordLen = 1
    End Function
    Public Function CloseDatabase() As Int32
        If FileOpen Then
            ' Flushing first pushes buffered writes, such as a status byte from DeleteRecord, to
            ' disk before the handles close.
            KRDBFileSystem.Flush()
            RecordRead.Close()
            RecordWrite.Close()
            KRDBFileSystem.Close()
            FileOpen = False
        End If
    End Function
    Public Function CloseIDX() As Int32
        If IDXFileOpen Then
            IDXFileSystem.Flush()
            IDXRead.Close()
            IDXWrite.Close()
            IDXFileSystem.Close()
            IDXFileOpen = False
        End If
    End Function
    ''' <summary>
    ''' Default property, so db(i) reads or sets field i as text whatever its stored type. An index
    ''' above FieldIndex reads as "" and is ignored on set.
    ''' </summary>
    Default Public Property StrField(ByVal Index As Int32) As String
        Get
            If Index > FieldIndex Then
                Return ""
            End If
            Select Case FieldType(Index)
                Case 1
                    Return (CurRecordStrings(Index))
                Case 2
                    Return (CStr(CurRecordIntegers(Index)))
                Case 3
                    Return (CStr(CurRecordSingles(Index)))
            End Select
        End Get
        Set(ByVal Value As String)
            If Index > FieldIndex Then
                Exit Property
            End If
            Select Case FieldType(Index)
                Case 1
                    ' Cuts the value to tLen characters, then on until its UTF-8 bytes (what
                    ' BinaryWriter writes) fit the slot too, never keeping half a surrogate pair.
                    If Value.Length > FieldLens(Index) - FieldAdd(Index) Then
                        CurRecordStrings(Index) = Mid(Value, 1, FieldLens(Index) - FieldAdd(Index))
                    Else
                        CurRecordStrings(Index) = (Value)
                    End If
                    ' Example: with tLen 4, "ééé" keeps all three chars after Mid, but they take 6
                    ' UTF-8 bytes, so the loop cuts it to "éé" at 4 bytes.
                    Do While System.Text.Encoding.UTF8.GetByteCount(CurRecordStrings(Index)) > FieldLens(Index) - FieldAdd(Index) Or Char.IsHighSurrogate(Right(CurRecordStrings(Index), 1))
                        CurRecordStrings(Index) = Left(CurRecordStrings(Index), Len(CurRecordStrings(Index)) - 1)
                    Loop
                Case 2
                    ' Val reads the leading number and ignores the rest, so "12abc" stores 12 and
                    ' "abc" stores 0. The Double result is rounded to even on assignment, so "2.5"
                    ' stores 2.
                    CurRecordIntegers(Index) = Val(Value)
                Case 3
                    CurRecordSingles(Index) = Val(Value)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Reads or sets field i as an Int32. Text is read through Val and then rounded to even, so a
    ''' string field holding "7.5" reads as 8.
    ''' </summary>
    Public Property IntField(ByVal Index As Int32) As Int32
        Get
            If Index > FieldIndex Then
                Return 0
            End If
            Select Case FieldType(Index)
                Case 1
                    Return (Val(CurRecordStrings(Index)))
                Case 2
                    Return (CurRecordIntegers(Index))
                Case 3
                    Return (CInt(CurRecordSingles(Index)))
            End Select
        End Get
        Set(ByVal Value As Int32)
            If Index > FieldIndex Then
                Exit Property
            End If
            Select Case FieldType(Index)
                Case 1
                    CurRecordStrings(Index) = CStr(Value)
                Case 2
                    CurRecordIntegers(Index) = Value
                Case 3
                    CurRecordSingles(Index) = Value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Single view of the same fields. Setting an integer field rounds with CInt, so 2.5 stores 2
    ''' and 3.5 stores 4.
    ''' </summary>
    Public Property SngField(ByVal Index As Int32) As Single
        Get
            If Index > FieldIndex Then
                Return 0
            End If
            Select Case FieldType(Index)
                Case 1
                    Return (Val(CurRecordStrings(Index)))
                Case 2
                    Return (CSng(CurRecordIntegers(Index)))
                Case 3
                    Return (CurRecordSingles(Index))
            End Select
        End Get
        Set(ByVal Value As Single)
            If Index > FieldIndex Then
                Exit Property
            End If
            Select Case FieldType(Index)
                Case 1
                    CurRecordStrings(Index) = CStr(Value)
                Case 2
                    CurRecordIntegers(Index) = CInt(Value)
                Case 3
                    CurRecordSingles(Index) = Value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Writes the in-memory record into the first deleted slot found from record 1, or appends it
    ''' when no slot is deleted, and returns its 1-based number. Returns 0 if no file is open. The
    ''' scan reads one status byte per record, so its cost grows with the file.
    ''' </summary>
    Public Function AddCurrentRecord() As Int32
        Dim rs As Int32 = 0
        Dim CurRecord As Byte = 1
        Dim i As Int32
        If FileOpen = False Then
            Return rs
        End If
        rs = 0
        ' The upper bound RecordCount is evaluated once, before the loop starts.
        For i = 1 To RecordCount
            If GetRecordStatus(i) = False Then 'Found one no thanks to success
                ' GetRecordStatus left the position one byte into the slot, so this seeks back to
                ' the slot start. The field loop below then writes right behind the new status
                ' byte.
                RecordWrite.BaseStream.Seek(RecordLen * i - RecordLen, System.IO.SeekOrigin.Begin)
                RecordWrite.Write(CurRecord)
                rs = i
                Exit For
            End If
        Next
        If rs = 0 Then
            ' Example: with 5 live records and none deleted, the new record becomes number 6 and
            ' is written at the end of the file.
            rs = RecordCount + 1
            RecordWrite.BaseStream.Seek(0, System.IO.SeekOrigin.End)
            RecordWrite.Write(CurRecord)
        End If
        ' Fields are written in definition order with no gaps, which matches the order in which
        ' ReadRecord reads them back.
        For i = 0 To FieldIndex - 1
            Select Case FieldType(i)
                Case 1
                    ' Padding with NULs to tLen bytes keeps the written size equal to the slot width.
                    RecordWrite.Write(CurRecordStrings(i).PadRight(FieldLens(i) - FieldAdd(i) - System.Text.Encoding.UTF8.GetByteCount(CurRecordStrings(i)) + CurRecordStrings(i).Length, Chr(0)))
                Case 2
                    RecordWrite.Write(CurRecordIntegers(i))
                Case 3
                    RecordWrite.Write(CurRecordSingles(i))
            End Select
        Next
        RecordWrite.Flush()
        Return rs
    End Function
    ''' <summary>
    ''' Always appends and never reuses deleted slots. While the file holds whole records, the new
    ''' record's number is RecordCount afterwards.
    ''' </summary>
    Public Sub AddCurrentRecordToEnd()
        Dim CurRecord As Byte = 1
        Dim i As Int32
        If FileOpen = False Then
            Exit Sub
        End If
        RecordWrite.BaseStream.Seek(0, System.IO.SeekOrigin.End)
        RecordWrite.Write(CurRecord)
        With Me
            For i = 0 To FieldIndex - 1
                Select Case FieldType(i)
                    Case 1
                        ' PadRight counts chars, so the width tLen minus byte count plus char
                        ' count adds one-byte NULs until the bytes total exactly tLen. Example:
                        ' tLen 10 and "héllo" (5 chars, 6 bytes) give width 9, so four NULs are
                        ' added, making 10 bytes with a length prefix of 10.
                        RecordWrite.Write(CurRecordStrings(i).PadRight(FieldLens(i) - FieldAdd(i) - System.Text.Encoding.UTF8.GetByteCount(CurRecordStrings(i)) + CurRecordStrings(i).Length, Chr(0)))
                    Case 2
                        RecordWrite.Write(CurRecordIntegers(i))
                    Case 3
                        RecordWrite.Write(CurRecordSingles(i))
                End Select
            Next
        End With
        RecordWrite.Flush()
    End Sub
    ''' <summary>
    ''' Overwrites the given record in place with status 1, which also revives a deleted record. A
    ''' number below 1 or a closed file does nothing.
    ''' </summary>
    Public Sub WriteCurrentRecord(ByVal Record As Int32)
        Dim CurRecord As Byte = 1
        Dim i As Int32
        If Record < 1 Then Exit Sub
        If FileOpen = False Then
            Exit Sub
        End If
        RecordWrite.BaseStream.Seek(RecordLen * Record - RecordLen, System.IO.SeekOrigin.Begin)
        RecordWrite.Write(CurRecord)
        With Me
            For i = 0 To FieldIndex - 1
                Select Case FieldType(i)
                    Case 1
                        RecordWrite.Write(CurRecordStrings(i).PadRight(FieldLens(i) - FieldAdd(i) - System.Text.Encoding.UTF8.GetByteCount(CurRecordStrings(i)) + CurRecordStrings(i).Length, Chr(0)))
                    Case 2
                        RecordWrite.Write(CurRecordIntegers(i))
                    Case 3
                        RecordWrite.Write(CurRecordSingles(i))
                End Select
            Next
        End With
        RecordWrite.Flush()
    End Sub
    ''' <summary>
    ''' Loads the given record into memory and returns 1 for a live record. It returns False (0) for
    ''' a number below 1, a closed file, a deleted record, or a number past the end, where ReadByte
    ''' throws. The last two cases also clear every field to "" or 0, so no values from the previous
    ''' record remain.
    ''' </summary>
    Public Function ReadRecord(ByVal Record As Int32) As Int32
        Dim S As String
        Dim i As Int32
        If Record < 1 Then Return False
        If Me.FileOpen = False Then Return False
        Me.RecordRead.BaseStream.Seek(Me.RecordLen * Record - Me.RecordLen, System.IO.SeekOrigin.Begin)
        Dim RecStatus As Byte
        Try
            RecStatus = Me.RecordRead.ReadByte
        Catch
            For i = 0 To Me.FieldIndex - 1
                Select Case Me.FieldType(i)
                    Case 1
                        S = CurRecordStrings(i)
                        CurRecordStrings(i) = ""
                    Case 2
                        CurRecordIntegers(i) = 0
                    Case 3
                        CurRecordSingles(i) = 0.0
                End Select
            Next
            Return False
        End Try
        If RecStatus = 0 Then
            RecordDeleted = True
            For i = 0 To FieldIndex - 1
                Select Case Me.FieldType(i)
                    Case 1
                        S = CurRecordStrings(i)
                        CurRecordStrings(i) = ""
                    Case 2
                        CurRecordIntegers(i) = 0
                    Case 3
                        CurRecordSingles(i) = 0.0
                End Select
            Next
            Return False
        End If
        RecordDeleted = False
        For i = 0 To Me.FieldIndex - 1
            Select Case Me.FieldType(i)
                Case 1
                    S = CurRecordStrings(i)
                    ' ReadString reads the length prefix and then that many bytes, which covers
                    ' the whole slot. The NUL padding is then stripped, and any NULs inside the
                    ' value itself are removed too.
                    CurRecordStrings(i) = Replace(Me.RecordRead.ReadString, Chr(0), "")
                Case 2
                    CurRecordIntegers(i) = Me.RecordRead.ReadInt32
                Case 3
                    CurRecordSingles(i) = Me.RecordRead.ReadSingle
            End Select
        Next
        Return (1)
    End Function
    ''' <summary>
    ''' Returns 1 if the record's status byte is nonzero, else False, and leaves the position just
    ''' after that byte. Unlike ReadRecord, it does not catch the end-of-stream exception for a
    ''' number past the end.
    ''' </summary>
    Public Function GetRecordStatus(ByVal Record As Int32) As Int32
        Dim RecStatus As Byte
        If Record < 1 Then Return False
        If FileOpen = False Then
            Return False
        End If
        RecordRead.BaseStream.Seek(RecordLen * Record - RecordLen, System.IO.SeekOrigin.Begin)
        RecStatus = RecordRead.ReadByte
        If RecStatus = 0 Then
            Return False
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Frees a slot by writing 0 to its status byte only. The field bytes stay in place until
    ''' AddCurrentRecord reuses the slot.
    ''' </summary>
    Public Sub DeleteRecord(ByVal Record As Int32)
        Dim NewStatus As Byte = 0
        If Record < 1 Then Exit Sub
        If FileOpen = False Then
            Exit Sub
        End If
        RecordWrite.BaseStream.Seek(RecordLen * Record - RecordLen, System.IO.SeekOrigin.Begin)
        RecordWrite.Write(NewStatus)
    End Sub
    ''' <summary>
    ''' Derived from the file length. The / operator divides as floating point and CInt rounds to
    ''' even, so 100 bytes at RecordLen 20 give 5 and a 50-byte file gives 2. Reading this property
    ''' moves the shared position to the end.
    ''' </summary>
    Public ReadOnly Property RecordCount() As Int32
        Get
            If FileOpen = False Then
                Return (0)
            End If
            RecordRead.BaseStream.Seek(0, System.IO.SeekOrigin.End)
            Return (CInt(RecordRead.BaseStream.Position / RecordLen))
        End Get
    End Property
    ''' <summary>
    ''' Treats the index file as a 1-based array of Int32: entry n lives at byte 4*(n-1), so entry 3
    ''' is at offset 8.
    ''' </summary>
    Public Property Index(ByVal IDXNum As Int32) As Int32
        Get
            IDXRead.BaseStream.Seek(4 * IDXNum - 4, System.IO.SeekOrigin.Begin)
            Index = IDXRead.ReadInt32
        End Get
        Set(ByVal Value As Int32)
            IDXWrite.BaseStream.Seek(4 * IDXNum - 4, System.IO.SeekOrigin.Begin)
            IDXWrite.Write(Value)
        End Set
    End Property

End Class
