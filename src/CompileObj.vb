''' <summary>
''' Holds the shared tables used while compiling: variable and constant symbols, functions, labels,
''' macros, and the compiled code buffer with its last-error state. Each list table keeps an array
''' that starts with eleven slots, a Count, and a cursor that starts at -1. An Add call grows the
''' array by ten slots when it is full, puts a new record at cursor + 1 and makes it current.
''' Properties without an argument then read or write that current record, while indexed ones reach
''' any earlier record. Because the five instances are module-level fields, every caller shares one
''' copy until a Clear call resets a table.
''' </summary>
Module CompileObj

    ''' <summary>
    ''' Single shared symbol table; its eight lists are grown and reset independently, so clearing
    ''' one kind of entry leaves the others intact.
    ''' </summary>
    Public allvarbs As New variableStuff
    ''' <summary>
    ''' Shared function table, appended to with AddFunc and emptied with clear.
    ''' </summary>
    Public Func As New FuncStuff
    ''' <summary>
    ''' Shared label tables; its clear method empties both label lists at once.
    ''' </summary>
    Public Labelx As New LabelStuff
    ''' <summary>
    ''' Shared compiled-code buffer and last-error state; it has no reset method, so its users
    ''' overwrite its fields directly.
    ''' </summary>
    Public cmpprogdata As New cmpprogdatadef
    ''' <summary>
    ''' Shared macro table; its cursor-based properties act on the macro most recently added.
    ''' </summary>
    Public macrox As New MacroStuff

    ''' <summary>
    ''' Record of the gconst list; value holds a number and svalue a string. AddGConst fills only
    ''' name, so value and ttype read 0 and svalue Nothing until they are assigned.
    ''' </summary>
    Class gconstdata
        Public name As String
        Public value As Double
        Public ttype As Integer
        Public svalue As String
    End Class

    ''' <summary>
    ''' Same shape as gconstdata but kept in its own list, so the two constant lists are filled and
    ''' cleared separately.
    ''' </summary>
    Class constdata
        Public name As String
        Public value As Double
        Public ttype As Integer
        Public svalue As String
    End Class
    ''' <summary>
    ''' Each of the six variable records pairs a name with an idx that its Add method copies from
    ''' the matching counter field at the moment of the call.
    ''' </summary>
    Class lintdata
        Public name As String
        Public idx As Integer
    End Class
    Class gintdata
        Public name As String
        Public idx As Integer
    End Class
    Class lfloatdata
        Public name As String
        Public idx As Integer
    End Class
    Class gfloatdata
        Public name As String
        Public idx As Integer
    End Class
    Class lstringdata
        Public name As String
        Public idx As Integer
    End Class
    Class gstringdata
        Public name As String
        Public idx As Integer
    End Class

    ''' <summary>
    ''' Keeps eight independent lists, two of constants and six of named variables; each list
    ''' follows the same append, grow and clear steps and has both a cursor-based and an index-based
    ''' accessor for every field.
    ''' </summary>
    Class variableStuff
        ''' <summary>
        ''' Declared with upper bound 10, so each array starts with eleven empty slots; any slot at
        ''' or past Count stays Nothing.
        ''' </summary>
        Public gconstArray(10) As gconstdata
        Public constArray(10) As constdata
        Public lintArray(10) As lintdata
        Public gintArray(10) As gintdata
        Public lfloatArray(10) As lfloatdata
        Public gfloatArray(10) As gfloatdata
        Public lstringArray(10) As lstringdata
        Public gstringArray(10) As gstringdata

        ''' <summary>
        ''' For every list, Count is the number of records added and Curidx is the slot of the
        ''' newest one. As long as only the Add and Clear methods change them, Curidx equals Count -
        ''' 1, and -1 means the list is empty.
        ''' </summary>
        Public gconstCount As Integer = 0
        Public gconstCuridx As Integer = -1

        Public constCount As Integer = 0
        Public constCuridx As Integer = -1

        Public lintCount As Integer = 0
        Public lintCuridx As Integer = -1

        Public gintCount As Integer = 0
        Public gintCuridx As Integer = -1

        Public lfloatCount As Integer = 0
        Public lfloatCuridx As Integer = -1

        Public gfloatCount As Integer = 0
        Public gfloatCuridx As Integer = -1

        Public lstringCount As Integer = 0
        Public lstringCuridx As Integer = -1

        Public gstringCount As Integer = 0
        Public gstringCuridx As Integer = -1

        ''' <summary>
        ''' Counters copied into the idx of each new record by the matching Add method. No Add
        ''' method advances them, so they change only when a caller assigns them or a Clear method
        ''' sets them back to 0.
        ''' </summary>
        Public lintidx As Integer = 0
        Public gintidx As Integer = 0
        Public lfloatidx As Integer = 0
        Public gfloatidx As Integer = 0
        Public gstringidx As Integer = 0
        Public lstringidx As Integer = 0


        Public Sub New()
        End Sub

        ''' <summary>
        ''' Appends a lint record and makes it current. Growth happens before the write: with eleven
        ''' slots and Count 11, ReDim Preserve lintArray(21) keeps the old records and gives 22
        ''' slots, and then Curidx moves from 10 to 11. Names are not checked, so adding the same
        ''' name twice creates two records.
        ''' </summary>
        Public Function Addlint(ByVal tname As String)
            If lintCount >= lintArray.Length Then
                ReDim Preserve lintArray(lintArray.Length + 10)
            End If
            ' The cursor is advanced before the record is created, so the new record rather than
            ' the previous one becomes the target of the unindexed properties.
            lintCuridx = lintCuridx + 1
            lintArray(lintCuridx) = New lintdata
            lintArray(lintCuridx).name = tname
            ' The record gets whatever lintidx holds right now; two calls with no change to
            ' lintidx in between give both records the same idx.
            lintArray(lintCuridx).idx = lintidx
            lintCount = lintCount + 1
        End Function

        ''' <summary>
        ''' Drops all lint records and resets the count, cursor and idx counter. After Erase the
        ''' array is Nothing, and ReDim Preserve on Nothing allocates eleven fresh empty slots.
        ''' </summary>
        Public Sub Clearlint()
            Erase lintArray
            ReDim Preserve lintArray(10)
            lintCount = 0
            lintCuridx = -1
            lintidx = 0
        End Sub

        ''' <summary>
        ''' Same append steps as Addlint, applied to the gint list and its gintidx counter.
        ''' </summary>
        Public Function Addgint(ByVal tname As String)
            If gintCount >= gintArray.Length Then
                ReDim Preserve gintArray(gintArray.Length + 10)
            End If
            gintCuridx = gintCuridx + 1
            gintArray(gintCuridx) = New gintdata
            gintArray(gintCuridx).name = tname
            gintArray(gintCuridx).idx = gintidx
            gintCount = gintCount + 1
        End Function
        ''' <summary>
        ''' Resets only the gint list and gintidx; the lint list and the other lists keep their
        ''' records.
        ''' </summary>
        Public Sub Cleargint()
            Erase gintArray
            ReDim Preserve gintArray(10)
            gintCount = 0
            gintCuridx = -1
            gintidx = 0
        End Sub

        ''' <summary>
        ''' Same append steps as Addlint, on the lfloat list; idx comes from lfloatidx.
        ''' </summary>
        Public Function Addlfloat(ByVal tname As String)
            If lfloatCount >= lfloatArray.Length Then
                ReDim Preserve lfloatArray(lfloatArray.Length + 10)
            End If
            lfloatCuridx = lfloatCuridx + 1
            lfloatArray(lfloatCuridx) = New lfloatdata
            lfloatArray(lfloatCuridx).name = tname
            lfloatArray(lfloatCuridx).idx = lfloatidx
            lfloatCount = lfloatCount + 1
        End Function
        ''' <summary>
        ''' Resets the lfloat list, its cursor and lfloatidx back to the starting state of eleven
        ''' empty slots.
        ''' </summary>
        Public Sub Clearlfloat()
            Erase lfloatArray
            ReDim Preserve lfloatArray(10)
            lfloatCount = 0
            lfloatCuridx = -1
            lfloatidx = 0
        End Sub

        ''' <summary>
        ''' Appends to the gfloat list and copies gfloatidx into the new record without advancing
        ''' it.
        ''' </summary>
        Public Function Addgfloat(ByVal tname As String)
            If gfloatCount >= gfloatArray.Length Then
                ReDim Preserve gfloatArray(gfloatArray.Length + 10)
            End If
            gfloatCuridx = gfloatCuridx + 1
            gfloatArray(gfloatCuridx) = New gfloatdata
            gfloatArray(gfloatCuridx).name = tname
            gfloatArray(gfloatCuridx).idx = gfloatidx
            gfloatCount = gfloatCount + 1
        End Function
        ''' <summary>
        ''' Resets only the gfloat list and its counter.
        ''' </summary>
        Public Sub Cleargfloat()
            Erase gfloatArray
            ReDim Preserve gfloatArray(10)
            gfloatCount = 0
            gfloatCuridx = -1
            gfloatidx = 0
        End Sub

        ''' <summary>
        ''' Appends to the lstring list; the grow step runs first, so the write at lstringCuridx
        ''' always lands inside the array.
        ''' </summary>
        Public Function Addlstring(ByVal tname As String)
            If lstringCount >= lstringArray.Length Then
                ReDim Preserve lstringArray(lstringArray.Length + 10)
            End If
            lstringCuridx = lstringCuridx + 1
            lstringArray(lstringCuridx) = New lstringdata
            lstringArray(lstringCuridx).name = tname
            lstringArray(lstringCuridx).idx = lstringidx
            lstringCount = lstringCount + 1
        End Function
        ''' <summary>
        ''' Resets the lstring list, its cursor and lstringidx.
        ''' </summary>
        Public Sub Clearlstring()
            Erase lstringArray
            ReDim Preserve lstringArray(10)
            lstringCount = 0
            lstringCuridx = -1
            lstringidx = 0
        End Sub
        ''' <summary>
        ''' Appends to the gstring list using the same grow-then-write order as the other lists.
        ''' </summary>
        Public Function Addgstring(ByVal tname As String)
            If gstringCount >= gstringArray.Length Then
                ReDim Preserve gstringArray(gstringArray.Length + 10)
            End If
            gstringCuridx = gstringCuridx + 1
            gstringArray(gstringCuridx) = New gstringdata
            gstringArray(gstringCuridx).name = tname
            gstringArray(gstringCuridx).idx = gstringidx
            gstringCount = gstringCount + 1
        End Function
        ''' <summary>
        ''' Resets only the gstring list and gstringidx.
        ''' </summary>
        Public Sub Cleargstring()
            Erase gstringArray
            ReDim Preserve gstringArray(10)
            gstringCount = 0
            gstringCuridx = -1
            gstringidx = 0
        End Sub
        ''' <summary>
        ''' Appends a constant record carrying only the name. Its value and ttype start at 0 and
        ''' svalue at Nothing until they are set through ConstValue, ConstType and ConstStrValue.
        ''' Unlike the variable lists there is no idx counter.
        ''' </summary>
        Public Function AddConst(ByVal tname As String)
            If constCount >= constArray.Length Then
                ReDim Preserve constArray(constArray.Length + 10)
            End If
            constCuridx = constCuridx + 1
            constArray(constCuridx) = New constdata
            constArray(constCuridx).name = tname
            constCount = constCount + 1
        End Function

        ''' <summary>
        ''' Resets the const list but not the gconst list, so the two constant lists can be emptied
        ''' at different times.
        ''' </summary>
        Public Sub ClearConst()
            Erase constArray
            ReDim Preserve constArray(10)
            constCount = 0
            constCuridx = -1
        End Sub

        ''' <summary>
        ''' Appends to the gconst list the same way AddConst appends to the const list; only name is
        ''' filled.
        ''' </summary>
        Public Function AddGConst(ByVal tname As String)
            If gconstCount >= gconstArray.Length Then
                ReDim Preserve gconstArray(gconstArray.Length + 10)
            End If
            gconstCuridx = gconstCuridx + 1
            gconstArray(gconstCuridx) = New gconstdata
            gconstArray(gconstCuridx).name = tname
            gconstCount = gconstCount + 1
        End Function
        ''' <summary>
        ''' Empties only the gconst list and its cursor.
        ''' </summary>
        Public Sub ClearGConst()
            Erase gconstArray
            ReDim Preserve gconstArray(10)
            gconstCount = 0
            gconstCuridx = -1
        End Sub

        '----------------  All Global Constant properties   ----------------
        Public Property GConstName(ByVal x) As String
            Get
                ' x is untyped, so it is converted to an integer index at run time. An index at or
                ' past gconstCount hits a Nothing slot and throws NullReferenceException, and one
                ' past the array's end throws IndexOutOfRangeException.
                Return gconstArray(x).name
            End Get
            Set(ByVal Value As String)
                gconstArray(x).name = Value
            End Set
        End Property

        Public Property GConstName() As String
            Get
                ' Reads the newest gconst record. Before the first AddGConst, or after
                ' ClearGConst, gconstCuridx is -1 and this throws IndexOutOfRangeException.
                Return gconstArray(gconstCuridx).name
            End Get
            Set(ByVal Value As String)
                gconstArray(gconstCuridx).name = Value
            End Set
        End Property

        Public Property GConstType(ByVal x) As Integer
            Get
                ' ttype is a plain integer; this list stores whatever the caller assigns and
                ' enforces no meaning.
                Return gconstArray(x).ttype
            End Get
            Set(ByVal Value As Integer)
                gconstArray(x).ttype = Value
            End Set
        End Property

        Public Property GConstType() As Integer
            Get
                Return gconstArray(gconstCuridx).ttype
            End Get
            Set(ByVal Value As Integer)
                gconstArray(gconstCuridx).ttype = Value
            End Set
        End Property

        Public Property GConstValue(ByVal x) As Double
            Get
                ' value and svalue are separate fields, so setting one neither clears nor converts
                ' the other.
                Return gconstArray(x).value
            End Get
            Set(ByVal tValue As Double)
                gconstArray(x).value = tValue
            End Set
        End Property

        Public Property GConstValue() As Double
            Get
                Return gconstArray(gconstCuridx).value
            End Get
            Set(ByVal tValue As Double)
                gconstArray(gconstCuridx).value = tValue
            End Set
        End Property

        Public Property GConstStrValue(ByVal x) As String
            Get
                Return gconstArray(x).svalue
            End Get
            Set(ByVal tValue As String)
                gconstArray(x).svalue = tValue
            End Set
        End Property

        Public Property GConstStrValue() As String
            Get
                ' Cursor-based form, so right after AddGConst this reaches the constant just
                ' added.
                Return gconstArray(gconstCuridx).svalue
            End Get
            Set(ByVal tValue As String)
                gconstArray(gconstCuridx).svalue = tValue
            End Set
        End Property


        '----------------  All constant properties   ----------------
        Public Property ConstName(ByVal x) As String
            Get
                ' Same indexed-access rules as GConstName, applied to the const list.
                Return constArray(x).name
            End Get
            Set(ByVal tValue As String)
                constArray(x).name = tValue
            End Set
        End Property

        Public Property ConstName() As String
            Get
                ' Uses constCuridx, so after an AddConst this addresses the constant just added.
                Return constArray(constCuridx).name
            End Get
            Set(ByVal tValue As String)
                constArray(constCuridx).name = tValue
            End Set
        End Property

        Public Property ConstType(ByVal x) As Integer
            Get
                Return constArray(x).ttype
            End Get
            Set(ByVal Value As Integer)
                constArray(x).ttype = Value
            End Set
        End Property

        Public Property ConstType() As Integer
            Get
                Return constArray(constCuridx).ttype
            End Get
            Set(ByVal Value As Integer)
                constArray(constCuridx).ttype = Value
            End Set
        End Property

        Public Property ConstValue(ByVal x) As Double
            Get
                ' Returns 0 for a constant whose value was never set, because AddConst leaves it
                ' at its default.
                Return constArray(x).value
            End Get
            Set(ByVal tValue As Double)
                constArray(x).value = tValue
            End Set
        End Property

        Public Property ConstValue() As Double
            Get
                Return constArray(constCuridx).value
            End Get
            Set(ByVal tValue As Double)
                constArray(constCuridx).value = tValue
            End Set
        End Property

        Public Property ConstStrValue(ByVal x) As String
            Get
                Return constArray(x).svalue
            End Get
            Set(ByVal tValue As String)
                constArray(x).svalue = tValue
            End Set
        End Property

        Public Property ConstStrValue() As String
            Get
                Return constArray(constCuridx).svalue
            End Get
            Set(ByVal tValue As String)
                constArray(constCuridx).svalue = tValue
            End Set
        End Property

        '----------------  All int variable properties   ----------------
        Public Property lintName(ByVal x) As String
            Get
                ' Indexed access to the lint list; valid indexes run from 0 to lintCount - 1.
                Return lintArray(x).name
            End Get
            Set(ByVal tValue As String)
                lintArray(x).name = tValue
            End Set
        End Property

        Public Property lintName() As String
            Get
                Return lintArray(lintCuridx).name
            End Get
            Set(ByVal tValue As String)
                lintArray(lintCuridx).name = tValue
            End Set
        End Property

        Public Property lintindex(ByVal x) As Integer
            Get
                ' Setting idx here overrides, for that one record, the value Addlint copied from
                ' lintidx.
                Return lintArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                lintArray(x).idx = tValue
            End Set
        End Property

        Public Property lintindex() As Integer
            Get
                ' Cursor-based form: reads the idx of the last record added by Addlint.
                Return lintArray(lintCuridx).idx
            End Get
            Set(ByVal tValue As Integer)
                lintArray(lintCuridx).idx = tValue
            End Set
        End Property
        '----------------  All gint variable properties   ----------------
        Public Property gintName(ByVal x) As String
            Get
                ' Indexed access to the gint list; same range rules as lintName.
                Return gintArray(x).name
            End Get
            Set(ByVal tValue As String)
                gintArray(x).name = tValue
            End Set
        End Property

        Public Property gintName() As String
            Get
                Return gintArray(gintCuridx).name
            End Get
            Set(ByVal tValue As String)
                gintArray(gintCuridx).name = tValue
            End Set
        End Property

        Public Property gintindex(ByVal x) As Integer
            Get
                Return gintArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                gintArray(x).idx = tValue
            End Set
        End Property

        Public Property gintindex() As Integer
            Get
                ' Reads the idx stored on the newest gint record, not the current gintidx counter,
                ' which may since have changed.
                Return gintArray(gintCuridx).idx
            End Get
            Set(ByVal tValue As Integer)
                gintArray(gintCuridx).idx = tValue
            End Set
        End Property
        '----------------  All lfloat variable properties   ----------------
        Public Property lfloatName(ByVal x) As String
            Get
                ' Indexed access to the lfloat list; slots past lfloatCount hold Nothing and
                ' throw.
                Return lfloatArray(x).name
            End Get
            Set(ByVal tValue As String)
                lfloatArray(x).name = tValue
            End Set
        End Property

        Public Property lfloatName() As String
            Get
                Return lfloatArray(lfloatCuridx).name
            End Get
            Set(ByVal tValue As String)
                lfloatArray(lfloatCuridx).name = tValue
            End Set
        End Property

        Public Property lfloatindex(ByVal x) As Integer
            Get
                Return lfloatArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                lfloatArray(x).idx = tValue
            End Set
        End Property

        Public Property lfloatindex() As Integer
            Get
                ' Cursor-based form, tied to lfloatCuridx; throws while the lfloat list is empty.
                Return lfloatArray(lfloatCuridx).idx
            End Get
            Set(ByVal tValue As Integer)
                lfloatArray(lfloatCuridx).idx = tValue
            End Set
        End Property
        '----------------  All gfloat variable properties   ----------------
        Public Property gfloatindex(ByVal x) As Integer
            Get
                ' Indexed access to the idx of a gfloat record; x is converted to an integer at
                ' run time.
                Return gfloatArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                gfloatArray(x).idx = tValue
            End Set
        End Property
        Public Property gfloatindex() As Integer
            Get
                Return gfloatArray(gfloatCuridx).idx
            End Get
            Set(ByVal tValue As Integer)
                gfloatArray(gfloatCuridx).idx = tValue
            End Set
        End Property
        Public Property gfloatName(ByVal x) As String
            Get
                Return gfloatArray(x).name
            End Get
            Set(ByVal tValue As String)
                gfloatArray(x).name = tValue
            End Set
        End Property

        Public Property gfloatName() As String
            Get
                ' Name of the newest gfloat record; throws while gfloatCuridx is -1.
                Return gfloatArray(gfloatCuridx).name
            End Get
            Set(ByVal tValue As String)
                gfloatArray(gfloatCuridx).name = tValue
            End Set
        End Property

            '----------------  All lstring variable properties   ----------------

        Public Property lstringName(ByVal x) As String
            Get
                ' Indexed access to the lstring list; valid indexes run from 0 to lstringCount -
                ' 1.
                Return lstringArray(x).name
            End Get
            Set(ByVal tValue As String)
                lstringArray(x).name = tValue
            End Set
        End Property
        Public Property lstringName() As String
            Get
                Return lstringArray(lstringCuridx).name
            End Get
            Set(ByVal tValue As String)
                lstringArray(lstringCuridx).name = tValue
            End Set
        End Property

        '----------------  All gstring variable properties   ----------------

        Public Property gstringName(ByVal x) As String
            Get
                ' Indexed access to the gstring list; same range rules as the other lists.
                Return gstringArray(x).name
            End Get
            Set(ByVal tValue As String)
                gstringArray(x).name = tValue
            End Set
        End Property
        Public Property gstringName() As String
            Get
                Return gstringArray(gstringCuridx).name
            End Get
            Set(ByVal tValue As String)
                gstringArray(gstringCuridx).name = tValue
            End Set
        End Property

        Public Property lstringindex(ByVal x) As Integer
            Get
                ' Reads or replaces the idx of one lstring record without touching lstringidx.
                Return lstringArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                lstringArray(x).idx = tValue
            End Set
        End Property

        Public Property lstringindex() As Integer
            Get
                Return lstringArray(lstringCuridx).idx
            End Get
            Set(ByVal tValue As Integer)
                lstringArray(lstringCuridx).idx = tValue
            End Set
        End Property
        '----------------  All gstring variable properties   ----------------
        Public Property gstringindex(ByVal x) As Integer
            Get
                Return gstringArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                gstringArray(x).idx = tValue
            End Set
        End Property
        Public Property gstringindex() As Integer
            Get
                ' Cursor-based form, tied to gstringCuridx; throws while the gstring list is
                ' empty.
                Return gstringArray(gstringCuridx).idx
            End Get
            Set(ByVal tValue As Integer)
                gstringArray(gstringCuridx).idx = tValue
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Record of one function entry. AddFunc fills name and sets use to 0 and parms to an empty
    ''' string, leaving calledby Nothing and poss and ftype at 0.
    ''' </summary>
    Class funcsdata
        Public name As String
        Public calledby As String
        Public poss As Integer
        Public use As Integer
        Public parms As String
        Public ftype As Integer
    End Class

    ''' <summary>
    ''' Function table with the same append-and-cursor scheme as the variable lists. Its properties
    ''' come in pairs: one takes a function index and one acts on the entry at Curidx.
    ''' </summary>
    Class FuncStuff
        Public FuncArray(10) As funcsdata
        Public Count As Integer = 0
        Public Curidx As Integer = -1

        Public imin As Integer
        Public wfunc As String
        Public varbzisepos As Integer
        
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Appends a function entry and makes it current, growing the array by ten slots when it is
        ''' full. Names are not checked, so a repeated name creates a second entry.
        ''' </summary>
        Public Function AddFunc(ByVal tname As String)
            If Count >= FuncArray.Length Then
                ReDim Preserve FuncArray(FuncArray.Length + 10)
            End If
            Curidx = Curidx + 1
            FuncArray(Curidx) = New funcsdata
            FuncArray(Curidx).name = tname
            FuncArray(Curidx).use = 0
            FuncArray(Curidx).parms = ""
            Count = Count + 1
        End Function
        ''' <summary>
        ''' Empties the function table; unlike the variable lists there is no idx counter to reset.
        ''' </summary>
        Public Sub clear()
            Erase FuncArray
            ReDim Preserve FuncArray(10)
            Count = 0
            Curidx = -1
        End Sub
        Public Property parms() As String
            Get
                ' Throws IndexOutOfRangeException while Curidx is -1, that is before the first
                ' AddFunc or after clear.
                Return FuncArray(Curidx).parms
            End Get
            Set(ByVal value As String)
                FuncArray(Curidx).parms = value
            End Set
        End Property
        Public Property parms(ByVal x As Integer) As String
            Get
                ' Index-based form; x must lie from 0 to Count - 1, since later slots hold
                ' Nothing.
                Return FuncArray(x).parms
            End Get
            Set(ByVal value As String)
                FuncArray(x).parms = value
            End Set
        End Property

        Public Property calledby(ByVal x As Integer) As String
            Get
                ' calledby starts as Nothing for a new entry; this property only stores the text
                ' it is given.
                Return FuncArray(x).calledby
            End Get
            Set(ByVal Value As String)
                FuncArray(x).calledby = Value
            End Set
        End Property
        Public Property calledby() As String
            Get
                Return FuncArray(Curidx).calledby
            End Get
            Set(ByVal Value As String)
                FuncArray(Curidx).calledby = Value
            End Set
        End Property

        Public Property use() As Integer
            Get
                ' use starts at 0 for each new entry. The table only stores it, so any counting is
                ' done by callers through this property.
                Return FuncArray(Curidx).use
            End Get
            Set(ByVal Value As Integer)
                FuncArray(Curidx).use = Value
            End Set
        End Property
        Public Property use(ByVal x As Integer) As Integer
            Get
                Return FuncArray(x).use
            End Get
            Set(ByVal Value As Integer)
                FuncArray(x).use = Value
            End Set
        End Property

        Public Property poss(ByVal x As Integer) As Integer
            Get
                ' poss is stored as given and starts at 0 for a new entry.
                Return FuncArray(x).poss
            End Get
            Set(ByVal Value As Integer)
                FuncArray(x).poss = Value
            End Set
        End Property
        Public Property poss() As Integer
            Get
                Return FuncArray(Curidx).poss
            End Get
            Set(ByVal Value As Integer)
                FuncArray(Curidx).poss = Value
            End Set
        End Property

        '----------------------------------------------------------------------
        Public Property functype(ByVal x As Integer) As Integer
            Get
                ' ftype is stored as given; AddFunc leaves it at 0.
                Return FuncArray(x).ftype
            End Get
            Set(ByVal Value As Integer)
                FuncArray(x).ftype = Value
            End Set
        End Property
        Public Property functype() As Integer
            Get
                Return FuncArray(Curidx).ftype
            End Get
            Set(ByVal Value As Integer)
                FuncArray(Curidx).ftype = Value
            End Set
        End Property
        Public Property names() As String
            Get
                ' Renaming through this property changes the current entry in place; no other
                ' entry is checked for the same name.
                Return FuncArray(Curidx).name
            End Get
            Set(ByVal Value As String)
                FuncArray(Curidx).name = Value
            End Set
        End Property

        Public Property names(ByVal x As Integer) As String
            Get
                Return FuncArray(x).name
            End Get
            Set(ByVal Value As String)
                FuncArray(x).name = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Label record with a name and a position; AddLabel fills only name, so pos reads 0 until it
    ''' is assigned.
    ''' </summary>
    Class labeldata
        Public name As String
        Public pos As Integer
    End Class
    ''' <summary>
    ''' Record of the second label list; AddlLabel fills only name, so frpos reads 0 until it is
    ''' assigned.
    ''' </summary>
    Class labellookupdata
        Public name As String
        Public frpos As Integer
    End Class
    ''' <summary>
    ''' Holds two independent label lists, each with its own count and cursor. The unprefixed
    ''' members use LabelArray, and the members prefixed with l use LabellArray.
    ''' </summary>
    Class LabelStuff
        Public LabelArray(10) As labeldata
        Public Count As Integer = 0
        Public Curidx As Integer = -1

        ''' <summary>
        ''' Second list with its own count and cursor, so adding to one list never moves the other
        ''' list's cursor.
        ''' </summary>
        Public LabellArray(10) As labellookupdata
        Public lCount As Integer = 0
        Public lCuridx As Integer = -1

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Appends to LabelArray and makes the new label current for name and pos; LabellArray is
        ''' untouched.
        ''' </summary>
        Public Function AddLabel(ByVal tname As String)
            If Count >= LabelArray.Length Then
                ReDim Preserve LabelArray(LabelArray.Length + 10)
            End If
            Curidx = Curidx + 1
            LabelArray(Curidx) = New labeldata
            LabelArray(Curidx).name = tname
            Count = Count + 1
        End Function
        ''' <summary>
        ''' Appends to LabellArray and moves only lCuridx, so lname and frpos then address this
        ''' entry.
        ''' </summary>
        Public Function AddlLabel(ByVal tname As String)
            If lCount >= LabellArray.Length Then
                ReDim Preserve LabellArray(LabellArray.Length + 10)
            End If
            lCuridx = lCuridx + 1
            LabellArray(lCuridx) = New labellookupdata
            LabellArray(lCuridx).name = tname
            lCount = lCount + 1
        End Function

        ''' <summary>
        ''' Empties both lists together; this class offers no way to clear one list without the
        ''' other.
        ''' </summary>
        Public Sub clear()
            Erase LabelArray
            ReDim Preserve LabelArray(10)
            Count = 0
            Curidx = -1

            Erase LabellArray
            ReDim Preserve LabellArray(10)
            lCount = 0
            lCuridx = -1

        End Sub
        Public Property name(ByVal x As Integer) As String
            Get
                ' Index-based form over LabelArray; x past Count - 1 lands on a Nothing slot and
                ' throws.
                Return LabelArray(x).name
            End Get
            Set(ByVal Value As String)
                LabelArray(x).name = Value
            End Set
        End Property

        Public Property name() As String
            Get
                Return LabelArray(Curidx).name
            End Get
            Set(ByVal Value As String)
                LabelArray(Curidx).name = Value
            End Set
        End Property
        Public Property pos(ByVal x As Integer) As Integer
            Get
                Return LabelArray(x).pos
            End Get
            Set(ByVal Value As Integer)
                LabelArray(x).pos = Value
            End Set
        End Property
        Public Property pos() As Integer
            Get
                ' Reads pos of the label at Curidx; throws while no label has been added.
                Return LabelArray(Curidx).pos
            End Get
            Set(ByVal Value As Integer)
                LabelArray(Curidx).pos = Value
            End Set
        End Property
        Public Property lname(ByVal x As Integer) As String
            Get
                Return LabellArray(x).name
            End Get
            Set(ByVal Value As String)
                LabellArray(x).name = Value
            End Set
        End Property

        Public Property lname() As String
            Get
                ' Uses lCuridx, so it follows the newest entry of the second list, not of
                ' LabelArray.
                Return LabellArray(lCuridx).name
            End Get
            Set(ByVal Value As String)
                LabellArray(lCuridx).name = Value
            End Set
        End Property
        Public Property frpos(ByVal x As Integer) As Integer
            Get
                ' Index-based form over LabellArray; valid indexes run from 0 to lCount - 1.
                Return LabellArray(x).frpos
            End Get
            Set(ByVal Value As Integer)
                LabellArray(x).frpos = Value
            End Set
        End Property

        Public Property frpos() As Integer
            Get
                Return LabellArray(lCuridx).frpos
            End Get
            Set(ByVal Value As Integer)
                LabellArray(lCuridx).frpos = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Holds the compiled program buffer, the names of loaded includes and the details of the last
    ''' error. It has no methods, so every field is read and set directly by its users.
    ''' </summary>
    Class cmpprogdatadef
        ''' <summary>
        ''' The four code arrays share the same 101 slots, so one position can index code, codetext,
        ''' codefile and codeloc together; nothing in this class grows them.
        ''' </summary>
        Public code(100) As Integer
        Public codetext(100) As String
        Public codefile(100) As Integer
        Public codeloc(100) As Integer
        ''' <summary>
        ''' Starts at 100, the last valid slot of the code arrays, rather than at 0.
        ''' </summary>
        Public codeindex As Integer = 100
        ''' <summary>
        ''' Fifty-one slots for include names, with loadedindex starting at 0; nothing in this class
        ''' grows the array or checks for repeats.
        ''' </summary>
        Public loadedinclude(50) As String
        Public loadedindex As Integer
        Public curfile As String

        ''' <summary>
        ''' There is one set of error fields, so each new error recorded here replaces the previous
        ''' one.
        ''' </summary>
        Public lasterrormsg As String
        Public lasterrorcodepos As Integer
        Public lasterrornum As Integer
        Public lasterrorflag As Integer = 0 'flags where a false compile error occurs and it can continue anyway
        Public lasterrorproc As Integer = 2 'flag to see if error was found in 0=parse 1=varbtypes 2=compile
        Public lasterrorgoto As Integer = 0 'goto debug in another file if != 0 


    End Class

    ''' <summary>
    ''' Macro record. exp and stack are fixed arrays of 51 slots created with each record, so every
    ''' macro has its own arrays and none of them grows.
    ''' </summary>
    Class macrodata
        Public name As String
        Public ass As String
        Public code As String
        Public code2 As String
        Public exp(50) As String
        ''' <summary>
        ''' expidx, counter and stackidx start at 0 for a new macro, because AddMacro sets only
        ''' name.
        ''' </summary>
        Public expidx As Integer
        Public counter As Integer
        Public stack(50) As Integer
        Public stackidx As Integer
    End Class
    ''' <summary>
    ''' Macro table using the same cursor scheme as the other lists; mode is a single field shared
    ''' by all macros rather than stored per record.
    ''' </summary>
    Class MacroStuff
        Public MacroArray(10) As macrodata
        Public Count As Integer = 0
        Public Curidx As Integer = -1
        Public mode As Integer
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Appends a macro and makes it current; a repeated name produces a second record rather
        ''' than replacing the first.
        ''' </summary>
        Public Function AddMacro(ByVal tname As String)
            If Count >= MacroArray.Length Then
                ReDim Preserve MacroArray(MacroArray.Length + 10)
            End If
            Curidx = Curidx + 1
            MacroArray(Curidx) = New macrodata
            MacroArray(Curidx).name = tname
            Count = Count + 1
        End Function

        ''' <summary>
        ''' Drops every macro together with its exp and stack arrays and resets the cursor; mode
        ''' keeps its value.
        ''' </summary>
        Public Sub clear()
            Erase MacroArray
            ReDim Preserve MacroArray(10)
            Count = 0
            Curidx = -1
        End Sub
        ''' <summary>
        ''' Here the single argument is a slot within the current macro's stack, not a macro index,
        ''' unlike the one-argument forms of counter, expidx, code, code2, ass and name. y must run
        ''' from 0 to 50.
        ''' </summary>
        Public Property stack(ByVal y As Integer) As Integer
            Get
                Return MacroArray(Curidx).stack(y)
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).stack(y) = Value
            End Set
        End Property
        ''' <summary>
        ''' The two-argument form picks macro x first, then slot y of that macro's stack.
        ''' </summary>
        Public Property stack(ByVal x As Integer, ByVal y As Integer) As Integer
            Get
                Return MacroArray(x).stack(y)
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).stack(y) = Value
            End Set
        End Property

        Public Property stackidx() As Integer
            Get
                ' stackidx is only stored here; callers move it themselves, and nothing in this
                ' class keeps it within 0 to 50.
                Return MacroArray(Curidx).stackidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).stackidx = Value
            End Set
        End Property
        Public Property stackidx(ByVal x As Integer) As Integer
            Get
                Return MacroArray(x).stackidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).stackidx = Value
            End Set
        End Property
        Public Property counter() As Integer
            Get
                ' counter belongs to the current macro and starts at 0; each macro keeps its own.
                Return MacroArray(Curidx).counter
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).counter = Value
            End Set
        End Property
        Public Property counter(ByVal x As Integer) As Integer
            Get
                Return MacroArray(x).counter
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).counter = Value
            End Set
        End Property
        Public Property expidx() As Integer
            Get
                ' expidx is only stored here; nothing ties it to how many exp slots are filled.
                Return MacroArray(Curidx).expidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).expidx = Value
            End Set
        End Property
        Public Property expidx(ByVal x As Integer) As Integer
            Get
                Return MacroArray(x).expidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).expidx = Value
            End Set
        End Property
        Public Property exp(ByVal y As Integer) As String
            Get
                ' Same rule as stack: the single argument indexes the current macro's exp array,
                ' and y must run from 0 to 50.
                Return MacroArray(Curidx).exp(y)
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).exp(y) = Value
            End Set
        End Property
        Public Property exp(ByVal x As Integer, ByVal y As Integer) As String
            Get
                ' Picks macro x, then slot y of its exp array; an unset slot reads Nothing.
                Return MacroArray(x).exp(y)
            End Get
            Set(ByVal Value As String)
                MacroArray(x).exp(y) = Value
            End Set
        End Property

        Public Property code() As String
            Get
                ' code and code2 are two separate text fields of the current macro; setting one
                ' leaves the other unchanged.
                Return MacroArray(Curidx).code
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).code = Value
            End Set
        End Property
        Public Property code(ByVal x As Integer) As String
            Get
                Return MacroArray(x).code
            End Get
            Set(ByVal Value As String)
                MacroArray(x).code = Value
            End Set
        End Property

        Public Property code2() As String
            Get
                Return MacroArray(Curidx).code2
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).code2 = Value
            End Set
        End Property
        Public Property code2(ByVal x As Integer) As String
            Get
                Return MacroArray(x).code2
            End Get
            Set(ByVal Value As String)
                MacroArray(x).code2 = Value
            End Set
        End Property

        Public Property ass() As String
            Get
                ' ass of the current macro starts as Nothing until it is assigned.
                Return MacroArray(Curidx).ass
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).ass = Value
            End Set
        End Property
        Public Property ass(ByVal x As Integer) As String
            Get
                Return MacroArray(x).ass
            End Get
            Set(ByVal Value As String)
                MacroArray(x).ass = Value
            End Set
        End Property

        Public Property name() As String
            Get
                ' Name of the macro at Curidx; throws while the table is empty.
                Return MacroArray(Curidx).name
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).name = Value
            End Set
        End Property
        Public Property name(ByVal x As Integer) As String
            Get
                ' Index-based form; x past Count - 1 lands on a Nothing slot and throws
                ' NullReferenceException.
                Return MacroArray(x).name
            End Get
            Set(ByVal Value As String)
                MacroArray(x).name = Value
            End Set
        End Property
    End Class

End Module
