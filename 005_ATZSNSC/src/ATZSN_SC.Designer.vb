Partial Class ATZSN_SC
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ATZSN_SC))
        Me.SyncNow = New System.Windows.Forms.Timer(Me.components)
        Me.SyncTxt = New System.Windows.Forms.TextBox
        Me.SyncButton = New System.Windows.Forms.Button
        Me.hostAddr = New System.Windows.Forms.TextBox
        Me.Host2LBL = New System.Windows.Forms.Label
        Me.logCheck = New System.Windows.Forms.CheckBox
        Me.WinStartC = New System.Windows.Forms.CheckBox
        Me.OpenMinC = New System.Windows.Forms.CheckBox
        Me.SyncFreC = New System.Windows.Forms.ComboBox
        Me.SyncV = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.sysTray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.CMenu1 = New System.Windows.Forms.ContextMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.ATZSHost2 = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.tool1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'SyncNow
        '
        Me.SyncNow.Enabled = True
        Me.SyncNow.Interval = 1000
        '
        'SyncTxt
        '
        Me.SyncTxt.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncTxt.Location = New System.Drawing.Point(0, 112)
        Me.SyncTxt.Multiline = True
        Me.SyncTxt.Name = "SyncTxt"
        Me.SyncTxt.Size = New System.Drawing.Size(368, 88)
        Me.SyncTxt.TabIndex = 0
        Me.SyncTxt.Text = ""
        '
        'SyncButton
        '
        Me.SyncButton.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncButton.Location = New System.Drawing.Point(240, 85)
        Me.SyncButton.Name = "SyncButton"
        Me.SyncButton.Size = New System.Drawing.Size(120, 24)
        Me.SyncButton.TabIndex = 1
        Me.SyncButton.Text = "Synchronize Now"
        '
        'hostAddr
        '
        Me.hostAddr.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.hostAddr.Location = New System.Drawing.Point(208, 8)
        Me.hostAddr.Name = "hostAddr"
        Me.hostAddr.Size = New System.Drawing.Size(152, 21)
        Me.hostAddr.TabIndex = 3
        Me.hostAddr.Text = "hostname"
        Me.hostAddr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Host2LBL
        '
        Me.Host2LBL.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Host2LBL.Location = New System.Drawing.Point(99, 10)
        Me.Host2LBL.Name = "Host2LBL"
        Me.Host2LBL.Size = New System.Drawing.Size(112, 23)
        Me.Host2LBL.TabIndex = 4
        Me.Host2LBL.Text = "Network Address:"
        '
        'logCheck
        '
        Me.logCheck.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.logCheck.Location = New System.Drawing.Point(9, 36)
        Me.logCheck.Name = "logCheck"
        Me.logCheck.Size = New System.Drawing.Size(72, 24)
        Me.logCheck.TabIndex = 6
        Me.logCheck.Text = "Logging"
        '
        'WinStartC
        '
        Me.WinStartC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WinStartC.Location = New System.Drawing.Point(9, 94)
        Me.WinStartC.Name = "WinStartC"
        Me.WinStartC.Size = New System.Drawing.Size(175, 16)
        Me.WinStartC.TabIndex = 7
        Me.WinStartC.Text = "Run when Windows Starts"
        '
        'OpenMinC
        '
        Me.OpenMinC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OpenMinC.Location = New System.Drawing.Point(9, 73)
        Me.OpenMinC.Name = "OpenMinC"
        Me.OpenMinC.Size = New System.Drawing.Size(119, 19)
        Me.OpenMinC.TabIndex = 8
        Me.OpenMinC.Text = "Open Minimized"
        '
        'SyncFreC
        '
        Me.SyncFreC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncFreC.Items.AddRange(New Object() {"Minute/s", "Hour/s", "Day/s"})
        Me.SyncFreC.Location = New System.Drawing.Point(280, 60)
        Me.SyncFreC.Name = "SyncFreC"
        Me.SyncFreC.Size = New System.Drawing.Size(80, 23)
        Me.SyncFreC.TabIndex = 9
        Me.SyncFreC.Text = "Minute/s"
        '
        'SyncV
        '
        Me.SyncV.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SyncV.Location = New System.Drawing.Point(249, 61)
        Me.SyncV.Name = "SyncV"
        Me.SyncV.Size = New System.Drawing.Size(32, 21)
        Me.SyncV.TabIndex = 10
        Me.SyncV.Text = "15"
        Me.SyncV.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(134, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 16)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Synchronize Every:"
        '
        'sysTray
        '
        Me.sysTray.ContextMenu = Me.CMenu1
        Me.sysTray.Icon = CType(resources.GetObject("sysTray.Icon"), System.Drawing.Icon)
        Me.sysTray.Text = "ATZ Server.NET Server Client"
        '
        'CMenu1
        '
        Me.CMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem3, Me.MenuItem4, Me.MenuItem5})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.Text = "Show ATZ Server.NET Client"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.Text = "-"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 2
        Me.MenuItem3.Text = "Synchronize Now"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 3
        Me.MenuItem4.Text = "-"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 4
        Me.MenuItem5.Text = "Exit"
        '
        'ATZSHost2
        '
        Me.ATZSHost2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ATZSHost2.Location = New System.Drawing.Point(208, 32)
        Me.ATZSHost2.Name = "ATZSHost2"
        Me.ATZSHost2.Size = New System.Drawing.Size(152, 21)
        Me.ATZSHost2.TabIndex = 12
        Me.ATZSHost2.Text = ""
        Me.ATZSHost2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tool1.SetToolTip(Me.ATZSHost2, "Seperate servers by a "";""")
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(108, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(121, 16)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Secondary Servers:"
        '
        'ATZSN_SC
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(368, 197)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ATZSHost2, Me.Label2, Me.hostAddr, Me.SyncV, Me.Label1, Me.SyncFreC, Me.OpenMinC, Me.WinStartC, Me.logCheck, Me.Host2LBL, Me.SyncButton, Me.SyncTxt})
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ATZSN_SC"
        Me.Text = "Atomic Time Zone Server -  Client.NET"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SyncNow As System.Windows.Forms.Timer
    Friend WithEvents tool1 As System.Windows.Forms.ToolTip
    Friend WithEvents SyncTxt As System.Windows.Forms.TextBox
    Friend WithEvents SyncButton As System.Windows.Forms.Button
    Friend WithEvents hostAddr As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Host2LBL As System.Windows.Forms.Label
    Friend WithEvents logCheck As System.Windows.Forms.CheckBox
    Friend WithEvents SyncFreC As System.Windows.Forms.ComboBox
    Friend WithEvents ATZSHost2 As System.Windows.Forms.TextBox
    Friend WithEvents SyncV As System.Windows.Forms.TextBox
    Friend WithEvents WinStartC As System.Windows.Forms.CheckBox
    Friend WithEvents OpenMinC As System.Windows.Forms.CheckBox
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents sysTray As System.Windows.Forms.NotifyIcon
    Friend WithEvents CMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
End Class
