' Stand-in for the compiler: the real one is another program and not part of this project. This
' one only binds a hand-written listing of code words into a copy of the built run-time, as the
' program block that loadrun reads at byte 298000.
'
' Listing: one item a line, and ' starts a comment (not on string lines).
'   globals I F S     global int, float and string counts (header words 2 to 4)
'   revision N        the revision word (default 0)
'   float X           the next float literal (index 0, 1, ...)
'   string TEXT       the next string literal: the rest of the line, as it stands
'   any other line    code words, separated by spaces
' Usage: ZeusBind listing run-time.exe out.exe
Module ZeusBind

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: ZeusBind listing run-time.exe out.exe")
            Return 2
        End If
        Dim globalsizes() As Integer = {0, 0, 0}
        Dim revision As Integer = 0
        Dim code As New List(Of Integer)
        Dim floats As New List(Of Single)
        Dim strings As New List(Of String)
        For Each rawline As String In File.ReadAllLines(args(0))
            Dim line As String = rawline.TrimStart()
            If line.StartsWith("string ") Then
                strings.Add(line.Substring(7))
                Continue For
            End If
            If line.IndexOf("'"c) >= 0 Then line = line.Substring(0, line.IndexOf("'"c))
            Dim words() As String = line.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue For
            Select Case words(0)
                Case "globals"
                    For i As Integer = 0 To 2
                        globalsizes(i) = Integer.Parse(words(i + 1))
                    Next
                Case "revision"
                    revision = Integer.Parse(words(1))
                Case "float"
                    floats.Add(Single.Parse(words(1), Globalization.CultureInfo.InvariantCulture))
                Case Else
                    For Each word As String In words
                        code.Add(Integer.Parse(word))
                    Next
            End Select
        Next

        Dim runtime() As Byte = File.ReadAllBytes(args(1))
        If runtime.Length > 298000 Then
            Console.Error.WriteLine("the run-time is longer than 298000 bytes")
            Return 1
        End If
        Using writer As New BinaryWriter(File.Create(args(2)))
            writer.Write(runtime)
            writer.Write(New Byte(298000 - runtime.Length - 1) {})
            writer.Write(revision)
            For Each size As Integer In globalsizes
                writer.Write(size)
            Next
            writer.Write(code.Count)
            For Each word As Integer In code
                writer.Write(word)
            Next
            ' The programmer name: this stand-in writes none, the unregistered edition.
            writer.Write("")
            writer.Write(floats.Count)
            For Each f As Single In floats
                writer.Write(f)
            Next
            writer.Write(strings.Count)
            For Each s As String In strings
                writer.Write(s)
            Next
        End Using
        Return 0
    End Function

End Module
