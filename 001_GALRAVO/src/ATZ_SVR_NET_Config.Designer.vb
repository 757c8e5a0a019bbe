Partial Class ATZ_SVR_NET_Config
    Inherits System.Windows.Forms.Form

    Friend WithEvents helpClick As System.Windows.Forms.LinkLabel
    Friend WithEvents optButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents optButton0 As System.Windows.Forms.RadioButton
    Friend WithEvents introDesc As System.Windows.Forms.Label
    Friend WithEvents ATZ_HDRlbl As System.Windows.Forms.Label
    Friend WithEvents LKCopyLBL As System.Windows.Forms.Label
    Friend WithEvents ATZ_LogoPic As System.Windows.Forms.PictureBox
    Friend WithEvents ipBAtxt As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents addButton As System.Windows.Forms.Button
    Friend WithEvents RemoveB As System.Windows.Forms.Button
    Friend WithEvents ATZ_TV As System.Windows.Forms.TreeView
    Friend WithEvents svrSecLST As System.Windows.Forms.ListBox
    Friend WithEvents IL1 As System.Windows.Forms.ImageList
    Friend WithEvents SVR_Frame As System.Windows.Forms.GroupBox
    Friend WithEvents prtTxt As System.Windows.Forms.TextBox
    Friend WithEvents svrSecBox As System.Windows.Forms.GroupBox
    Friend WithEvents eSVRc As System.Windows.Forms.CheckBox
    Friend WithEvents eTCPc As System.Windows.Forms.CheckBox
    Friend WithEvents svrLogBox As System.Windows.Forms.GroupBox
    Friend WithEvents eUDPc As System.Windows.Forms.CheckBox
    Friend WithEvents onPRTlbl As System.Windows.Forms.Label
    Friend WithEvents eTCPTool As System.Windows.Forms.ToolTip
    Friend WithEvents lastIP As System.Windows.Forms.Label
    Friend WithEvents elLogc As System.Windows.Forms.CheckBox
    Friend WithEvents ATZLastHost As System.Windows.Forms.TextBox
    Friend WithEvents svrStatlbl As System.Windows.Forms.Label
    Friend WithEvents selTZButton As System.Windows.Forms.Button
    Friend WithEvents svrTabs As System.Windows.Forms.TabControl
    Friend WithEvents LKU_Update As System.Windows.Forms.Timer
    Friend WithEvents svrTotals As System.Windows.Forms.Label
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents eSysTime As System.Windows.Forms.CheckBox
    Friend WithEvents eRunAtc As System.Windows.Forms.CheckBox
    Friend WithEvents eMinc As System.Windows.Forms.CheckBox
    Friend WithEvents svrRegion As System.Windows.Forms.ComboBox
    Friend WithEvents tollbl As System.Windows.Forms.Label
    Friend WithEvents eLogc As System.Windows.Forms.CheckBox
    Friend WithEvents eSysVal As System.Windows.Forms.TextBox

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ATZ_SVR_NET_Config))
        Me.ATZ_TV = New System.Windows.Forms.TreeView
        Me.IL1 = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.helpClick = New System.Windows.Forms.LinkLabel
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
        Me.eSysVal = New System.Windows.Forms.TextBox
        Me.LKCopyLBL = New System.Windows.Forms.Label
        Me.lastIP = New System.Windows.Forms.Label
        Me.ATZLastHost = New System.Windows.Forms.TextBox
        Me.svrStatlbl = New System.Windows.Forms.Label
        Me.selTZButton = New System.Windows.Forms.Button
        Me.LKU_Update = New System.Windows.Forms.Timer(Me.components)
        Me.svrTabs = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.tollbl = New System.Windows.Forms.Label
        Me.eSysTime = New System.Windows.Forms.CheckBox
        Me.eRunAtc = New System.Windows.Forms.CheckBox
        Me.eMinc = New System.Windows.Forms.CheckBox
        Me.svrRegion = New System.Windows.Forms.ComboBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.svrLogBox = New System.Windows.Forms.GroupBox
        Me.svrTotals = New System.Windows.Forms.Label
        Me.elLogc = New System.Windows.Forms.CheckBox
        Me.eLogc = New System.Windows.Forms.CheckBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.svrSecBox = New System.Windows.Forms.GroupBox
        Me.addButton = New System.Windows.Forms.Button
        Me.optButton1 = New System.Windows.Forms.RadioButton
        Me.optButton0 = New System.Windows.Forms.RadioButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.ipBAtxt = New System.Windows.Forms.TextBox
        Me.RemoveB = New System.Windows.Forms.Button
        Me.svrSecLST = New System.Windows.Forms.ListBox
        Me.GroupBox1.SuspendLayout()
        Me.SVR_Frame.SuspendLayout()
        Me.svrTabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.svrLogBox.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.svrSecBox.SuspendLayout()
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
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.White
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.helpClick, Me.introDesc, Me.ATZ_HDRlbl, Me.ATZ_LogoPic})
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox1.Location = New System.Drawing.Point(-1, -6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(399, 70)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        '
        'helpClick
        '
        Me.helpClick.Cursor = System.Windows.Forms.Cursors.Hand
        Me.helpClick.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.helpClick.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.helpClick.Location = New System.Drawing.Point(264, 51)
        Me.helpClick.Name = "helpClick"
        Me.helpClick.Size = New System.Drawing.Size(128, 16)
        Me.helpClick.TabIndex = 6
        Me.helpClick.TabStop = True
        Me.helpClick.Text = "Click here for help."
        Me.helpClick.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'introDesc
        '
        Me.introDesc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.introDesc.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.introDesc.Location = New System.Drawing.Point(85, 33)
        Me.introDesc.Name = "introDesc"
        Me.introDesc.Size = New System.Drawing.Size(280, 32)
        Me.introDesc.TabIndex = 5
        Me.introDesc.Text = "Server Configuration and advanced settings."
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
        Me.SVR_Frame.Text = "DayTime Service Server"
        '
        'prtTxt
        '
        Me.prtTxt.Location = New System.Drawing.Point(152, 16)
        Me.prtTxt.MaxLength = 5
        Me.prtTxt.Name = "prtTxt"
        Me.prtTxt.Size = New System.Drawing.Size(48, 23)
        Me.prtTxt.TabIndex = 4
        Me.prtTxt.Text = "13"
        '
        'onPRTlbl
        '
        Me.onPRTlbl.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.onPRTlbl.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.onPRTlbl.Location = New System.Drawing.Point(96, 20)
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
        Me.eTCPc.Size = New System.Drawing.Size(104, 16)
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
        'eSysVal
        '
        Me.eSysVal.Location = New System.Drawing.Point(333, 72)
        Me.eSysVal.Name = "eSysVal"
        Me.eSysVal.Size = New System.Drawing.Size(33, 21)
        Me.eSysVal.TabIndex = 17
        Me.eSysVal.Text = "5"
        Me.eSysVal.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.eTCPTool.SetToolTip(Me.eSysVal, "Hit enter to apply change immediately.")
        '
        'LKCopyLBL
        '
        Me.LKCopyLBL.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LKCopyLBL.Location = New System.Drawing.Point(3, 78)
        Me.LKCopyLBL.Name = "LKCopyLBL"
        Me.LKCopyLBL.Size = New System.Drawing.Size(164, 19)
        Me.LKCopyLBL.TabIndex = 6
        Me.LKCopyLBL.Text = "Last User: None."
        Me.LKCopyLBL.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.eTCPTool.SetToolTip(Me.LKCopyLBL, "Click to Place IP in Block/Allow Input")
        '
        'lastIP
        '
        Me.lastIP.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lastIP.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lastIP.Location = New System.Drawing.Point(213, 135)
        Me.lastIP.Name = "lastIP"
        Me.lastIP.Size = New System.Drawing.Size(72, 16)
        Me.lastIP.TabIndex = 3
        Me.lastIP.Text = "Last User:"
        '
        'ATZLastHost
        '
        Me.ATZLastHost.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ATZLastHost.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ATZLastHost.Location = New System.Drawing.Point(289, 133)
        Me.ATZLastHost.MaxLength = 16
        Me.ATZLastHost.Name = "ATZLastHost"
        Me.ATZLastHost.Size = New System.Drawing.Size(104, 22)
        Me.ATZLastHost.TabIndex = 4
        Me.ATZLastHost.Text = "Unknown"
        Me.ATZLastHost.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'svrStatlbl
        '
        Me.svrStatlbl.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.svrStatlbl.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.svrStatlbl.Location = New System.Drawing.Point(192, 157)
        Me.svrStatlbl.Name = "svrStatlbl"
        Me.svrStatlbl.Size = New System.Drawing.Size(200, 51)
        Me.svrStatlbl.TabIndex = 5
        Me.svrStatlbl.Text = "This Server IS: Disabled"
        '
        'selTZButton
        '
        Me.selTZButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.selTZButton.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.selTZButton.Location = New System.Drawing.Point(278, 18)
        Me.selTZButton.Name = "selTZButton"
        Me.selTZButton.Size = New System.Drawing.Size(96, 24)
        Me.selTZButton.TabIndex = 8
        Me.selTZButton.Text = "This Time Zone"
        '
        'LKU_Update
        '
        Me.LKU_Update.Interval = 1000
        '
        'svrTabs
        '
        Me.svrTabs.Controls.AddRange(New System.Windows.Forms.Control() {Me.TabPage1, Me.TabPage2, Me.TabPage3})
        Me.svrTabs.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.svrTabs.Location = New System.Drawing.Point(4, 210)
        Me.svrTabs.Name = "svrTabs"
        Me.svrTabs.SelectedIndex = 0
        Me.svrTabs.Size = New System.Drawing.Size(387, 133)
        Me.svrTabs.TabIndex = 12
        '
        'TabPage1
        '
        Me.TabPage1.Controls.AddRange(New System.Windows.Forms.Control() {Me.selTZButton, Me.GroupBox2})
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(379, 105)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Startup"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.AddRange(New System.Windows.Forms.Control() {Me.eSysVal, Me.tollbl, Me.eSysTime, Me.eRunAtc, Me.eMinc, Me.svrRegion})
        Me.GroupBox2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(5, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(374, 100)
        Me.GroupBox2.TabIndex = 9
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select your region and startup options."
        '
        'tollbl
        '
        Me.tollbl.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tollbl.Location = New System.Drawing.Point(213, 75)
        Me.tollbl.Name = "tollbl"
        Me.tollbl.Size = New System.Drawing.Size(120, 16)
        Me.tollbl.TabIndex = 16
        Me.tollbl.Text = "- Tolerance in seconds"
        '
        'eSysTime
        '
        Me.eSysTime.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eSysTime.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.eSysTime.Location = New System.Drawing.Point(194, 48)
        Me.eSysTime.Name = "eSysTime"
        Me.eSysTime.Size = New System.Drawing.Size(178, 24)
        Me.eSysTime.TabIndex = 15
        Me.eSysTime.Text = "System TimeSecure(TM)"
        '
        'eRunAtc
        '
        Me.eRunAtc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eRunAtc.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.eRunAtc.Location = New System.Drawing.Point(8, 72)
        Me.eRunAtc.Name = "eRunAtc"
        Me.eRunAtc.Size = New System.Drawing.Size(178, 22)
        Me.eRunAtc.TabIndex = 14
        Me.eRunAtc.Text = "Run at Windows Startup."
        '
        'eMinc
        '
        Me.eMinc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eMinc.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.eMinc.Location = New System.Drawing.Point(8, 48)
        Me.eMinc.Name = "eMinc"
        Me.eMinc.Size = New System.Drawing.Size(178, 24)
        Me.eMinc.TabIndex = 13
        Me.eMinc.Text = "Open Minimized"
        '
        'svrRegion
        '
        Me.svrRegion.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.svrRegion.Items.AddRange(New Object() {"NA - North America [USA, Canada, Mexico]", "SA - South America [Chile , Brazil, Columbia]", "EU - Europe [UK, Spain, Italy, France]", "AF - Africa [Kenya, Egypt, South Africa]", "AW - West Asia [Afghanistan, Russia, Indonesia]", "AE - East Asia [Bangladesh, Thailand, India, China]", "AP - Asia Pacific [Australia, Japan, New Zealand]"})
        Me.svrRegion.Location = New System.Drawing.Point(3, 16)
        Me.svrRegion.Name = "svrRegion"
        Me.svrRegion.Size = New System.Drawing.Size(264, 23)
        Me.svrRegion.TabIndex = 12
        '
        'TabPage2
        '
        Me.TabPage2.Controls.AddRange(New System.Windows.Forms.Control() {Me.svrLogBox})
        Me.TabPage2.Location = New System.Drawing.Point(4, 24)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(379, 105)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Logging"
        '
        'svrLogBox
        '
        Me.svrLogBox.Controls.AddRange(New System.Windows.Forms.Control() {Me.svrTotals, Me.elLogc, Me.eLogc})
        Me.svrLogBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.svrLogBox.Location = New System.Drawing.Point(5, 3)
        Me.svrLogBox.Name = "svrLogBox"
        Me.svrLogBox.Size = New System.Drawing.Size(374, 100)
        Me.svrLogBox.TabIndex = 0
        Me.svrLogBox.TabStop = False
        Me.svrLogBox.Text = "Control your server logging abilities."
        '
        'svrTotals
        '
        Me.svrTotals.Location = New System.Drawing.Point(4, 64)
        Me.svrTotals.Name = "svrTotals"
        Me.svrTotals.Size = New System.Drawing.Size(366, 31)
        Me.svrTotals.TabIndex = 12
        Me.svrTotals.Text = "Total Synchronizations:"
        '
        'elLogc
        '
        Me.elLogc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.elLogc.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.elLogc.Location = New System.Drawing.Point(8, 36)
        Me.elLogc.Name = "elLogc"
        Me.elLogc.Size = New System.Drawing.Size(245, 23)
        Me.elLogc.TabIndex = 11
        Me.elLogc.Text = "Log local server synchronizations."
        '
        'eLogc
        '
        Me.eLogc.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.eLogc.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.eLogc.Location = New System.Drawing.Point(8, 15)
        Me.eLogc.Name = "eLogc"
        Me.eLogc.Size = New System.Drawing.Size(322, 24)
        Me.eLogc.TabIndex = 10
        Me.eLogc.Text = "Enable WC3 Extended Logging (log Client Syncs)."
        '
        'TabPage3
        '
        Me.TabPage3.Controls.AddRange(New System.Windows.Forms.Control() {Me.svrSecBox})
        Me.TabPage3.Location = New System.Drawing.Point(4, 24)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(379, 105)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Security"
        '
        'svrSecBox
        '
        Me.svrSecBox.Controls.AddRange(New System.Windows.Forms.Control() {Me.addButton, Me.optButton1, Me.optButton0, Me.LKCopyLBL, Me.Label1, Me.ipBAtxt, Me.RemoveB, Me.svrSecLST})
        Me.svrSecBox.Cursor = System.Windows.Forms.Cursors.Hand
        Me.svrSecBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.svrSecBox.Location = New System.Drawing.Point(5, 3)
        Me.svrSecBox.Name = "svrSecBox"
        Me.svrSecBox.Size = New System.Drawing.Size(374, 100)
        Me.svrSecBox.TabIndex = 0
        Me.svrSecBox.TabStop = False
        Me.svrSecBox.Text = "Control your servers Firewall Security."
        '
        'addButton
        '
        Me.addButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.addButton.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.addButton.Location = New System.Drawing.Point(172, 78)
        Me.addButton.Name = "addButton"
        Me.addButton.Size = New System.Drawing.Size(33, 18)
        Me.addButton.TabIndex = 9
        Me.addButton.Text = "Add"
        '
        'optButton1
        '
        Me.optButton1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.optButton1.Location = New System.Drawing.Point(7, 36)
        Me.optButton1.Name = "optButton1"
        Me.optButton1.Size = New System.Drawing.Size(236, 15)
        Me.optButton1.TabIndex = 8
        Me.optButton1.Text = "Block only listed IP addresses/ranges."
        '
        'optButton0
        '
        Me.optButton0.Checked = True
        Me.optButton0.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.optButton0.Location = New System.Drawing.Point(7, 17)
        Me.optButton0.Name = "optButton0"
        Me.optButton0.Size = New System.Drawing.Size(237, 15)
        Me.optButton0.TabIndex = 7
        Me.optButton0.TabStop = True
        Me.optButton0.Text = "Allow only listed IP addresses/ranges."
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(1, 59)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(171, 20)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Full or partial IP to Allow/Block"
        '
        'ipBAtxt
        '
        Me.ipBAtxt.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ipBAtxt.Location = New System.Drawing.Point(172, 56)
        Me.ipBAtxt.MaxLength = 15
        Me.ipBAtxt.Name = "ipBAtxt"
        Me.ipBAtxt.Size = New System.Drawing.Size(86, 20)
        Me.ipBAtxt.TabIndex = 4
        Me.ipBAtxt.Text = ""
        '
        'RemoveB
        '
        Me.RemoveB.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.RemoveB.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RemoveB.Location = New System.Drawing.Point(204, 78)
        Me.RemoveB.Name = "RemoveB"
        Me.RemoveB.Size = New System.Drawing.Size(55, 18)
        Me.RemoveB.TabIndex = 3
        Me.RemoveB.Text = "Remove"
        '
        'svrSecLST
        '
        Me.svrSecLST.ItemHeight = 15
        Me.svrSecLST.Location = New System.Drawing.Point(258, 17)
        Me.svrSecLST.Name = "svrSecLST"
        Me.svrSecLST.Size = New System.Drawing.Size(113, 79)
        Me.svrSecLST.TabIndex = 0
        '
        'ATZ_SVR_NET_Config
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(395, 344)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.svrStatlbl, Me.ATZLastHost, Me.lastIP, Me.SVR_Frame, Me.GroupBox1, Me.ATZ_TV, Me.svrTabs})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ATZ_SVR_NET_Config"
        Me.Text = "Atomic Time Zone Server.NET Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.SVR_Frame.ResumeLayout(False)
        Me.svrTabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.svrLogBox.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.svrSecBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
