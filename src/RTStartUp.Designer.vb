Partial Public Class RTStartUp
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MiQuit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MiAbout As System.Windows.Forms.MenuItem
    Friend WithEvents MiYourMenu As System.Windows.Forms.MenuItem
    Friend WithEvents MiInstructions As System.Windows.Forms.MenuItem
    Friend WithEvents MiConsole As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MiConsoleBlank As System.Windows.Forms.MenuItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents ZNV As System.Windows.Forms.Timer
    Friend WithEvents MiNew As System.Windows.Forms.MenuItem
    Friend WithEvents MiOpen As System.Windows.Forms.MenuItem
    Friend WithEvents MiSep As System.Windows.Forms.MenuItem
    Friend WithEvents MiSave As System.Windows.Forms.MenuItem
    Friend WithEvents MiSaveas As System.Windows.Forms.MenuItem
    Friend WithEvents MiSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents MI1 As System.Windows.Forms.MenuItem
    Friend WithEvents MI2 As System.Windows.Forms.MenuItem
    Friend WithEvents MI3 As System.Windows.Forms.MenuItem
    Friend WithEvents MI4 As System.Windows.Forms.MenuItem
    Friend WithEvents MI5 As System.Windows.Forms.MenuItem
    Friend WithEvents MI6 As System.Windows.Forms.MenuItem
    Friend WithEvents MI7 As System.Windows.Forms.MenuItem
    Friend WithEvents MI8 As System.Windows.Forms.MenuItem
    Friend WithEvents MI9 As System.Windows.Forms.MenuItem
    Friend WithEvents MI10 As System.Windows.Forms.MenuItem
    Friend WithEvents MI11 As System.Windows.Forms.MenuItem
    Friend WithEvents MI12 As System.Windows.Forms.MenuItem
    Friend WithEvents MI13 As System.Windows.Forms.MenuItem
    Friend WithEvents MI14 As System.Windows.Forms.MenuItem
    Friend WithEvents MI15 As System.Windows.Forms.MenuItem
    Friend WithEvents MI16 As System.Windows.Forms.MenuItem
    Friend WithEvents MI17 As System.Windows.Forms.MenuItem
    Friend WithEvents MI18 As System.Windows.Forms.MenuItem
    Friend WithEvents MI19 As System.Windows.Forms.MenuItem
    Friend WithEvents MI20 As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(RTStartUp))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.MiNew = New System.Windows.Forms.MenuItem()
        Me.MiOpen = New System.Windows.Forms.MenuItem()
        Me.MiSep = New System.Windows.Forms.MenuItem()
        Me.MiSave = New System.Windows.Forms.MenuItem()
        Me.MiSaveas = New System.Windows.Forms.MenuItem()
        Me.MiSep2 = New System.Windows.Forms.MenuItem()
        Me.MiConsole = New System.Windows.Forms.MenuItem()
        Me.MenuItem4 = New System.Windows.Forms.MenuItem()
        Me.MenuItem5 = New System.Windows.Forms.MenuItem()
        Me.MenuItem6 = New System.Windows.Forms.MenuItem()
        Me.MenuItem7 = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.MenuItem8 = New System.Windows.Forms.MenuItem()
        Me.MiConsoleBlank = New System.Windows.Forms.MenuItem()
        Me.MiQuit = New System.Windows.Forms.MenuItem()
        Me.MiYourMenu = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.MiAbout = New System.Windows.Forms.MenuItem()
        Me.MiInstructions = New System.Windows.Forms.MenuItem()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.ZNV = New System.Windows.Forms.Timer(Me.components)
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MiYourMenu, Me.MenuItem2})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MiNew, Me.MiOpen, Me.MiSep, Me.MiSave, Me.MiSaveas, Me.MiSep2, Me.MiConsole, Me.MiConsoleBlank, Me.MiQuit})
        Me.MenuItem1.Text = "File"
        '
        'MiNew
        '
        Me.MiNew.Index = 0
        Me.MiNew.Text = "New"
        Me.MiNew.Visible = False
        '
        'MiOpen
        '
        Me.MiOpen.Index = 1
        Me.MiOpen.Text = "Open"
        Me.MiOpen.Visible = False
        '
        'MiSep
        '
        Me.MiSep.Index = 2
        Me.MiSep.Text = "-"
        Me.MiSep.Visible = False
        '
        'MiSave
        '
        Me.MiSave.Index = 3
        Me.MiSave.Text = "Save"
        Me.MiSave.Visible = False
        '
        'MiSaveas
        '
        Me.MiSaveas.Index = 4
        Me.MiSaveas.Text = "SaveAs"
        Me.MiSaveas.Visible = False
        '
        'MiSep2
        '
        Me.MiSep2.Index = 5
        Me.MiSep2.Text = "-"
        Me.MiSep2.Visible = False
        '
        'MiConsole
        '
        Me.MiConsole.Index = 6
        Me.MiConsole.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem4, Me.MenuItem5, Me.MenuItem6, Me.MenuItem7, Me.MenuItem3, Me.MenuItem8})
        Me.MiConsole.Text = "Console"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 0
        Me.MenuItem4.Text = "Full Console"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 1
        Me.MenuItem5.Text = "No Console"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 2
        Me.MenuItem6.Text = "Mini Console"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 3
        Me.MenuItem7.Text = "Auto Console"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 4
        Me.MenuItem3.Text = "-"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 5
        Me.MenuItem8.Text = "Clear Console"
        '
        'MiConsoleBlank
        '
        Me.MiConsoleBlank.Index = 7
        Me.MiConsoleBlank.Text = "-"
        '
        'MiQuit
        '
        Me.MiQuit.Index = 8
        Me.MiQuit.Text = "Quit"
        '
        'MiYourMenu
        '
        Me.MiYourMenu.Index = 1
        Me.MiYourMenu.Text = "Menu"
        Me.MiYourMenu.Visible = False
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 2
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MiAbout, Me.MiInstructions})
        Me.MenuItem2.Text = "Help"
        '
        'MiAbout
        '
        Me.MiAbout.Index = 0
        Me.MiAbout.Text = "About"
        '
        'MiInstructions
        '
        Me.MiInstructions.Index = 1
        Me.MiInstructions.Text = "Instructions"
        '
        'ZNV
        '
        Me.ZNV.Interval = 600000
        '
        'RTStartUp
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(238, 269)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "RTStartUp"
        Me.Text = "RTStartUp"

    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
