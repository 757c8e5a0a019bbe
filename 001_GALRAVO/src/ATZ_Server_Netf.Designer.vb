<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ATZ_Server_Netf
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents svrCurrent As System.Windows.Forms.Label
    Friend WithEvents PWRlbl As System.Windows.Forms.Label
    Friend WithEvents LEDoff As System.Windows.Forms.PictureBox
    Friend WithEvents LEDon As System.Windows.Forms.PictureBox
    Friend WithEvents ATZSVRT1 As System.Windows.Forms.PictureBox
    Friend WithEvents SVRCMBPanel As System.Windows.Forms.Panel
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents optHover As System.Windows.Forms.Label
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents TaskMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents minlbl As System.Windows.Forms.Label
    Friend WithEvents svrTray As System.Windows.Forms.NotifyIcon
    Friend WithEvents SyncEverylbl As System.Windows.Forms.Label
    Friend WithEvents SVRTool As System.Windows.Forms.ToolTip
    Friend WithEvents RandomCheck As System.Windows.Forms.CheckBox
    Friend WithEvents FlagPic As System.Windows.Forms.PictureBox
    Friend WithEvents ServersCMB As System.Windows.Forms.ComboBox
    Friend WithEvents SyncIntC As System.Windows.Forms.ComboBox
    Friend WithEvents SyncN As System.Windows.Forms.TextBox
    Friend WithEvents SyncNow As System.Windows.Forms.Timer
    Friend WithEvents LEDs As System.Windows.Forms.PictureBox
    Friend WithEvents LEDrx As System.Windows.Forms.PictureBox
    Friend WithEvents LEDtx As System.Windows.Forms.PictureBox
    Friend WithEvents LEDt As System.Windows.Forms.PictureBox
    Friend WithEvents LEDu As System.Windows.Forms.PictureBox
    Friend WithEvents IML As System.Windows.Forms.ImageList

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ATZ_Server_Netf))
        Me.IML = New System.Windows.Forms.ImageList(Me.components)
        Me.SyncNow = New System.Windows.Forms.Timer(Me.components)
        Me.LEDs = New System.Windows.Forms.PictureBox
        Me.LEDrx = New System.Windows.Forms.PictureBox
        Me.LEDtx = New System.Windows.Forms.PictureBox
        Me.LEDt = New System.Windows.Forms.PictureBox
        Me.LEDu = New System.Windows.Forms.PictureBox
        Me.ATZSVRT1 = New System.Windows.Forms.PictureBox
        Me.SVRCMBPanel = New System.Windows.Forms.Panel
        Me.FlagPic = New System.Windows.Forms.PictureBox
        Me.SyncIntC = New System.Windows.Forms.ComboBox
        Me.SyncN = New System.Windows.Forms.TextBox
        Me.SyncEverylbl = New System.Windows.Forms.Label
        Me.RandomCheck = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.ServersCMB = New System.Windows.Forms.ComboBox
        Me.SVRTool = New System.Windows.Forms.ToolTip(Me.components)
        Me.svrTray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TaskMenu = New System.Windows.Forms.ContextMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.LEDon = New System.Windows.Forms.PictureBox
        Me.LEDoff = New System.Windows.Forms.PictureBox
        Me.PWRlbl = New System.Windows.Forms.Label
        Me.svrCurrent = New System.Windows.Forms.Label
        Me.minlbl = New System.Windows.Forms.Label
        Me.optHover = New System.Windows.Forms.Label
        Me.SVRCMBPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'IML
        '
        Me.IML.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.IML.ImageSize = New System.Drawing.Size(16, 16)
        Me.IML.ImageStream = CType(resources.GetObject("IML.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IML.TransparentColor = System.Drawing.Color.Transparent
        '
        'SyncNow
        '
        Me.SyncNow.Interval = 1000
        '
        'LEDs
        '
        Me.LEDs.BackColor = System.Drawing.Color.Transparent
        Me.LEDs.Location = New System.Drawing.Point(316, 48)
        Me.LEDs.Name = "LEDs"
        Me.LEDs.Size = New System.Drawing.Size(16, 16)
        Me.LEDs.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LEDs.TabIndex = 9
        Me.LEDs.TabStop = False
        '
        'LEDrx
        '
        Me.LEDrx.BackColor = System.Drawing.Color.Transparent
        Me.LEDrx.Location = New System.Drawing.Point(342, 48)
        Me.LEDrx.Name = "LEDrx"
        Me.LEDrx.Size = New System.Drawing.Size(16, 16)
        Me.LEDrx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LEDrx.TabIndex = 10
        Me.LEDrx.TabStop = False
        '
        'LEDtx
        '
        Me.LEDtx.BackColor = System.Drawing.Color.Transparent
        Me.LEDtx.Location = New System.Drawing.Point(368, 48)
        Me.LEDtx.Name = "LEDtx"
        Me.LEDtx.Size = New System.Drawing.Size(16, 16)
        Me.LEDtx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LEDtx.TabIndex = 11
        Me.LEDtx.TabStop = False
        '
        'LEDt
        '
        Me.LEDt.BackColor = System.Drawing.Color.Transparent
        Me.LEDt.Location = New System.Drawing.Point(329, 64)
        Me.LEDt.Name = "LEDt"
        Me.LEDt.Size = New System.Drawing.Size(16, 16)
        Me.LEDt.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LEDt.TabIndex = 12
        Me.LEDt.TabStop = False
        '
        'LEDu
        '
        Me.LEDu.BackColor = System.Drawing.Color.Transparent
        Me.LEDu.Location = New System.Drawing.Point(355, 64)
        Me.LEDu.Name = "LEDu"
        Me.LEDu.Size = New System.Drawing.Size(16, 16)
        Me.LEDu.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LEDu.TabIndex = 13
        Me.LEDu.TabStop = False
        '
        'ATZSVRT1
        '
        Me.ATZSVRT1.BackColor = System.Drawing.Color.Black
        Me.ATZSVRT1.Image = CType(resources.GetObject("ATZSVRT1.Image"), System.Drawing.Bitmap)
        Me.ATZSVRT1.Location = New System.Drawing.Point(0, 216)
        Me.ATZSVRT1.Name = "ATZSVRT1"
        Me.ATZSVRT1.Size = New System.Drawing.Size(403, 32)
        Me.ATZSVRT1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.ATZSVRT1.TabIndex = 18
        Me.ATZSVRT1.TabStop = False
        '
        'SVRCMBPanel
        '
        Me.SVRCMBPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.FlagPic, Me.SyncIntC, Me.SyncN, Me.SyncEverylbl, Me.RandomCheck, Me.Label1, Me.ServersCMB})
        Me.SVRCMBPanel.Location = New System.Drawing.Point(0, 120)
        Me.SVRCMBPanel.Name = "SVRCMBPanel"
        Me.SVRCMBPanel.Size = New System.Drawing.Size(403, 96)
        Me.SVRCMBPanel.TabIndex = 19
        '
        'FlagPic
        '
        Me.FlagPic.Location = New System.Drawing.Point(9, 27)
        Me.FlagPic.Name = "FlagPic"
        Me.FlagPic.Size = New System.Drawing.Size(24, 21)
        Me.FlagPic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.FlagPic.TabIndex = 13
        Me.FlagPic.TabStop = False
        '
        'SyncIntC
        '
        Me.SyncIntC.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.SyncIntC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncIntC.ForeColor = System.Drawing.Color.Turquoise
        Me.SyncIntC.Items.AddRange(New Object() {"Second/s", "Minute/s", "Hour/s", "Day/s"})
        Me.SyncIntC.Location = New System.Drawing.Point(306, 65)
        Me.SyncIntC.Name = "SyncIntC"
        Me.SyncIntC.Size = New System.Drawing.Size(88, 23)
        Me.SyncIntC.TabIndex = 12
        Me.SyncIntC.Text = "Minute/s"
        '
        'SyncN
        '
        Me.SyncN.AutoSize = False
        Me.SyncN.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.SyncN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncN.ForeColor = System.Drawing.Color.Turquoise
        Me.SyncN.Location = New System.Drawing.Point(269, 65)
        Me.SyncN.Name = "SyncN"
        Me.SyncN.Size = New System.Drawing.Size(32, 23)
        Me.SyncN.TabIndex = 11
        Me.SyncN.Text = "59"
        '
        'SyncEverylbl
        '
        Me.SyncEverylbl.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SyncEverylbl.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncEverylbl.ForeColor = System.Drawing.Color.Aqua
        Me.SyncEverylbl.Location = New System.Drawing.Point(150, 68)
        Me.SyncEverylbl.Name = "SyncEverylbl"
        Me.SyncEverylbl.Size = New System.Drawing.Size(120, 16)
        Me.SyncEverylbl.TabIndex = 10
        Me.SyncEverylbl.Text = "Synchronize Every:"
        '
        'RandomCheck
        '
        Me.RandomCheck.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RandomCheck.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RandomCheck.ForeColor = System.Drawing.Color.Aqua
        Me.RandomCheck.Location = New System.Drawing.Point(16, 50)
        Me.RandomCheck.Name = "RandomCheck"
        Me.RandomCheck.Size = New System.Drawing.Size(226, 16)
        Me.RandomCheck.TabIndex = 9
        Me.RandomCheck.Text = "Randomize Atomic Time Servers"
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Aqua
        Me.Label1.Location = New System.Drawing.Point(6, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(184, 16)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Server Synchronization"
        '
        'ServersCMB
        '
        Me.ServersCMB.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ServersCMB.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServersCMB.ForeColor = System.Drawing.Color.Turquoise
        Me.ServersCMB.Location = New System.Drawing.Point(34, 24)
        Me.ServersCMB.Name = "ServersCMB"
        Me.ServersCMB.Size = New System.Drawing.Size(360, 23)
        Me.ServersCMB.TabIndex = 7
        Me.ServersCMB.Text = "ServersCMB"
        '
        'svrTray
        '
        Me.svrTray.Text = "ATZ Server.NET "
        '
        'TaskMenu
        '
        Me.TaskMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem3, Me.MenuItem4, Me.MenuItem5, Me.MenuItem6})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.OwnerDraw = True
        Me.MenuItem1.Text = "ATZ Server.NET Help"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.OwnerDraw = True
        Me.MenuItem2.Text = "-"
        '
        'MenuItem3
        '
        Me.MenuItem3.DefaultItem = True
        Me.MenuItem3.Index = 2
        Me.MenuItem3.OwnerDraw = True
        Me.MenuItem3.Text = "ATZ Server.NET Setup"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 3
        Me.MenuItem4.OwnerDraw = True
        Me.MenuItem4.Text = "Sync ATZ Server.NET"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 4
        Me.MenuItem5.OwnerDraw = True
        Me.MenuItem5.Text = "-"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 5
        Me.MenuItem6.OwnerDraw = True
        Me.MenuItem6.Text = "Shutdown ATZ Server.NET"
        '
        'LEDon
        '
        Me.LEDon.BackColor = System.Drawing.Color.Transparent
        Me.LEDon.Location = New System.Drawing.Point(408, 59)
        Me.LEDon.Name = "LEDon"
        Me.LEDon.Size = New System.Drawing.Size(16, 16)
        Me.LEDon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LEDon.TabIndex = 20
        Me.LEDon.TabStop = False
        '
        'LEDoff
        '
        Me.LEDoff.BackColor = System.Drawing.Color.Transparent
        Me.LEDoff.Location = New System.Drawing.Point(408, 40)
        Me.LEDoff.Name = "LEDoff"
        Me.LEDoff.Size = New System.Drawing.Size(16, 16)
        Me.LEDoff.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LEDoff.TabIndex = 21
        Me.LEDoff.TabStop = False
        '
        'PWRlbl
        '
        Me.PWRlbl.BackColor = System.Drawing.Color.Transparent
        Me.PWRlbl.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PWRlbl.Location = New System.Drawing.Point(336, 98)
        Me.PWRlbl.Name = "PWRlbl"
        Me.PWRlbl.Size = New System.Drawing.Size(40, 16)
        Me.PWRlbl.TabIndex = 22
        '
        'svrCurrent
        '
        Me.svrCurrent.BackColor = System.Drawing.Color.Black
        Me.svrCurrent.Cursor = System.Windows.Forms.Cursors.Hand
        Me.svrCurrent.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.svrCurrent.ForeColor = System.Drawing.Color.Lime
        Me.svrCurrent.Location = New System.Drawing.Point(18, 35)
        Me.svrCurrent.Name = "svrCurrent"
        Me.svrCurrent.Size = New System.Drawing.Size(291, 47)
        Me.svrCurrent.TabIndex = 23
        Me.svrCurrent.Text = " Initializing..."
        '
        'minlbl
        '
        Me.minlbl.BackColor = System.Drawing.Color.Transparent
        Me.minlbl.Cursor = System.Windows.Forms.Cursors.Hand
        Me.minlbl.Location = New System.Drawing.Point(288, 100)
        Me.minlbl.Name = "minlbl"
        Me.minlbl.Size = New System.Drawing.Size(37, 16)
        Me.minlbl.TabIndex = 24
        '
        'optHover
        '
        Me.optHover.BackColor = System.Drawing.Color.Transparent
        Me.optHover.Cursor = System.Windows.Forms.Cursors.Hand
        Me.optHover.Location = New System.Drawing.Point(56, 96)
        Me.optHover.Name = "optHover"
        Me.optHover.Size = New System.Drawing.Size(56, 24)
        Me.optHover.TabIndex = 25
        '
        'ATZ_Server_Netf
        '
        Me.AutoScale = False
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Bitmap)
        Me.ClientSize = New System.Drawing.Size(403, 120)
        Me.ContextMenu = Me.TaskMenu
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.optHover, Me.minlbl, Me.svrCurrent, Me.LEDoff, Me.LEDon, Me.SVRCMBPanel, Me.ATZSVRT1, Me.LEDu, Me.LEDt, Me.LEDtx, Me.LEDrx, Me.LEDs, Me.PWRlbl})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ATZ_Server_Netf"
        Me.Text = "Atomic Time Zone Server.NET"
        Me.SVRCMBPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
