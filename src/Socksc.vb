''' <summary>
''' One TCP socket slot of a program. Placeholder until the sockets issue.
''' </summary>
Public Class Socksc
    Public State As Integer = 0
    Public ListenThreadStat As Integer = 0
    Public listenSocket As System.Net.Sockets.Socket
    Public LastError As Integer = 0

    Public Sub KillListen()
        Throw New NotImplementedException("Socksc.KillListen")
    End Sub

    Public Sub SockStop()
        Throw New NotImplementedException("Socksc.SockStop")
    End Sub

    Public Sub SockClose()
        Throw New NotImplementedException("Socksc.SockClose")
    End Sub

    Public Function InputString() As String
        Throw New NotImplementedException("Socksc.InputString")
    End Function

    Public Function getbyte() As Integer
        Throw New NotImplementedException("Socksc.getbyte")
    End Function
End Class
