Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' One TCP socket slot of a program. State is 0 closed, 4 connected, 5 listening. A listen runs an
''' accept thread that takes one connection (listenSocket), then stops listening. Bytes map to chars
''' one to one. A failing call leaves its SocketException code in LastError.
''' </summary>
Public Class Socksc
    Public State As Integer = 0
    Public ListenThreadStat As Integer = 0
    Public listenSocket As System.Net.Sockets.Socket
    Public LastError As Integer = 0
    ' The live connection: the one Connect made, or the accepted listenSocket.
    Private conn As System.Net.Sockets.Socket
    Private listener As TcpListener

    ''' <summary>
    ''' Connects to host and port: State 4, or 0 with LastError set.
    ''' </summary>
    Public Sub Connect(ByVal host As String, ByVal port As Integer)
        listenSocket = Nothing
        conn = Nothing
        Try
            Dim client As New TcpClient
            client.Connect(host, port)
            conn = client.Client
            State = 4
        Catch ex As SocketException
            LastError = ex.ErrorCode
            State = 0
        End Try
    End Sub

    ''' <summary>
    ''' Listens on port on every address (State 5) and starts the accept thread.
    ''' </summary>
    Public Sub Listen(ByVal port As Integer)
        listenSocket = Nothing
        Try
            listener = New TcpListener(IPAddress.Any, port)
            listener.Start()
            State = 5
            ListenThreadStat = 1
            Dim t As New System.Threading.Thread(AddressOf AcceptOne)
            t.IsBackground = True
            t.Start()
        Catch ex As SocketException
            LastError = ex.ErrorCode
            State = 0
        End Try
    End Sub

    ''' <summary>
    ''' The accept thread: waits for one connection (State 4), then stops listening. KillListen
    ''' ends the wait.
    ''' </summary>
    Private Sub AcceptOne()
        Try
            listenSocket = listener.AcceptSocket()
            conn = listenSocket
            listener.Stop()
            State = 4
        Catch
        End Try
        ListenThreadStat = 0
    End Sub

    ''' <summary>
    ''' Stops the listener, which ends the accept thread and frees the port.
    ''' </summary>
    Public Sub KillListen()
        If listener IsNot Nothing Then listener.Stop()
        ListenThreadStat = 0
    End Sub

    ''' <summary>
    ''' Stops listening: State 0.
    ''' </summary>
    Public Sub SockStop()
        KillListen()
        State = 0
    End Sub

    ''' <summary>
    ''' Stops listening and closes the connection: State 0.
    ''' </summary>
    Public Sub SockClose()
        SockStop()
        If conn IsNot Nothing Then conn.Close()
        conn = Nothing
    End Sub

    ''' <summary>
    ''' Sends text, one byte a char (AscW And 255); nothing with no connection.
    ''' </summary>
    Public Sub Output(ByVal text As String)
        If conn Is Nothing Then Return
        Dim buf(text.Length - 1) As Byte
        For i As Integer = 0 To text.Length - 1
            buf(i) = AscW(text.Chars(i)) And 255
        Next
        Try
            conn.Send(buf)
        Catch ex As SocketException
            LastError = ex.ErrorCode
        End Try
    End Sub

    ''' <summary>
    ''' Bytes received and not yet read; 0 with no connection.
    ''' </summary>
    Public Function Waiting() As Integer
        If conn Is Nothing Then Return 0
        Return conn.Available
    End Function

    ''' <summary>
    ''' All the bytes waiting, as text (ChrW of each); then "" until more arrive.
    ''' </summary>
    Public Function InputString() As String
        Dim n As Integer = Waiting()
        If n = 0 Then Return ""
        Dim buf(n - 1) As Byte
        n = conn.Receive(buf)
        Dim sb As New System.Text.StringBuilder(n)
        For i As Integer = 0 To n - 1
            sb.Append(ChrW(buf(i)))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The next byte received, or -1 when none waits.
    ''' </summary>
    Public Function getbyte() As Integer
        If Waiting() = 0 Then Return -1
        Dim buf(0) As Byte
        conn.Receive(buf)
        Return buf(0)
    End Function

    ''' <summary>
    ''' 1 while connected and the other end has not closed, else 0.
    ''' </summary>
    Public Function QuickCheck() As Integer
        If State <> 4 Then Return 0
        If conn.Poll(0, SelectMode.SelectRead) AndAlso conn.Available = 0 Then Return 0
        Return 1
    End Function
End Class
