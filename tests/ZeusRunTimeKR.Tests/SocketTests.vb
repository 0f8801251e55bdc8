' Tests for the socket statements and functions, run as programs against real loopback TCP
' endpoints. In each test the test side is either a TcpListener or a client task, so the program's
' connect, listen, send and receive meet a real peer. FreePort has the OS pick an unused port,
' either for the program to listen on or for a connect attempt that finds no listener. According
' to the asserts, socketstate prints 4 while connected, 5 while listening and 0 after a close or a
' failed connect. The last test checks that ending the run releases the program's listening port.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

Public Class SocketTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        ' Assigning to the function name sets the return value without leaving the function, so
        ' Stop still runs and frees the port.
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub ConnectSendsALineAndCloses()
        ' The listener is started before the program runs, so the program's connect succeeds. The
        ' connection then waits in the backlog until the test accepts it after the run.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim code() As Integer = {
            165, 660, 11, 1, 0, 0, 5, 0, 0, 0, 11, port, 0, 0, ' socket 1 connect "127.0.0.1", port
            23, 165, 666, 11, 1, 0, 0, 0, 35,    ' print socketstate(1)
            23, 165, 670, 11, 1, 0, 0, 0, 35,    ' print socketquickcheck(1)
            165, 664, 11, 1, 0, 0, 5, 1, 0, 0,   ' socket 1 output "hello from zeus" + LF
            165, 662, 11, 1, 0, 0,               ' socket 1 close
            23, 165, 666, 11, 1, 0, 0, 0, 35,    ' print socketstate(1)
            0}                                   ' end
        Try
            Assert.Equal("4" & vbCrLf & "1" & vbCrLf & "0" & vbCrLf, RunProgram(code, {"127.0.0.1", "hello from zeus" & vbLf}))
            ' Pending being true shows that the program's connection reached the listener's queue.
            Assert.True(listener.Pending())
            Using client As TcpClient = listener.AcceptTcpClient()
                ' The timeout limits ReadLine to 5 s if the line never arrives. ReadLine drops the
                ' LF the program sent, so the comparison uses the bare text.
                client.ReceiveTimeout = 5000
                Assert.Equal("hello from zeus", New StreamReader(client.GetStream()).ReadLine())
            End Using
        Finally
            ' Finally stops the listener even when an assert fails.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ListenReadsTextAndBytes()
        Dim port As Integer = FreePort()
        ' The client connects once the program listens, and sends five bytes.
        Dim sender As Task(Of TcpClient) = Task.Run(
            Function()
                ' The client retries every 20 ms until the program is listening, and rethrows the
                ' SocketException once 10 s have passed.
                Dim deadline As Date = Now.AddSeconds(10)
                Do
                    Try
                        Dim c As New TcpClient("127.0.0.1", port)
                        c.GetStream().Write({104, 101, 108, 108, 111}, 0, 5)
                        ' The client is returned still open, so the connection lasts until the
                        ' test closes it after the run.
                        Return c
                    Catch ex As SocketException
                        If Now > deadline Then Throw
                        Threading.Thread.Sleep(20)
                    End Try
                Loop
            End Function)
        ' The program pauses 10 ms per pass and loops while fewer than 5 bytes are buffered and
        ' its counter is below 500, so it waits at most about 500 × 10 ms = 5 s.
        Dim code() As Integer = {
            165, 661, 11, 1, 0, 0, 11, port, 0, 0, ' 0: socket 1 listen on port
            8, 11, 10, 0, 0,                       ' 10: pause 10 ms
            11, 0, 44, 165, 667, 11, 1, 0, 0, 0, 0, 1, 11, 5, 0, 0, 2, ' 15: if socketbuff(1) < 5 and
            125, 0, 0, 0, 1, 11, 500, 0, 0, 0,     '     inc(local 0) < 500 (else to 44)
            2, 10,                                 ' 42: then goto 10
            23, 165, 667, 11, 1, 0, 0, 0, 35,      ' 44: print socketbuff(1)
            23, 165, 671, 11, 1, 0, 0, 0, 35,      ' print socketgetbyte(1)
            23, 165, 663, 11, 1, 0, 0, 0, 35,      ' print socketdata(1)
            23, 165, 671, 11, 1, 0, 0, 0, 35,      ' print socketgetbyte(1), none left
            23, 165, 666, 11, 1, 0, 0, 0, 35,      ' print socketstate(1)
            0}                                     ' end
        ' RunProgram blocks until the program ends, while the sender task connects on another
        ' thread.
        Dim text As String = RunProgram(code)
        Assert.True(sender.Wait(10000))
        sender.Result.Close()
        ' socketgetbyte takes the first byte as the number 104, socketdata returns the remaining
        ' four as text, a further getbyte with nothing left gives -1, and the state is 4.
        Assert.Equal("5" & vbCrLf & "104" & vbCrLf & "ello" & vbCrLf & "-1" & vbCrLf & "4" & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub ConnectToClosedPortSetsErrorThatClearsAndOutputSendsNothing()
        ' FreePort returns a port with no listener, so the connect fails.
        Dim code() As Integer = {
            165, 660, 11, 1, 0, 0, 5, 0, 0, 0, 11, FreePort(), 0, 0, ' socket 1 connect to a closed port
            165, 664, 11, 1, 0, 0, 5, 0, 0, 0,   ' socket 1 output, with no connection
            23, 165, 666, 11, 1, 0, 0, 0, 35,    ' print socketstate(1)
            23, 165, 665, 11, 1, 0, 0, 0, 35,    ' print socketerror(1)
            165, 669, 11, 1, 0, 0,               ' socket 1 clear error
            23, 165, 665, 11, 1, 0, 0, 0, 35,    ' print socketerror(1)
            0}                                   ' end
        Dim lines() As String = RunProgram(code, {"127.0.0.1"}).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("0", lines(0))
        ' Only a nonzero error code is required; its exact value is not checked.
        Assert.NotEqual("0", lines(1))
        Assert.Equal("0", lines(2))
    End Sub

    <Fact>
    Public Sub RunEndFreesTheListeningPort()
        Dim port As Integer = FreePort()
        Dim code() As Integer = {
            165, 661, 11, 1, 0, 0, 11, port, 0, 0, ' socket 1 listen on port
            23, 165, 666, 11, 1, 0, 0, 0, 35,      ' print socketstate(1)
            0}                                     ' end
        Assert.Equal("5" & vbCrLf, RunProgram(code))
        ' Start throws a SocketException if the program's listener still holds the port, which
        ' would fail the test.
        Dim again As New TcpListener(IPAddress.Any, port)
        again.Start()
        again.Stop()
    End Sub

End Class
