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

End Class
