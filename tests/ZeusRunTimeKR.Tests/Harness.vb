Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs programs through the real engine. One RTStartUp window lives on its own thread with a
''' message loop; its Load builds ZWinForm, Output and the serial and socket slots, and Timer1 is
''' turned off after it so loadrun never reads a program block. Each run clears the console, puts
''' the code words and literals in place and calls startmain on that thread.
''' </summary>
Module Harness
    Public Window As RTStartUp
    Private ReadOnly started As New ManualResetEvent(False)

    Private Sub Start()
        If Window IsNot Nothing Then Return
        Dim ui As New Thread(
            Sub()
                Window = New RTStartUp()
                AddHandler Window.Load, Sub()
                                            Window.Timer1.Enabled = False
                                            started.Set()
                                        End Sub
                Application.Run(Window)
            End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        started.WaitOne()
    End Sub

    ''' <summary>
    ''' Runs action on the window's thread, and fails after 60 s (a message box left open, say).
    ''' </summary>
    Public Sub OnWindow(ByVal action As Action)
        Start()
        Dim failure As Exception = Nothing
        Dim result = Window.BeginInvoke(CType(Sub()
                                                  Try
                                                      action()
                                                  Catch ex As Exception
                                                      failure = ex
                                                  End Try
                                              End Sub, MethodInvoker))
        If Not result.AsyncWaitHandle.WaitOne(60000) Then Throw New TimeoutException("the engine did not return")
        If failure IsNot Nothing Then Throw New Exception("failed on the window thread", failure)
    End Sub

    ''' <summary>
    ''' Runs code (execution starts at word 0) with the given literal pools and 10 globals of each
    ''' kind; gives what the console box shows afterwards.
    ''' </summary>
    Public Function RunProgram(ByVal code() As Integer, Optional ByVal strings() As String = Nothing, Optional ByVal floats() As Single = Nothing) As String
        Dim text As String = ""
        OnWindow(Sub()
                     Engine.Output.Text = ""
                     ReDim EngineObj.progdata.code(code.Length + 10)
                     code.CopyTo(EngineObj.progdata.code, 0)
                     If strings IsNot Nothing Then EngineObj.stringstorage = strings
                     If floats IsNot Nothing Then EngineObj.floatstorage = floats
                     EngineObj.prog = New EngineObj.progdef
                     Engine.StopEngine = 0
                     Engine.startmain(EngineObj.prog, 10, 10, 10)
                     text = Engine.Output.Text
                 End Sub)
        Return text
    End Function
End Module
