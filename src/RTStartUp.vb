' Hosts a runtime in a single window and starts it once from a timer. Load works out the help file
' and window title from the executable name, creates the serial port and socket objects in the
' shared arrays, and builds two overlapping views: ZWinForm for drawing and a text box for console
' output. Timer1 then fires once and hands control to loadrun(prog); when that call returns, the
' ports are closed and the process ends. Menu clicks only increase counters in the shared
' MenuItems array. Quit requests can be routed into slot 25 of that array instead of closing the
' window.
Option Explicit On 

Partial Public Class RTStartUp

    ''' <summary>
    ''' Full path of the help file chosen in Load, or empty when none of the four candidate files
    ''' exists.
    ''' </summary>
    Public helpname As String

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' These items are created after InitializeComponent, so the Handles clauses below are
        ' bound to these instances. Nothing in this constructor adds them to a menu.
        MI1 = New System.Windows.Forms.MenuItem()
        MI2 = New System.Windows.Forms.MenuItem()
        MI3 = New System.Windows.Forms.MenuItem()
        MI4 = New System.Windows.Forms.MenuItem()
        MI5 = New System.Windows.Forms.MenuItem()
        MI6 = New System.Windows.Forms.MenuItem()
        MI7 = New System.Windows.Forms.MenuItem()
        MI8 = New System.Windows.Forms.MenuItem()
        MI9 = New System.Windows.Forms.MenuItem()
        MI10 = New System.Windows.Forms.MenuItem()
        MI11 = New System.Windows.Forms.MenuItem()
        MI12 = New System.Windows.Forms.MenuItem()
        MI13 = New System.Windows.Forms.MenuItem()
        MI14 = New System.Windows.Forms.MenuItem()
        MI15 = New System.Windows.Forms.MenuItem()
        MI16 = New System.Windows.Forms.MenuItem()
        MI17 = New System.Windows.Forms.MenuItem()
        MI18 = New System.Windows.Forms.MenuItem()
        MI19 = New System.Windows.Forms.MenuItem()
        MI20 = New System.Windows.Forms.MenuItem()
    End Sub

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on the UI thread for the message loop and
    ''' dialogs.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New RTStartUp())
    End Sub

#End Region


    Dim doitflag As Integer
    Dim ScreenBuffer As String

    Private Sub RTStartUp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Each try builds the same base name from the lower-cased executable name, so
        ' "Demo_DT.exe" becomes "demo". The candidates are then help\demo.htm, then .pdf, .hlp and
        ' .txt under apppath(), and the first one that exists is kept.
        helpname = apppath() + "help\" + LCase(getfile(Application.ExecutablePath)).Replace("_dt.exe", "").Replace(".exe", "") + ".htm"
        ' The Instructions item is always shown. When no help file is found, its click handler
        ' falls back to the Vinstructions text.
        MiInstructions.Visible = True
        If Not System.IO.File.Exists(helpname) Then
            helpname = apppath() + "help\" + LCase(getfile(Application.ExecutablePath)).Replace("_dt.exe", "").Replace(".exe", "") + ".pdf"
            If Not System.IO.File.Exists(helpname) Then
                helpname = apppath() + "help\" + LCase(getfile(Application.ExecutablePath)).Replace("_dt.exe", "").Replace(".exe", "") + ".hlp"
                If Not System.IO.File.Exists(helpname) Then
                    helpname = apppath() + "help\" + LCase(getfile(Application.ExecutablePath)).Replace("_dt.exe", "").Replace(".exe", "") + ".txt"
                    If Not System.IO.File.Exists(helpname) Then
                        helpname = ""
                    End If
                End If
            End If
        End If

        ' Only indices 1 to 5 and 1 to 10 are filled here. The close and quit loops go over
        ' SerialIO(1) to SerialIO(5), so these objects must exist before those handlers run.
        SerialIO(1) = New SerialPort
        SerialIO(2) = New SerialPort
        SerialIO(3) = New SerialPort
        SerialIO(4) = New SerialPort
        SerialIO(5) = New SerialPort
        SocketsC(1) = New Socksc
        SocketsC(2) = New Socksc
        SocketsC(3) = New Socksc
        SocketsC(4) = New Socksc
        SocketsC(5) = New Socksc
        SocketsC(6) = New Socksc
        SocketsC(7) = New Socksc
        SocketsC(8) = New Socksc
        SocketsC(9) = New Socksc
        SocketsC(10) = New Socksc
        Dim tempc As String
        ' Records the start time in ticks in a shared variable.
        globaltics = Now.Ticks
        tempc = getfile(Application.ExecutablePath)
        ' Replace is case-sensitive here, so each listed spelling is removed separately and the
        ' title keeps its original case. For example, "Demo_DT.EXE" becomes "Demo". Other mixes of
        ' case are left in place.
        tempc = Replace(tempc, "_DT.exe", "")
        tempc = Replace(tempc, "_DT.EXE", "")
        tempc = Replace(tempc, "_DT.Exe", "")
        tempc = Replace(tempc, ".exe", "")
        tempc = Replace(tempc, ".Exe", "")
        tempc = Replace(tempc, ".EXE", "")
        Me.Text = tempc
        ' The drawing surface starts hidden at 240x268 in the top-left corner. The View menu
        ' handlers later resize the window from its sizex and sizey.
        ZWinForm = New ZeusForm
        ZWinForm.Visible = False
        Me.Controls.Add(ZWinForm)
        ZWinForm.Left = 0
        ZWinForm.Top = 0
        ZWinForm.Width = 240
        ZWinForm.Height = 268

        ' The console text box sits on the same spot as ZWinForm. BringToFront keeps it on top
        ' whenever both are shown at the same coordinates.
        Output = New System.Windows.Forms.TextBox
        Me.Controls.Add(Output)
        Output.BackColor = Color.Black
        Output.ForeColor = Color.White
        Output.Left = 0
        Output.Top = 0
        Output.Width = 240
        Output.Height = 270
        Output.SelectionStart = 0
        Output.SelectionLength = 0
        Output.Multiline = True
        Output.ScrollBars = ScrollBars.Both
        Output.WordWrap = False
        Output.Visible = False
        Output.BringToFront()

        ' Publishes this form and the ZNV timer through shared variables, so other code can reach
        ' them.
        tform = Me
        ZeusWindowForm = Me
        gtimer = ZNV
        ' Starts the one-shot timer that launches the program after Load has finished and the form
        ' can be shown.
        Timer1.Enabled = True
        Height = 321
    End Sub

    Private Sub RTStartUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Passes click coordinates to the drawing surface, so the program can see mouse input.
        ZWinForm.IncMouse(e.X, e.Y)
    End Sub


    Private Sub RTStartUp_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' When flag 25 is set and EndCommandReached is still 0, closing the window becomes a
        ' request: counter 25 goes up and the close is cancelled. Otherwise the ports are closed,
        ' StopEngine is set and the process ends.
        If ZeusMenuFlags(25) = 1 Then
            If EndCommandReached = 0 Then
                MenuItems(25) = MenuItems(25) + 1
                e.Cancel = True
                Exit Sub

            End If
        End If
        Dim inner As Integer

        For inner = 1 To 5
            If SerialIO(inner).PortOpen = True Then
                SerialIO(inner).PortOpen = False
            End If
        Next
        If rname = "ZeusNV" Or rname = "" Then
            MsgBox("This application was created with Zeus Lite" + vbCrLf + vbCrLf + _
               "You can find more information about Zeus at" + vbCrLf + vbCrLf + _
                "www.sampleworks.example", MsgBoxStyle.OKOnly, " Zeus Lite by SampleWorks")
        End If
        StopEngine = 1
        End
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Disabled first so the tick runs only once. loadrun is called synchronously, and
        ' everything after it runs only when it returns.
        Timer1.Enabled = False
        loadrun(prog)

        Dim inner As Integer
        ' Closes any open ports before End, because End terminates the process straight away.
        For inner = 1 To 5
            If SerialIO(inner).PortOpen = True Then
                SerialIO(inner).PortOpen = False
            End If
        Next

        ' The notice is shown only when rname is empty or equals the literal tested here. Any
        ' other rname skips it.
        If rname = "ZeusNV" Or rname = "" Then
            MsgBox("This application was created with Zeus Lite" + vbCrLf + vbCrLf + _
                "You can find more information about Zeus at" + vbCrLf + vbCrLf + _
                                 "www.sampleworks.example", MsgBoxStyle.OKOnly, " Zeus Lite by SampleWorks")
        End If
        ' StopEngine is set before End, the same way in each exit path of this class.
        StopEngine = 1

        End

    End Sub

    Private Sub MiAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiAbout.Click
        Dim tempver As String
        ' tempver ends up as Vernumber with CR and LF removed, so it fits on one message line. If
        ' the access throws, tempver is empty.
        Try
            tempver = Mid(Vernumber, 1, 50)
            tempver = Vernumber.Replace(Chr(13), "").Replace(Chr(10), "")
        Catch
            tempver = ""
        End Try
        ' There are three About texts. An empty rname, or the first literal, gets the fixed
        ' notice. The second literal gets the version plus fixed text. Any other rname is shown as
        ' the author's name.
        If rname = "ZeusNV" Or rname = "" Then
            MsgBox("This application was created with Zeus Lite" + vbCrLf + vbCrLf + _
               "You can find more information about Zeus at" + vbCrLf + vbCrLf + _
                "www.sampleworks.example", MsgBoxStyle.OKOnly, " Zeus Lite by SampleWorks")
        Else
            If rname = "www.sampleworks.example" Then
                MsgBox(tempver + vbCrLf + vbCrLf + _
               "This application was created by Zeus" + vbCrLf + vbCrLf + vbCrLf + _
               "You can find more information about Zeus and other products at" + vbCrLf + vbCrLf + _
               "www.sampleworks.example", MsgBoxStyle.OKOnly, " " + Me.Text)
            Else
                MsgBox(tempver + vbCrLf + vbCrLf + "Programmed by " + rname + " with Zeus", MsgBoxStyle.OKOnly, " " + Me.Text)
            End If
        End If
    End Sub

    Private Sub MiQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiQuit.Click
        If rname = "ZeusNV" Or rname = "" Then
            MsgBox("This application was created with Zeus Lite" + vbCrLf + vbCrLf + _
               "You can find more information about Zeus at" + vbCrLf + vbCrLf + _
                "www.sampleworks.example", MsgBoxStyle.OKOnly, " Zeus Lite by SampleWorks")
        End If

        ' When flag 25 is 0, Quit closes the ports and ends at once. When it is 1, Quit only
        ' increments counter 25, the same slot the Closing handler uses.
        If ZeusMenuFlags(25) = 0 Then
            Dim inner As Integer
            For inner = 1 To 5
                If SerialIO(inner).PortOpen = True Then
                    SerialIO(inner).PortOpen = False
                End If
            Next
            StopEngine = 1
            End
        Else
            MenuItems(25) = MenuItems(25) + 1
        End If
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        MsgBox("This will quit the runtime environment.", MsgBoxStyle.OKOnly, "Quit Application")
    End Sub

    ''' <summary>
    ''' MI1 to MI20 map one-to-one onto MenuItems(1) to MenuItems(20). Each click adds 1, and
    ''' nothing in this class resets these counters.
    ''' </summary>
    Private Sub MI1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI1.Click
        MenuItems(1) = MenuItems(1) + 1
    End Sub

    Private Sub MI2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI2.Click
        MenuItems(2) = MenuItems(2) + 1
    End Sub

    Private Sub MI3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI3.Click
        MenuItems(3) = MenuItems(3) + 1
    End Sub

    Private Sub MI4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI4.Click
        MenuItems(4) = MenuItems(4) + 1
    End Sub

    Private Sub MI5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI5.Click
        MenuItems(5) = MenuItems(5) + 1
    End Sub

    Private Sub MI6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI6.Click
        MenuItems(6) = MenuItems(6) + 1
    End Sub

    Private Sub MI7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI7.Click
        MenuItems(7) = MenuItems(7) + 1
    End Sub

    Private Sub MI8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI8.Click
        MenuItems(8) = MenuItems(8) + 1
    End Sub

    Private Sub MI9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI9.Click
        MenuItems(9) = MenuItems(9) + 1
    End Sub

    Private Sub MI10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI10.Click
        MenuItems(10) = MenuItems(10) + 1
    End Sub

    Private Sub MI11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI11.Click
        MenuItems(11) = MenuItems(11) + 1
    End Sub

    Private Sub MI12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI12.Click
        MenuItems(12) = MenuItems(12) + 1
    End Sub

    Private Sub MI13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI13.Click
        MenuItems(13) = MenuItems(13) + 1
    End Sub

    Private Sub MI14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI14.Click
        MenuItems(14) = MenuItems(14) + 1
    End Sub

    Private Sub MI15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI15.Click
        MenuItems(15) = MenuItems(15) + 1
    End Sub

    Private Sub MI16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI16.Click
        MenuItems(16) = MenuItems(16) + 1
    End Sub

    Private Sub MI17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI17.Click
        MenuItems(17) = MenuItems(17) + 1
    End Sub

    Private Sub MI18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI18.Click
        MenuItems(18) = MenuItems(18) + 1
    End Sub

    Private Sub MI19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI19.Click
        MenuItems(19) = MenuItems(19) + 1
    End Sub

    Private Sub MI20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI20.Click
        MenuItems(20) = MenuItems(20) + 1
    End Sub

    ''' <summary>
    ''' Process.Start opens the help file with its associated program. If that fails, or there is no
    ''' file, the Vinstructions text is shown instead.
    ''' </summary>
    Private Sub MiInstructions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiInstructions.Click
        If helpname = "" Then
            MsgBox(Vinstructions, MsgBoxStyle.OKOnly, "Instructions")
        Else
            Try
                System.Diagnostics.Process.Start(helpname)
            Catch
                MsgBox(Vinstructions, MsgBoxStyle.OKOnly, "Instructions")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Text-only view: the console fills the drawing area's sizex by sizey and the drawing surface
    ''' is hidden. Both ConsoleFlag and FormFlag are set to 1.
    ''' </summary>
    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        ConsoleFlag = 1
        FormFlag = 1
        Output.Top = 0
        Output.Height = ZWinForm.sizey
        Output.Width = ZWinForm.sizex
        ZWinForm.Visible = False
        Output.Visible = True
    End Sub

    ''' <summary>
    ''' Graphics-only view: the window height is sizey plus 52, so with sizey 268 the form becomes
    ''' 320 high.
    ''' </summary>
    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        ConsoleFlag = 1
        FormFlag = 1
        Output.Visible = False
        ZWinForm.Visible = True
        ZeusWindowForm.Height = ZWinForm.sizey + 52
    End Sub

    ''' <summary>
    ''' Split view: the window grows by 100, the console goes directly below the drawing area, and
    ''' only vertical scrolling is used. With sizey 268 the form becomes 420 high and the console
    ''' starts at 268.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        ConsoleFlag = 1
        FormFlag = 1
        Output.ScrollBars = ScrollBars.Vertical
        tform.Height = ZWinForm.sizey + 52 + 100

        Output.Top = ZWinForm.sizey
        Output.Height = 100
        Output.Width = ZWinForm.sizex
        Output.Visible = True
        ZWinForm.Visible = True
    End Sub

    ''' <summary>
    ''' Resets both flags to 0 and hides the console. It still places the console below the drawing
    ''' area, so a later split view finds it in position.
    ''' </summary>
    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        ConsoleFlag = 0
        FormFlag = 0
        Output.Visible = False
        Output.Top = ZWinForm.sizey
        Output.Height = 100
        ZWinForm.Visible = True
        ZeusWindowForm.Height = ZWinForm.sizey + 52
    End Sub

    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        Output.Text = ""
    End Sub

    ''' <summary>
    ''' Shows the notice on every tick of ZNV, for as long as that timer is enabled. ZNV is also
    ''' published as gtimer.
    ''' </summary>
    Private Sub ZNV_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZNV.Tick
        MsgBox("This application was created with Zeus Lite" + vbCrLf + vbCrLf + _
               "You can find more information about Zeus at" + vbCrLf + vbCrLf + _
                                 "www.sampleworks.example", MsgBoxStyle.OKOnly, "Zeus Lite")
    End Sub

    ''' <summary>
    ''' The file menu continues the counter numbering after MI20: New is 21, Open 22, Save 23 and
    ''' Save As 24.
    ''' </summary>
    Private Sub MiNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiNew.Click
        MenuItems(21) = MenuItems(21) + 1
    End Sub

    Private Sub MiOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiOpen.Click
        MenuItems(22) = MenuItems(22) + 1
    End Sub

    Private Sub MiSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiSave.Click
        MenuItems(23) = MenuItems(23) + 1

    End Sub

    Private Sub MiSaveas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiSaveas.Click
        MenuItems(24) = MenuItems(24) + 1

    End Sub
End Class
