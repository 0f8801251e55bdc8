''' <summary>
''' Tests for the KR database runtime: most run small compiled programs through RunProgram with a
''' string table and compare what they print, and one drives the KRDB class directly. Each
''' program-based test first deletes its data file under apppath(), so the program starts with no
''' file left from an earlier run. The first test depends on two runs in order: the write run leaves
''' records in the file, and the read run reopens it with the same field declarations. The other
''' tests cover reading past the last record, a string field filled exactly by accented text, and an
''' index file opened alongside a database.
''' </summary>
Public Class KRDBTests

    <Fact>
    Public Sub RecordsWrittenInOneRunReadBackInTheNext()
        ' Without this delete, records left from an earlier run could change the record count of 3
        ' that is asserted below.
        File.Delete(apppath() & "krdbtest.dat")
        ' Both programs append this same array right after their open, so the read run declares
        ' the same fields in the same order as the write run.
        Dim fields() As Integer = {
            162, 652, 11, 1, 0, 0, 0,                 ' KRDBAddField 1, int
            162, 652, 11, 1, 0, 0, 1,                 ' KRDBAddField 1, float
            162, 652, 11, 1, 0, 0, 2, 11, 10, 0, 0}   ' KRDBAddField 1, string of 10
        Dim write() As Integer = {
            162, 650, 11, 1, 0, 0, 5, 0, 0, 0}        ' KRDBOpen 1, "krdbtest.dat"
        ' The program adds three records, then fills the field buffer and writes it into record 2,
        ' which is the record the read run fetches.
        write = write.Concat(fields).Concat({
            162, 654, 11, 1, 0, 0,                    ' KRDBAddRecord 1
            162, 654, 11, 1, 0, 0,                    ' KRDBAddRecord 1
            162, 654, 11, 1, 0, 0,                    ' KRDBAddRecord 1
            162, 658, 11, 1, 0, 0, 11, 0, 0, 0, 5, 1, 0, 0, ' KRDBSetField 1, 0, "42"
            162, 658, 11, 1, 0, 0, 11, 1, 0, 0, 5, 2, 0, 0, ' KRDBSetField 1, 1, "2.5"
            162, 658, 11, 1, 0, 0, 11, 2, 0, 0, 5, 3, 0, 0, ' KRDBSetField 1, 2, "Bob"
            162, 656, 11, 1, 0, 0, 11, 2, 0, 0,       ' KRDBWriteRecord 1, 2
            162, 651, 11, 1, 0, 0,                    ' KRDBClose 1
            0}).ToArray()                             ' end
        Dim read() As Integer = {
            162, 650, 11, 1, 0, 0, 5, 0, 0, 0}        ' KRDBOpen 1, "krdbtest.dat"
        ' The read run expects ReadRecord to print 1 for record 2, then each field as text, then a
        ' record count of 3 from the three AddRecord calls.
        read = read.Concat(fields).Concat({
            23, 162, 655, 11, 1, 0, 0, 11, 2, 0, 0, 0, 35, ' print KRDBReadRecord(1, 2)
            23, 162, 657, 11, 1, 0, 0, 11, 0, 0, 0, 0, 35, ' print KRDBGetField(1, 0)
            23, 162, 657, 11, 1, 0, 0, 11, 1, 0, 0, 0, 35, ' print KRDBGetField(1, 1)
            23, 162, 657, 11, 1, 0, 0, 11, 2, 0, 0, 0, 35, ' print KRDBGetField(1, 2)
            23, 162, 653, 11, 1, 0, 0, 0, 35,         ' print KRDBRecords(1)
            162, 651, 11, 1, 0, 0,                    ' KRDBClose 1
            0}).ToArray()                             ' end
        ' Both runs share this table: each string operand picks one entry by its index, from 0 for
        ' the file name to 3 for "Bob".
        Dim strings() As String = {"krdbtest.dat", "42", "2.5", "Bob"}
        ' The output of the write run is ignored; only the file it leaves behind matters to the
        ' next run.
        RunProgram(write, strings)
        Assert.Equal("1" & vbCrLf & "42" & vbCrLf & "2.5" & vbCrLf & "Bob" & vbCrLf & "3" & vbCrLf, RunProgram(read, strings))
    End Sub

    <Fact>
    Public Sub ReadingPastTheEndGivesZeroAndGoesOn()
        File.Delete(apppath() & "krdbend.dat")
        ' The file holds one record, so reading record 3 goes past the end. The expected output is
        ' 0 for that read and 0 for field 0, even though 7 was set before AddRecord, and the
        ' program still runs on to KRDBClose and end.
        Dim code() As Integer = {
            162, 650, 11, 1, 0, 0, 5, 0, 0, 0,        ' KRDBOpen 1, "krdbend.dat"
            162, 652, 11, 1, 0, 0, 0,                 ' KRDBAddField 1, int
            162, 658, 11, 1, 0, 0, 11, 0, 0, 0, 5, 1, 0, 0, ' KRDBSetField 1, 0, "7"
            162, 654, 11, 1, 0, 0,                    ' KRDBAddRecord 1
            23, 162, 655, 11, 1, 0, 0, 11, 3, 0, 0, 0, 35, ' print KRDBReadRecord(1, 3)
            23, 162, 657, 11, 1, 0, 0, 11, 0, 0, 0, 0, 35, ' print KRDBGetField(1, 0)
            162, 651, 11, 1, 0, 0,                    ' KRDBClose 1
            0}                                        ' end
        Assert.Equal("0" & vbCrLf & "0" & vbCrLf, RunProgram(code, {"krdbend.dat", "7"}))
    End Sub

    <Fact>
    Public Sub AccentedTextFitsItsSlotAndSparesTheNextRecord()
        File.Delete(apppath() & "krdbutf.dat")
        ' "Zoë" is three characters but four bytes in UTF-8, which exactly fills the 4-wide string
        ' field. Reading record 2 back as "Ann" and 9 shows that record 1's text did not spill
        ' into the next record.
        Dim code() As Integer = {
            162, 650, 11, 1, 0, 0, 5, 0, 0, 0,        ' KRDBOpen 1, "krdbutf.dat"
            162, 652, 11, 1, 0, 0, 2, 11, 4, 0, 0,    ' KRDBAddField 1, string of 4
            162, 652, 11, 1, 0, 0, 0,                 ' KRDBAddField 1, int
            162, 658, 11, 1, 0, 0, 11, 0, 0, 0, 5, 1, 0, 0, ' KRDBSetField 1, 0, "Zoë"
            162, 658, 11, 1, 0, 0, 11, 1, 0, 0, 5, 2, 0, 0, ' KRDBSetField 1, 1, "7"
            162, 654, 11, 1, 0, 0,                    ' KRDBAddRecord 1
            162, 658, 11, 1, 0, 0, 11, 0, 0, 0, 5, 3, 0, 0, ' KRDBSetField 1, 0, "Ann"
            162, 658, 11, 1, 0, 0, 11, 1, 0, 0, 5, 4, 0, 0, ' KRDBSetField 1, 1, "9"
            162, 654, 11, 1, 0, 0,                    ' KRDBAddRecord 1
            162, 655, 11, 1, 0, 0, 11, 1, 0, 0,       ' KRDBReadRecord 1, 1
            23, 162, 657, 11, 1, 0, 0, 11, 0, 0, 0, 0, 35, ' print KRDBGetField(1, 0)
            162, 655, 11, 1, 0, 0, 11, 2, 0, 0,       ' KRDBReadRecord 1, 2
            23, 162, 657, 11, 1, 0, 0, 11, 0, 0, 0, 0, 35, ' print KRDBGetField(1, 0)
            23, 162, 657, 11, 1, 0, 0, 11, 1, 0, 0, 0, 35, ' print KRDBGetField(1, 1)
            162, 651, 11, 1, 0, 0,                    ' KRDBClose 1
            0}                                        ' end
        ' ë is built from its code point, U+00EB, so the expected string does not depend on how
        ' this source file is encoded.
        Dim zoe As String = "Zo" & ChrW(&HEB)
        Assert.Equal(zoe & vbCrLf & "Ann" & vbCrLf & "9" & vbCrLf, RunProgram(code, {"krdbutf.dat", zoe, "7", "Ann", "9"}))
    End Sub

    <Fact>
    Public Sub IndexFileOpensBesideTheOpenDatabase()
        Dim db As New KRDB
        ' Both opens are expected to return 1.
        Assert.Equal(1, db.OpenDatabase(apppath() & "krdbidx.dat", 4))
        Assert.Equal(1, db.OpenIDX(apppath() & "krdbidx.idx", 4))
        ' Writing slot 3 and reading it back checks that the index stores and returns a value.
        db.Index(3) = 42
        Assert.Equal(42, db.Index(3))
        ' The index is closed before the database, the reverse of the order in which they were
        ' opened.
        db.CloseIDX()
        db.CloseDatabase()
    End Sub

End Class
