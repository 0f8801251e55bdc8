Partial Module Engine

    ''' <summary>
    ''' Runs one record-store operation. Operands: the sub-op (w, 650 to 659), the database number
    ''' (v, KRDBIO slot 1 to 5, made New when empty), then by sub-op: 650 open or create (s file,
    ''' through procpath), 651 close, 652 add field (w type 0 int, 1 float, 2 string, then v length
    ''' for strings only), 653 record count, 654 add record (gives its number), 655 read record (v
    ''' record), 656 write record (v record), 657 get field (v field, from 0; gives its text), 658 set
    ''' field (v field, from 0, then s value), 659 reset fields. Gives "1" or "0" where no value is
    ''' asked for; number contexts wrap the text in Val.
    ''' </summary>
    Public Function runKRDB(ByVal curprog As EngineObj.progdef) As String
        Dim tcmd As Integer = curprog.getcodeinc
        Dim tdb As Integer = getvalue(curprog, 0)
        Dim tnum As Integer
        If KRDBIO(tdb) Is Nothing Then KRDBIO(tdb) = New KRDB
        Select Case tcmd
            Case tKRDBOPEN
                Return KRDBIO(tdb).OpenDatabase(procpath(getstringvalue(curprog, 0)), System.IO.FileMode.OpenOrCreate).ToString
            Case tKRDBCLOSE
                KRDBIO(tdb).CloseDatabase()
                KRDBIO(tdb).Reset()
                Return "1"
            Case tKRDBADDFIELD
                Select Case curprog.getcodeinc
                    Case tKRDBint
                        KRDBIO(tdb).AddIntegerField()
                    Case tKRDBfloat
                        KRDBIO(tdb).AddSingleField()
                    Case tKRDBstring
                        KRDBIO(tdb).AddStringField(getvalue(curprog, 0))
                End Select
                Return "1"
            Case tKRDBRECORDS
                Return KRDBIO(tdb).RecordCount.ToString
            Case tKRDBADDRECORD
                Return KRDBIO(tdb).AddCurrentRecord.ToString
            Case tKRDBREADRECORD
                Return KRDBIO(tdb).ReadRecord(getvalue(curprog, 0)).ToString
            Case tKRDBWRITERECORD
                KRDBIO(tdb).WriteCurrentRecord(getvalue(curprog, 0))
                Return "1"
            Case tKRDBGETFIELD
                Return KRDBIO(tdb).StrField(getvalue(curprog, 0))
            Case tKRDBSETFIELD
                tnum = getvalue(curprog, 0)
                KRDBIO(tdb).StrField(tnum) = getstringvalue(curprog, 0)
                Return "1"
            Case tKRDBRESETFIELDS
                KRDBIO(tdb).Reset()
                Return "1"
        End Select
        Return "0"
    End Function

End Module
