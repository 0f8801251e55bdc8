' Loads a compiled program from a fixed byte offset inside the application's own executable file
' and then starts it. loadrun reads, in a fixed order, four header integers, a count and that many
' code words into EngineObj.progdata.code, and a length-prefixed name. It then reads counted float
' and string literal tables into EngineObj.floatstorage and EngineObj.stringstorage. Each read
' depends on the one before it consuming exactly its bytes, so the order must match the stored
' layout.
Option Explicit On 


Partial Module Engine


    Function loadrun(ByVal tprog As EngineObj.progdef) As Integer

        Dim prgname As String
        Dim i As Integer
        Dim j As Integer
        Dim codesize As Integer
        Dim codeidx As Integer

        Dim textdata As System.IO.StreamReader


        Dim datareader As System.IO.BinaryReader
        Dim tmpstr As String


        Dim icode As Integer
        Dim icodeidx As Integer

        codeidx = 0

        Dim tvalue As Integer

        j = 0
        Dim tprg As EngineObj.progdef
        ' progdef is a class, so tprg refers to the caller's object, and resetting tprg.codepos
        ' also resets the program that is passed to startmain.
        tprg = tprog

        Dim ppath As String
        ppath = Application.ExecutablePath
        Dim cp As Integer
        Try
            textdata = System.IO.File.OpenText(ppath)
        Catch ex As Exception
            Dim errormsg As String
            errormsg = ex.Message
            MsgBox(errormsg)
        End Try
        Try
            datareader = New System.IO.BinaryReader(textdata.BaseStream)
        Catch ex As Exception
            Dim errormsg As String
            errormsg = ex.Message
            MsgBox("2 " & errormsg)
        End Try


        datareader.BaseStream.Seek(298000, System.IO.SeekOrigin.Begin)
        tmpstr = ""

        ZeusMenuFlags(0) = datareader.ReadInt32 ' Revision
        codesize = datareader.ReadInt32
        tvalue = datareader.ReadInt32
        cp = datareader.ReadInt32
        icodeidx = datareader.ReadInt32
        ' The array is sized to the count plus 10, so the words land in slots 0 to count-1 and the
        ' remaining slots stay zero.
        ReDim EngineObj.progdata.code(icodeidx + 10)
        Dim tic As Integer
        For tic = 1 To icodeidx
            EngineObj.progdata.code(codeidx) = datareader.ReadInt32
            codeidx = codeidx + 1
        Next

        tprg.codepos = 0
        prgname = datareader.ReadString
        rname = ""
        For i = 1 To prgname.Length
            ' Each character code is shifted down by 4 to build rname.
            icode = Asc(Mid(prgname, i, 1)) - 4
            rname = rname & Chr(icode)
        Next

        If rname = "ZeusNV" Or rname = "" Then
            MsgBox("This application was created with Zeus Lite" & vbCrLf & vbCrLf & "You can find more information about Zeus at" & vbCrLf & vbCrLf & "www.zeusvendor.example", MsgBoxStyle.OkOnly, " Zeus Lite by Northwind Micro")
            gtimer.Enabled = True
        End If

        icodeidx = datareader.ReadInt32
        If icodeidx > 19 Then
            ' Counts of 19 or fewer fit the module's default 21-slot array, so only larger counts
            ' reallocate.
            ReDim EngineObj.floatstorage(icodeidx + 1)
        End If
        EngineObj.floatstorageindex = 0
        For j = 1 To icodeidx
            EngineObj.floatstorage(EngineObj.floatstorageindex) = datareader.ReadSingle
            EngineObj.floatstorageindex = EngineObj.floatstorageindex + 1
        Next

        icodeidx = datareader.ReadInt32
        If icodeidx > 19 Then
            ReDim EngineObj.stringstorage(icodeidx + 1)
        End If
        EngineObj.stringstorageindex = 0
        For j = 1 To icodeidx
            EngineObj.stringstorage(EngineObj.stringstorageindex) = datareader.ReadString
            EngineObj.stringstorageindex = EngineObj.stringstorageindex + 1
        Next
        datareader.Close()
        textdata.Close()


        ' The result is set before startmain runs, so a normal return always yields 1.
        loadrun = 1
        startmain(tprog, codesize, tvalue, cp)

        Exit Function

    End Function

   
End Module
