Partial Class ATZ_SVR_NET_Config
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

    Friend WithEvents svrStatLBL As System.Windows.Forms.LinkLabel
    Friend WithEvents startSVC As System.Windows.Forms.Button
    Friend WithEvents stopSVC As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents svrStat As System.Windows.Forms.Label
    Friend WithEvents introDesc As System.Windows.Forms.Label
    Friend WithEvents ATZ_HDRlbl As System.Windows.Forms.Label
    Friend WithEvents ApplyC As System.Windows.Forms.Button
    Friend WithEvents ATZ_LogoPic As System.Windows.Forms.PictureBox
    Friend WithEvents ServersCMB As System.Windows.Forms.ComboBox
    Friend WithEvents SyncEverylbl As System.Windows.Forms.Label
    Friend WithEvents ATZ_TV As System.Windows.Forms.TreeView
    Friend WithEvents IL1 As System.Windows.Forms.ImageList
    Friend WithEvents SVR_Frame As System.Windows.Forms.GroupBox
    Friend WithEvents SyncN As System.Windows.Forms.TextBox
    Friend WithEvents prtTxt As System.Windows.Forms.TextBox
    Friend WithEvents eSVRc As System.Windows.Forms.CheckBox
    Friend WithEvents eTCPc As System.Windows.Forms.CheckBox
    Friend WithEvents SyncIntC As System.Windows.Forms.ComboBox
    Friend WithEvents eUDPc As System.Windows.Forms.CheckBox
    Friend WithEvents onPRTlbl As System.Windows.Forms.Label
    Friend WithEvents eTCPTool As System.Windows.Forms.ToolTip
    Friend WithEvents IML As System.Windows.Forms.ImageList
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents svrRegion As System.Windows.Forms.ComboBox
    Friend WithEvents selTZButton As System.Windows.Forms.Button
    Friend WithEvents eLogc As System.Windows.Forms.CheckBox
    Friend WithEvents RandomCheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents flagPic As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ATZ_SVR_NET_Config))
        Me.ATZ_TV = New System.Windows.Forms.TreeView
        Me.IL1 = New System.Windows.Forms.ImageList(Me.components)
        Me.IML = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.introDesc = New System.Windows.Forms.Label
        Me.ATZ_HDRlbl = New System.Windows.Forms.Label
        Me.ATZ_LogoPic = New System.Windows.Forms.PictureBox
        Me.SVR_Frame = New System.Windows.Forms.GroupBox
        Me.prtTxt = New System.Windows.Forms.TextBox
        Me.onPRTlbl = New System.Windows.Forms.Label
        Me.eUDPc = New System.Windows.Forms.CheckBox
        Me.eTCPc = New System.Windows.Forms.CheckBox
        Me.eSVRc = New System.Windows.Forms.CheckBox
        Me.eTCPTool = New System.Windows.Forms.ToolTip(Me.components)
        Me.svrStatLBL = New System.Windows.Forms.LinkLabel
        Me.Label1 = New System.Windows.Forms.Label
        Me.flagPic = New System.Windows.Forms.PictureBox
        Me.ServersCMB = New System.Windows.Forms.ComboBox
        Me.SyncEverylbl = New System.Windows.Forms.Label
        Me.SyncN = New System.Windows.Forms.TextBox
        Me.SyncIntC = New System.Windows.Forms.ComboBox
        Me.RandomCheck = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.svrRegion = New System.Windows.Forms.ComboBox
        Me.selTZButton = New System.Windows.Forms.Button
        Me.eLogc = New System.Windows.Forms.CheckBox
        Me.svrStat = New System.Windows.Forms.Label
        Me.startSVC = New System.Windows.Forms.Button
        Me.stopSVC = New System.Windows.Forms.Button
        Me.ApplyC = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.SVR_Frame.SuspendLayout()
        Me.SuspendLayout()
        '
        'ATZ_TV
        '
        Me.ATZ_TV.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ATZ_TV.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold)
        Me.ATZ_TV.HotTracking = True
        Me.ATZ_TV.ImageList = Me.IL1
        Me.ATZ_TV.Indent = 19
        Me.ATZ_TV.Location = New System.Drawing.Point(1, 65)
        Me.ATZ_TV.Name = "ATZ_TV"
        Me.ATZ_TV.Nodes.AddRange(New System.Windows.Forms.TreeNode() {New System.Windows.Forms.TreeNode("ATZ Servers", New System.Windows.Forms.TreeNode() {New System.Windows.Forms.TreeNode("Daytime Service"), New System.Windows.Forms.TreeNode("Time Service"), New System.Windows.Forms.TreeNode("NTP/SNTP v3,4"), New System.Windows.Forms.TreeNode("UnixTime Service"), New System.Windows.Forms.TreeNode("ATZ Server Client")}), New System.Windows.Forms.TreeNode("About/Registration")})
        Me.ATZ_TV.Scrollable = False
        Me.ATZ_TV.ShowPlusMinus = False
        Me.ATZ_TV.ShowRootLines = False
        Me.ATZ_TV.Size = New System.Drawing.Size(183, 143)
        Me.ATZ_TV.TabIndex = 0
        '
        'IL1
        '
        Me.IL1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.IL1.ImageSize = New System.Drawing.Size(16, 16)
        Me.IL1.ImageStream = CType(resources.GetObject("IL1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IL1.TransparentColor = System.Drawing.Color.Transparent
        '
        'IML
        '
        Me.IML.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.IML.ImageSize = New System.Drawing.Size(16, 16)
        Me.IML.ImageStream = CType(resources.GetObject("IML.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IML.TransparentColor = System.Drawing.Color.Transparent
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.White
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.introDesc, Me.ATZ_HDRlbl, Me.ATZ_LogoPic})
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox1.Location = New System.Drawing.Point(-1, -6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(399, 70)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        '
        'introDesc
        '
        Me.introDesc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.introDesc.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.introDesc.Location = New System.Drawing.Point(85, 33)
        Me.introDesc.Name = "introDesc"
        Me.introDesc.Size = New System.Drawing.Size(300, 32)
        Me.introDesc.TabIndex = 5
        Me.introDesc.Text = "Service Configuration and advanced settings."
        '
        'ATZ_HDRlbl
        '
        Me.ATZ_HDRlbl.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ATZ_HDRlbl.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ATZ_HDRlbl.Location = New System.Drawing.Point(73, 11)
        Me.ATZ_HDRlbl.Name = "ATZ_HDRlbl"
        Me.ATZ_HDRlbl.Size = New System.Drawing.Size(320, 24)
        Me.ATZ_HDRlbl.TabIndex = 4
        Me.ATZ_HDRlbl.Text = "Atomic Time Zone Server.NET"
        '
        'ATZ_LogoPic
        '
        Me.ATZ_LogoPic.Image = CType(resources.GetObject("ATZ_LogoPic.Image"), System.Drawing.Bitmap)
        Me.ATZ_LogoPic.Location = New System.Drawing.Point(8, 14)
        Me.ATZ_LogoPic.Name = "ATZ_LogoPic"
        Me.ATZ_LogoPic.Size = New System.Drawing.Size(59, 46)
        Me.ATZ_LogoPic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.ATZ_LogoPic.TabIndex = 3
        Me.ATZ_LogoPic.TabStop = False
        '
        'SVR_Frame
        '
        Me.SVR_Frame.Controls.AddRange(New System.Windows.Forms.Control() {Me.prtTxt, Me.onPRTlbl, Me.eUDPc, Me.eTCPc, Me.eSVRc})
        Me.SVR_Frame.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SVR_Frame.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.SVR_Frame.Location = New System.Drawing.Point(185, 64)
        Me.SVR_Frame.Name = "SVR_Frame"
        Me.SVR_Frame.Size = New System.Drawing.Size(208, 64)
        Me.SVR_Frame.TabIndex = 2
        Me.SVR_Frame.TabStop = False
        Me.SVR_Frame.Text = "Daytime Service Server"
        '
        'prtTxt
        '
        Me.prtTxt.Location = New System.Drawing.Point(152, 16)
        Me.prtTxt.MaxLength = 5
        Me.prtTxt.Name = "prtTxt"
        Me.prtTxt.Size = New System.Drawing.Size(48, 23)
        Me.prtTxt.TabIndex = 4
        '
        'onPRTlbl
        '
        Me.onPRTlbl.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.onPRTlbl.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.onPRTlbl.Location = New System.Drawing.Point(88, 20)
        Me.onPRTlbl.Name = "onPRTlbl"
        Me.onPRTlbl.Size = New System.Drawing.Size(64, 16)
        Me.onPRTlbl.TabIndex = 3
        Me.onPRTlbl.Text = "on Port:"
        '
        'eUDPc
        '
        Me.eUDPc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eUDPc.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.eUDPc.Location = New System.Drawing.Point(101, 43)
        Me.eUDPc.Name = "eUDPc"
        Me.eUDPc.Size = New System.Drawing.Size(105, 16)
        Me.eUDPc.TabIndex = 2
        Me.eUDPc.Text = "Enable UDP"
        '
        'eTCPc
        '
        Me.eTCPc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eTCPc.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.eTCPc.Location = New System.Drawing.Point(6, 43)
        Me.eTCPc.Name = "eTCPc"
        Me.eTCPc.Size = New System.Drawing.Size(95, 16)
        Me.eTCPc.TabIndex = 1
        Me.eTCPc.Text = "Enable TCP"
        '
        'eSVRc
        '
        Me.eSVRc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eSVRc.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.eSVRc.Location = New System.Drawing.Point(6, 20)
        Me.eSVRc.Name = "eSVRc"
        Me.eSVRc.Size = New System.Drawing.Size(72, 16)
        Me.eSVRc.TabIndex = 0
        Me.eSVRc.Text = "Enable"
        '
        'svrStatLBL
        '
        Me.svrStatLBL.Cursor = System.Windows.Forms.Cursors.Hand
        Me.svrStatLBL.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.svrStatLBL.LinkArea = New System.Windows.Forms.LinkArea(0, 0)
        Me.svrStatLBL.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.svrStatLBL.Location = New System.Drawing.Point(192, 134)
        Me.svrStatLBL.Name = "svrStatLBL"
        Me.svrStatLBL.Size = New System.Drawing.Size(200, 51)
        Me.svrStatLBL.TabIndex = 5
        Me.svrStatLBL.Text = "This Server is: Disabled"
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 212)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(184, 16)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Server Synchronization"
        '
        'flagPic
        '
        Me.flagPic.Location = New System.Drawing.Point(9, 233)
        Me.flagPic.Name = "flagPic"
        Me.flagPic.Size = New System.Drawing.Size(24, 21)
        Me.flagPic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.flagPic.TabIndex = 7
        Me.flagPic.TabStop = False
        '
        'ServersCMB
        '
        Me.ServersCMB.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServersCMB.Location = New System.Drawing.Point(34, 230)
        Me.ServersCMB.Name = "ServersCMB"
        Me.ServersCMB.Size = New System.Drawing.Size(355, 23)
        Me.ServersCMB.TabIndex = 8
        '
        'SyncEverylbl
        '
        Me.SyncEverylbl.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SyncEverylbl.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncEverylbl.Location = New System.Drawing.Point(6, 261)
        Me.SyncEverylbl.Name = "SyncEverylbl"
        Me.SyncEverylbl.Size = New System.Drawing.Size(116, 16)
        Me.SyncEverylbl.TabIndex = 9
        Me.SyncEverylbl.Text = "Synchronize Every:"
        '
        'SyncN
        '
        Me.SyncN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncN.Location = New System.Drawing.Point(124, 258)
        Me.SyncN.Name = "SyncN"
        Me.SyncN.Size = New System.Drawing.Size(32, 21)
        Me.SyncN.TabIndex = 10
        Me.SyncN.Text = "59"
        '
        'SyncIntC
        '
        Me.SyncIntC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncIntC.Items.AddRange(New Object() {"Second/s", "Minute/s", "Hour/s", "Day/s"})
        Me.SyncIntC.Location = New System.Drawing.Point(160, 257)
        Me.SyncIntC.Name = "SyncIntC"
        Me.SyncIntC.Size = New System.Drawing.Size(88, 23)
        Me.SyncIntC.TabIndex = 11
        Me.SyncIntC.Text = "Minute/s"
        '
        'RandomCheck
        '
        Me.RandomCheck.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.RandomCheck.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RandomCheck.Location = New System.Drawing.Point(256, 259)
        Me.RandomCheck.Name = "RandomCheck"
        Me.RandomCheck.Size = New System.Drawing.Size(136, 20)
        Me.RandomCheck.TabIndex = 12
        Me.RandomCheck.Text = "Randomize Servers"
        '
        'Label2
        '
        Me.Label2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(6, 290)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(50, 16)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Region:"
        '
        'svrRegion
        '
        Me.svrRegion.DropDownWidth = 300
        Me.svrRegion.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.svrRegion.Items.AddRange(New Object() {"NA - North America [USA, Canada, Mexico]", "SA - South America [Chile , Brazil, Columbia]", "EU - Europe [UK, Spain, Italy, France]", "AF - Africa [Kenya, Egypt, South Africa]", "AW - West Asia [Afghanistan, Russia, Indonesia]", "AE - East Asia [Bangladesh, Thailand, India, China]", "AP - Asia Pacific [Australia, Japan, New Zealand]"})
        Me.svrRegion.Location = New System.Drawing.Point(58, 287)
        Me.svrRegion.Name = "svrRegion"
        Me.svrRegion.Size = New System.Drawing.Size(230, 23)
        Me.svrRegion.TabIndex = 14
        '
        'selTZButton
        '
        Me.selTZButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.selTZButton.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.selTZButton.Location = New System.Drawing.Point(293, 286)
        Me.selTZButton.Name = "selTZButton"
        Me.selTZButton.Size = New System.Drawing.Size(96, 24)
        Me.selTZButton.TabIndex = 15
        Me.selTZButton.Text = "This Time Zone"
        '
        'eLogc
        '
        Me.eLogc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eLogc.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.eLogc.Location = New System.Drawing.Point(6, 316)
        Me.eLogc.Name = "eLogc"
        Me.eLogc.Size = New System.Drawing.Size(322, 20)
        Me.eLogc.TabIndex = 16
        Me.eLogc.Text = "Enable WC3 Extended Logging (log Client Syncs)."
        '
        'svrStat
        '
        Me.svrStat.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.svrStat.Location = New System.Drawing.Point(6, 344)
        Me.svrStat.Name = "svrStat"
        Me.svrStat.Size = New System.Drawing.Size(260, 34)
        Me.svrStat.TabIndex = 17
        Me.svrStat.Text = "The ATZ Server.NET Service is:"
        '
        'startSVC
        '
        Me.startSVC.Enabled = False
        Me.startSVC.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.startSVC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.startSVC.Location = New System.Drawing.Point(269, 346)
        Me.startSVC.Name = "startSVC"
        Me.startSVC.Size = New System.Drawing.Size(58, 24)
        Me.startSVC.TabIndex = 18
        Me.startSVC.Text = "Start"
        '
        'stopSVC
        '
        Me.stopSVC.Enabled = False
        Me.stopSVC.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.stopSVC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stopSVC.Location = New System.Drawing.Point(331, 346)
        Me.stopSVC.Name = "stopSVC"
        Me.stopSVC.Size = New System.Drawing.Size(58, 24)
        Me.stopSVC.TabIndex = 19
        Me.stopSVC.Text = "Stop"
        '
        'ApplyC
        '
        Me.ApplyC.Enabled = False
        Me.ApplyC.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ApplyC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ApplyC.Location = New System.Drawing.Point(309, 384)
        Me.ApplyC.Name = "ApplyC"
        Me.ApplyC.Size = New System.Drawing.Size(80, 24)
        Me.ApplyC.TabIndex = 20
        Me.ApplyC.Text = "Apply"
        '
        'ATZ_SVR_NET_Config
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(395, 414)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ApplyC, Me.stopSVC, Me.startSVC, Me.svrStat, Me.eLogc, Me.selTZButton, Me.svrRegion, Me.Label2, Me.RandomCheck, Me.SyncIntC, Me.SyncN, Me.SyncEverylbl, Me.ServersCMB, Me.flagPic, Me.Label1, Me.svrStatLBL, Me.SVR_Frame, Me.GroupBox1, Me.ATZ_TV})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ATZ_SVR_NET_Config"
        Me.Text = "ATZ Server.NET Service Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.SVR_Frame.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
