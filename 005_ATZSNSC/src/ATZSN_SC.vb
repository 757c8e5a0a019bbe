' Runs a settings form for a time synchronisation client and keeps its configuration in the
' registry. On load, ReadATZInit parses the stored settings into the shared PRITEVIK_SVR_Client
' fields and this form's fields, and SecChange turns the sync interval into seconds. A timer then
' counts ticks against that interval and calls InitSync when it is reached. On closing, the same
' settings are written back in the same colon-separated form. Minimising hides the form behind a
' tray icon, and the tray menu restores it, syncs at once or closes it.
Imports System
Imports System.Reflection
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Object
Imports System.ComponentModel

Public Class ATZSN_SC

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Const ATZ_Soft As String = "Software\Atomic Time Zone"
    Private Const SURegistry As String = "SOFTWARE\MICROSOFT\WINDOWS\CURRENTVERSION\RUN"
    ''' <summary>
    ''' svrFreN and svrFreQ hold the interval count and unit text exactly as stored, and SecChange
    ''' reads both.
    ''' </summary>
    Private svrFreN As String
    Private svrFreQ As String
    <STAThread()> Shared Sub Main()
        Application.Run(New ATZSN_SC)
    End Sub
    Public Sub ReadATZInit()
        Dim readstring As String
        Dim splitstring() As String

        PRITEVIK_SVR_Client.appPath = Path.GetDirectoryName(Assembly.GetCallingAssembly.Location)
        PRITEVIK_SVR_Client.ATZSCT = DateSerial(2002, 1, 1)

        ' An empty ATZClient value is treated as a first run: the key is created and defaults are
        ' written in the host:count:unit:minimise-flag:port layout.
        readstring = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZClient")
        If readstring = "" Then
            PRITEVIK_Reg.CreateKey(ATZ_Soft)
            PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZClient", "hostname:5:Minute/s:YES:3777")
            PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZClientLOG", "YES")
            PRITEVIK_SVR_Client.ClientLOGS = True
            svrFreN = "5"
            svrFreQ = "Minute/s"
            PRITEVIK_SVR_Client.svrPort = 3777
            SecChange()
        Else
            ' The stored value "hostname:5:Minute/s:YES:3777" splits into five fields, indexed 0
            ' to 4.
            splitstring = Split(readstring, ":")
            PRITEVIK_SVR_Client.ATZSHost = splitstring(0)
            svrFreN = splitstring(1)
            svrFreQ = splitstring(2)

            If splitstring(3) = "YES" Then OpenMinC.Checked = True
            ' Any field count other than five gets port 3777, and the value is rewritten with that
            ' port appended so the next read finds all five fields.
            If UBound(splitstring) <> 4 Then
                Dim updatestring As String
                PRITEVIK_SVR_Client.svrPort = 3777
                updatestring = PRITEVIK_SVR_Client.ATZSHost & ":" & svrFreN & ":" & svrFreQ & ":" & splitstring(3) & ":3777"
                PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZClient", updatestring)
            Else
                PRITEVIK_SVR_Client.svrPort = Val(splitstring(4))
            End If

            'Read the Second Server
            readstring = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZSCSecondary")
            If readstring <> "" Then PRITEVIK_SVR_Client.ATZSSecondary = readstring

            readstring = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZClientLOG")
            ' Only "YES" turns logging on, and an empty value is filled in as "YES". Any other
            ' value leaves ClientLOGS unchanged.
            If readstring = "YES" Then PRITEVIK_SVR_Client.ClientLOGS = True
            If readstring = "" Then
                PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZClientLOG", "YES")
                PRITEVIK_SVR_Client.ClientLOGS = True
            End If
            SecChange()
        End If

        'Check whether the application runs when Windows starts
        readstring = PRITEVIK_Reg.bGetRegValue(SURegistry, "Atomic Time Zone Server - Client.NET")
        ' Any non-empty Run entry counts as enabled. runStartUp records that state so Closing
        ' writes or deletes the entry only when the checkbox differs from it.
        If readstring <> "" Then
            PRITEVIK_SVR_Client.runStartUp = True
            WinStartC.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Converts the count and unit into seconds using the unit's first three letters. For example,
    ''' "5" with "Minute/s" gives 5*60=300, and "2" with "Hour/s" gives 7200. An unknown unit leaves
    ''' the bare count, and a non-numeric count gives 0.
    ''' </summary>
    Public Sub SecChange()
        Dim secUnit As String

        PRITEVIK_SVR_Client.SecstoWait = Val(svrFreN)
        secUnit = Mid(svrFreQ, 1, 3)
        If secUnit = "Min" Then
            PRITEVIK_SVR_Client.SecstoWait = PRITEVIK_SVR_Client.SecstoWait * 60
        ElseIf secUnit = "Hou" Then
            PRITEVIK_SVR_Client.SecstoWait = PRITEVIK_SVR_Client.SecstoWait * 3600
        ElseIf secUnit = "Day" Then
            PRITEVIK_SVR_Client.SecstoWait = PRITEVIK_SVR_Client.SecstoWait * 86400
        End If

    End Sub

    Private Sub SyncNow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SyncNow.Tick

        ' Each tick adds one to SecsWaited, and SecstoWait is in seconds. When the target is
        ' reached, the counter restarts at 0 and the hosts currently typed in the text boxes are
        ' used for the sync.
        PRITEVIK_SVR_Client.SecsWaited = PRITEVIK_SVR_Client.SecsWaited + 1
        If PRITEVIK_SVR_Client.SecsWaited >= PRITEVIK_SVR_Client.SecstoWait Then
            PRITEVIK_SVR_Client.SecsWaited = 0
            PRITEVIK_SVR_Client.ATZSHost = hostAddr.Text
            PRITEVIK_SVR_Client.ATZSSecondary = ATZSHost2.Text
            PRITEVIK_SVR_Client.InitSync()
            tool1.SetToolTip(SyncTxt, " Current Server: " & PRITEVIK_SVR_Client.CurrentATZHost)
        End If
        ' The status text and tray tooltip are copied from the shared fields only when they
        ' differ.
        If PRITEVIK_SVR_Client.txt3777 <> SyncTxt.Text Then SyncTxt.Text = PRITEVIK_SVR_Client.txt3777
        If sysTray.Text <> PRITEVIK_SVR_Client.oldTool Then sysTray.Text = PRITEVIK_SVR_Client.oldTool

    End Sub

    Private Sub ATZSN_SC_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' ReadATZInit must run first, because the controls below are filled from the fields it
        ' sets.
        Call ReadATZInit()
        hostAddr.Text = PRITEVIK_SVR_Client.ATZSHost
        PRITEVIK_SVR_Client.CurrentATZHost = PRITEVIK_SVR_Client.ATZSHost
        ATZSHost2.Text = PRITEVIK_SVR_Client.ATZSSecondary
        SyncV.Text = svrFreN
        SyncFreC.Text = svrFreQ

        logCheck.Checked = PRITEVIK_SVR_Client.ClientLOGS
        ' Setting the minimised state fires Resize, which hides the form and shows the tray icon.
        If OpenMinC.Checked Then Me.WindowState = FormWindowState.Minimized
        Call PRITEVIK_SVR_Client.InitSync()

    End Sub

    Private Sub SyncButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SyncButton.Click

        ' A manual sync also makes the typed host the current server. The secondary host is not
        ' copied here.
        PRITEVIK_SVR_Client.ATZSHost = hostAddr.Text
        PRITEVIK_SVR_Client.CurrentATZHost = hostAddr.Text
        Call PRITEVIK_SVR_Client.InitSync()
        tool1.SetToolTip(SyncTxt, " Current Server: " & PRITEVIK_SVR_Client.CurrentATZHost)

    End Sub

    Private Sub SyncFreC_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SyncFreC.SelectedIndexChanged

        svrFreQ = SyncFreC.Text
        Call SecChange()

    End Sub

    ''' <summary>
    ''' A new count takes effect only when Enter is pressed. Typing without Enter leaves svrFreN
    ''' unchanged, so the old count is also what Closing saves.
    ''' </summary>
    Private Sub SyncV_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SyncV.KeyPress

        If e.KeyChar = vbCr Then
            svrFreN = SyncV.Text
            Call SecChange()
        End If

    End Sub

    Private Sub logCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles logCheck.CheckedChanged

        PRITEVIK_SVR_Client.ClientLOGS = logCheck.Checked

    End Sub

    Private Sub ATZSN_SC_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim updatestring As String

        ' Rebuilds the five-field value that ReadATZInit expects, for example
        ' "hostname:5:Minute/s:NO:3777".
        updatestring = PRITEVIK_SVR_Client.ATZSHost & ":" & svrFreN & ":" & svrFreQ & ":"
        If OpenMinC.Checked = True Then
            updatestring = updatestring & "YES"
        Else
            updatestring = updatestring & "NO"
        End If
        updatestring = updatestring & ":" & PRITEVIK_SVR_Client.svrPort

        ' A blank secondary box removes the stored secondary instead of saving an empty value.
        If ATZSHost2.Text <> "" Then PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSCSecondary", ATZSHost2.Text) Else PRITEVIK_Reg.DeleteValue(ATZ_Soft, "ATZSCSecondary")

        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZClient", updatestring)

        'Set or delete the Windows Startup
        If PRITEVIK_SVR_Client.runStartUp = False And WinStartC.Checked = True Then
            ' The startup entry points at ATZSN_SC.exe in the folder ReadATZInit recorded in
            ' appPath.
            PRITEVIK_Reg.bSetRegValue(SURegistry, "Atomic Time Zone Server - Client.NET", PRITEVIK_SVR_Client.appPath & "\ATZSN_SC.exe")
        ElseIf PRITEVIK_SVR_Client.runStartUp = True And WinStartC.Checked = False Then
            PRITEVIK_Reg.DeleteValue(SURegistry, "Atomic Time Zone Server - Client.NET")
        End If

        If PRITEVIK_SVR_Client.ClientLOGS = True Then PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZClientLOG", "YES")
        If PRITEVIK_SVR_Client.ClientLOGS = False Then PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZClientLOG", "NO")

    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        ' The form is shown again before its state is restored, because Resize hid it when it was
        ' minimised.
        Me.Show()
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        Call PRITEVIK_SVR_Client.InitSync()
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        Me.Close()
    End Sub

    Private Sub ATZSN_SC_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
            sysTray.Visible = True
        Else
            sysTray.Visible = False
        End If
    End Sub
End Class
