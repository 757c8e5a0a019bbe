' A Windows Forms configuration tool for the ATZ Server.NET Windows service. Settings are read
' into the shared PRITEVIK_Reg fields at Load and shown in the controls. Each change handler
' writes the new value back into those fields, sets ApplyChanges and enables ApplyC. The tree
' picks one of five time services, and cSVR records which one the shared checkboxes and port box
' currently edit. ApplyCNow turns every field into colon-separated strings, saves them through
' bSetRegValue, and offers to restart the service through a ServiceController.
Imports System.ServiceProcess

Public Class ATZ_SVR_NET_Config
    ''' <summary>
    ''' Holds 1 to 5 for the service shown in the frame and is set only by ATZSelected. The change
    ''' handlers use it to pick which PRITEVIK_Reg fields to update, and they pass cSVR - 1 back to
    ''' ATZSelected as a tree index to redraw the frame.
    ''' </summary>
    Dim cSVR As Short
    ''' <summary>
    ''' Keeps the About form so that later requests show the same instance instead of creating a new
    ''' one each time.
    ''' </summary>
    Dim lABT As System.Windows.Forms.Form
    ''' <summary>
    ''' Every editing handler sets this flag. Closing reads it to decide whether to ask about
    ''' saving, and ApplyCNow clears it.
    ''' </summary>
    Dim ApplyChanges As Boolean
    ''' <summary>
    ''' Created in Load and shared by ApplyCNow and the start and stop buttons. If it cannot be set
    ''' up, Load ends the application.
    ''' </summary>
    Dim ATZ_Svc As ServiceController
    ''' <summary>
    ''' Prefix for every svrStat text; the status name is always appended on the second line.
    ''' </summary>
    Dim ATZ_IS As String = "The ATZ Server.NET Service is: " & vbCrLf & "     "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Windows Forms needs the main thread to run in a single-threaded COM apartment, which this
    ''' attribute requests.
    ''' </summary>
    <STAThread()> _
    Shared Sub Main()
        System.Windows.Forms.Application.Run(New ATZ_SVR_NET_Config())
    End Sub

    Private Sub ATZ_SVR_NET_Config_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Must run before any control is filled, because all of the values read below come from
        ' the fields it loads.
        PRITEVIK_Reg.ReadATZFile()
        System.Windows.Forms.Application.DoEvents()

        'startup and init stuff
        'populate the servers combo box
        'set up tt for port and Sync N# text box
        InitSVRCombo()
        ' Setting these controls can raise their change handlers, which mark the settings as
        ' changed. ApplyC is disabled again at the end of Load for that reason.
        SyncN.Text = PRITEVIK_Reg.SyncV.ToString
        SyncIntC.Text = PRITEVIK_Reg.SecStr
        RandomCheck.Checked = PRITEVIK_Reg.RandomSync
        eTCPTool.SetToolTip(Me.prtTxt, " Hit Enter to register a Port Change ")
        ATZ_TV.ExpandAll()
        ' Loads the first tree entry into the frame and sets cSVR to 1. It returns without doing
        ' anything if the tree has no selected node.
        ATZSelected(0) ' get us started in daytime
        ' The two-letter code stored for the region maps to list position 0 to 6, so the list
        ' items must stay in this order. svrRegion_SelectedIndexChanged reads the code back from
        ' the first two characters of the item text. A code that matches none of these cases
        ' leaves the selection unchanged.
        Select Case PRITEVIK_Reg.GlobalTZCode
            Case "NA" : svrRegion.SelectedItem = svrRegion.Items.Item(0)
            Case "SA" : svrRegion.SelectedItem = svrRegion.Items.Item(1)
            Case "EU" : svrRegion.SelectedItem = svrRegion.Items.Item(2)
            Case "AF" : svrRegion.SelectedItem = svrRegion.Items.Item(3)
            Case "AW" : svrRegion.SelectedItem = svrRegion.Items.Item(4)
            Case "AE" : svrRegion.SelectedItem = svrRegion.Items.Item(5)
            Case "AP" : svrRegion.SelectedItem = svrRegion.Items.Item(6)
        End Select
        eLogc.Checked = PRITEVIK_Reg.ATZLogs
        ' This must come after every control assignment above, because their handlers turn the
        ' button back on. Activated relies on it being off to clear ApplyChanges.
        ApplyC.Enabled = False
        'get the server / service 
        Try
            ' The constructor does not contact the service manager; reading Status does. If the
            ' service is not installed, that read throws, and control moves to the Catch.
            ATZ_Svc = New System.ServiceProcess.ServiceController("ATZ Server.NET Service")
            svrStat.Text = ATZ_IS & ATZ_Svc.Status.ToString
            ' The comparison uses the status name. Any state other than Running, including the
            ' pending states, enables the start button instead.
            If ATZ_Svc.Status.ToString = "Running" Then
                stopSVC.Enabled = True
            Else
                startSVC.Enabled = True
            End If
        Catch ex As Exception
            MsgBox("The ATZ Server.NET Service is not installed on this machine." & vbCrLf & vbCrLf & "Please refer to the documention for installing the service.", MsgBoxStyle.Critical, PRITEVIK_TITLE)
            ' ApplyChanges is cleared first so that the Closing handler, if it runs, does not
            ' offer to save.
            ApplyChanges = False
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Copies the checkbox into the enabled flag of service cSVR; each pair of Ifs amounts to a
    ''' plain assignment. ATZSelected itself sets eSVRc.Checked, so this handler also runs while a
    ''' service is being loaded. In that case it writes back the value just read, and the redraw
    ''' finds the checkbox already matching, so no further event fires.
    ''' </summary>
    Private Sub eSVRc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eSVRc.CheckedChanged
        ApplyChanges = True
        ApplyC.Enabled = True

        Try
            Select Case cSVR
                Case 1
                    If PRITEVIK_Reg.s13e = False And eSVRc.Checked = True Then PRITEVIK_Reg.s13e = True
                    If PRITEVIK_Reg.s13e = True And eSVRc.Checked = False Then PRITEVIK_Reg.s13e = False
                Case 2
                    If PRITEVIK_Reg.s37e = False And eSVRc.Checked = True Then PRITEVIK_Reg.s37e = True
                    If PRITEVIK_Reg.s37e = True And eSVRc.Checked = False Then PRITEVIK_Reg.s37e = False
                Case 3
                    If PRITEVIK_Reg.s123e = False And eSVRc.Checked = True Then PRITEVIK_Reg.s123e = True
                    If PRITEVIK_Reg.s123e = True And eSVRc.Checked = False Then PRITEVIK_Reg.s123e = False
                Case 4
                    If PRITEVIK_Reg.s519e = False And eSVRc.Checked = True Then PRITEVIK_Reg.s519e = True
                    If PRITEVIK_Reg.s519e = True And eSVRc.Checked = False Then PRITEVIK_Reg.s519e = False
                Case 5
                    If PRITEVIK_Reg.s3777e = False And eSVRc.Checked = True Then PRITEVIK_Reg.s3777e = True
                    If PRITEVIK_Reg.s3777e = True And eSVRc.Checked = False Then PRITEVIK_Reg.s3777e = False
            End Select

            ' Redraws the frame so the status label's Enabled/Disabled text follows the checkbox.
            ATZSelected(cSVR - 1)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub ATZ_TV_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles ATZ_TV.AfterSelect
        ' Passing True lets ATZSelected tell a real tree click apart from calls made by the
        ' handlers. Only a real click can open the About form.
        ATZSelected(ATZ_TV.SelectedNode.Index, True)
    End Sub

    ''' <summary>
    ''' Maps a tree node index 0..4 to cSVR 1..5 and loads that service's port, flags and counters
    ''' into the frame. Indexes 5 and 8 return with nothing changed. bTree is True only when the
    ''' tree's selection calls it.
    ''' </summary>
    Sub ATZSelected(ByVal isel As Short, Optional ByVal bTree As Boolean = False)
        ' take care of obvious tv clicks block
        If ATZ_TV.SelectedNode Is Nothing Then Exit Sub
        'initialize the controls and set them
        If eTCPc.Enabled = False Then eTCPc.Enabled = True ' avoid monkey business
        ' Clears any tooltip left over from the SNTP case; Case 2 sets it again when SNTP is
        ' shown.
        eTCPTool.SetToolTip(Me.SVR_Frame, "")
        'when isel = 0 we have a node beginning
        Dim SRVst As String, nprt As Short, ieE As Boolean, ietc As Boolean, ieup As Boolean
        Dim TSTt As Short, TSTu As Short, outs As String
        Select Case isel
            Case 0 ' daytime
                cSVR = 1
                nprt = PRITEVIK_Reg.prt13
                ieE = PRITEVIK_Reg.s13e
                TSTt = PRITEVIK_Reg.Total13T
                TSTu = PRITEVIK_Reg.Total13U
                ietc = PRITEVIK_Reg.s13t
                ieup = PRITEVIK_Reg.s13u
                SVR_Frame.Text = "Daytime Service Server"
            Case 1 ' ATZ TM
                ' Node Index counts only among siblings, so an About/Registration node at index 1
                ' also lands here. Selected in the tree, it opens the About form; either way the Time
                ' service settings are loaded.
                If bTree And ATZ_TV.SelectedNode.Text = "About/Registration" Then
                    Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
                    openABT()
                End If
                cSVR = 2
                nprt = PRITEVIK_Reg.prt37
                ieE = PRITEVIK_Reg.s37e
                TSTt = PRITEVIK_Reg.Total37T
                TSTu = PRITEVIK_Reg.Total37U
                ietc = PRITEVIK_Reg.s37t
                ieup = PRITEVIK_Reg.s37u
                SVR_Frame.Text = "Time Service Server"
            Case 2 ' SNTP
                cSVR = 3
                nprt = PRITEVIK_Reg.prt123
                ieE = PRITEVIK_Reg.s123e
                TSTt = 0 ' anticipate the odd Tc - just to force it off
                TSTu = PRITEVIK_Reg.Total123U
                ' The TCP checkbox is forced unchecked for SNTP. Because eTCPc_CheckedChanged has
                ' no case 3, the resulting change event stores nothing for SNTP.
                ietc = False ' fake an off
                ieup = PRITEVIK_Reg.s123u
                eTCPTool.SetToolTip(SVR_Frame, " TCP is not part of the SNTP specification. ")
                ' The checkbox is disabled after its value is decided; the check near the top of
                ' this method enables it again for the next service.
                eTCPc.Enabled = False ' set the control in anticipation time
                SVR_Frame.Text = "SNTP Service Server"
            Case 3 ' 519 Unix Time
                cSVR = 4
                nprt = PRITEVIK_Reg.prt519
                ieE = PRITEVIK_Reg.s519e
                TSTt = PRITEVIK_Reg.Total519T
                TSTu = PRITEVIK_Reg.Total519U
                ietc = PRITEVIK_Reg.s519t
                ieup = PRITEVIK_Reg.s519u
                SVR_Frame.Text = "UnixTime Service Server"
            Case 4 ' 3777 ATZSNC
                cSVR = 5
                nprt = PRITEVIK_Reg.prt3777
                ieE = PRITEVIK_Reg.s3777e
                TSTt = PRITEVIK_Reg.Total3777T
                TSTu = PRITEVIK_Reg.Total3777U
                ietc = PRITEVIK_Reg.s3777t
                ieup = PRITEVIK_Reg.s3777u
                SVR_Frame.Text = "ATZ Server Client Server"
            Case 5
                Exit Sub
            Case 8 ' no Sn 
                Exit Sub


        End Select
        ' Each assignment raises that checkbox's CheckedChanged only when the value actually
        ' differs. cSVR is already set, so those handlers write the same values back for this
        ' service. They also turn on ApplyC, so switching to a service whose flags differ from the
        ' previous one enables Apply even with no edit. eSVRc is set first because the TCP and UDP
        ' handlers store values only while it is checked.
        eSVRc.Checked = ieE
        eTCPc.Checked = ietc
        eUDPc.Checked = ieup
        ' The Short port is converted to text here. The value typed into the box is committed only
        ' by prtTxt_KeyPress.
        prtTxt.Text = nprt
        'set up the linklabel text and its link area
        If ieE = True Then
            SRVst = "Enabled"
        Else
            SRVst = "Disabled"
        End If

        If ietc = True Then
            outs = "TCP: ON - "
        Else
            outs = "TCP: OFF - "
        End If

        If ieup = True Then
            outs = outs & "UDP: ON"
        Else
            outs = outs & "UDP: OFF"
        End If
        ' Builds three lines, for example "This Server is: Enabled", then "TCP: ON - UDP: ON",
        ' then "View Log File", which totals 23 + 2 + 17 + 2 + 13 = 57 characters.
        svrStatLBL.Text = "This Server is: " & SRVst & vbCrLf & outs & vbCrLf & "View Log File"
        ' The link starts at 57 - 14 = 43, the line feed just before "View Log File", and covers
        ' 14 characters, so only that last line is clickable.
        Dim lnk As New LinkArea(Len(svrStatLBL.Text) - 14, 14)
        svrStatLBL.LinkArea = lnk

    End Sub

    ''' <summary>
    ''' The first call creates and shows the form; later calls show the same one again. If Show
    ''' throws, for example because the earlier form was closed and disposed, a new form replaces
    ''' it.
    ''' </summary>
    Sub openABT()
        If lABT Is Nothing Then
            lABT = New ATZ_Server_About
            lABT.Show()
        Else
            Try
                lABT.Show()
            Catch
                lABT = Nothing
                lABT = New ATZ_Server_About
                lABT.Show()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The UDP flag for service cSVR is stored only while the server checkbox is checked. Otherwise
    ''' the checkbox changes but PRITEVIK_Reg keeps its old value and the label is not redrawn,
    ''' although Apply is still enabled.
    ''' </summary>
    Private Sub eUDPc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eUDPc.CheckedChanged
        'Demand RD checked
        ApplyChanges = True
        ApplyC.Enabled = True

        If eSVRc.Checked = True Then
            Select Case cSVR
                Case 1
                    If eUDPc.Checked = True And PRITEVIK_Reg.s13u = False Then PRITEVIK_Reg.s13u = True
                    If eUDPc.Checked = False And PRITEVIK_Reg.s13u = True Then PRITEVIK_Reg.s13u = False
                Case 2
                    If eUDPc.Checked = True And PRITEVIK_Reg.s37u = False Then PRITEVIK_Reg.s37u = True
                    If eUDPc.Checked = False And PRITEVIK_Reg.s37u = True Then PRITEVIK_Reg.s37u = False
                Case 3
                    If eUDPc.Checked = True And PRITEVIK_Reg.s123u = False Then PRITEVIK_Reg.s123u = True
                    If eUDPc.Checked = False And PRITEVIK_Reg.s123u = True Then PRITEVIK_Reg.s123u = False
                Case 4
                    If eUDPc.Checked = True And PRITEVIK_Reg.s519u = False Then PRITEVIK_Reg.s519u = True
                    If eUDPc.Checked = False And PRITEVIK_Reg.s519u = True Then PRITEVIK_Reg.s519u = False
                Case 5
                    If eUDPc.Checked = True And PRITEVIK_Reg.s3777u = False Then PRITEVIK_Reg.s3777u = True
                    If eUDPc.Checked = False And PRITEVIK_Reg.s3777u = True Then PRITEVIK_Reg.s3777u = False


            End Select
            ATZSelected(cSVR - 1)
        End If
    End Sub

    ''' <summary>
    ''' Works the same as the UDP handler but for TCP. SNTP (cSVR 3) has no case here, so its TCP
    ''' setting is never changed from this form.
    ''' </summary>
    Private Sub eTCPc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eTCPc.CheckedChanged
        'Demand RD checked
        ApplyChanges = True
        ApplyC.Enabled = True
        If eSVRc.Checked = True Then
            Select Case cSVR
                Case 1
                    If eTCPc.Checked = True And PRITEVIK_Reg.s13t = False Then PRITEVIK_Reg.s13t = True
                    If eTCPc.Checked = False And PRITEVIK_Reg.s13t = True Then PRITEVIK_Reg.s13t = False
                Case 2
                    If eTCPc.Checked = True And PRITEVIK_Reg.s37t = False Then PRITEVIK_Reg.s37t = True
                    If eTCPc.Checked = False And PRITEVIK_Reg.s37t = True Then PRITEVIK_Reg.s37t = False
                    ' no case 3 - sntp - not supported
                Case 4
                    If eTCPc.Checked = True And PRITEVIK_Reg.s519t = False Then PRITEVIK_Reg.s519t = True
                    If eTCPc.Checked = False And PRITEVIK_Reg.s519t = True Then PRITEVIK_Reg.s519t = False
                Case 5
                    If eTCPc.Checked = True And PRITEVIK_Reg.s3777t = False Then PRITEVIK_Reg.s3777t = True
                    If eTCPc.Checked = False And PRITEVIK_Reg.s3777t = True Then PRITEVIK_Reg.s3777t = False
            End Select
            ATZSelected(cSVR - 1)
        End If
    End Sub

    Private Sub ATZ_SVR_NET_Config_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Choosing No discards the changes.
        If ApplyChanges = True Then
            'modal question - save what u get
            If MsgBox("Would you like to save your Changes?", MsgBoxStyle.YesNo + MsgBoxStyle.Information, PRITEVIK_TITLE) = MsgBoxResult.Yes Then
                ' Saving happens here while closing. If the user agrees to a restart, the close
                ' waits until the restart finishes or times out.
                ApplyCNow()
            End If
        End If

    End Sub

    Private Sub svrRegion_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles svrRegion.SelectedIndexChanged
        ApplyChanges = True
        ApplyC.Enabled = True
        ' Takes the first two characters of the item text as the region code, the same codes Load
        ' maps to positions 0 to 6. CalcRandR then recomputes values that depend on the region.
        PRITEVIK_Reg.GlobalTZCode = Mid(svrRegion.Text, 1, 2)
        PRITEVIK_Reg.CalcRandR() ' set the region specific variables ( regional random added )
    End Sub

    Private Sub selTZButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles selTZButton.Click
        Try
            ' Runs rundll32 to open the Windows Date and Time control panel. If the launch fails,
            ' the error text is shown.
            Shell("rundll32.exe shell32.dll,Control_RunDLL timedate.cpl", 5)
        Catch
            MsgBox(Err.Description)
        End Try
    End Sub


    Private Sub svrStatlbl_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        ATZSelected(cSVR - 1)
    End Sub
    ''' <summary>
    ''' Fills the combo in the same order as ATZ_Svrs, so a combo index equals an array index, which
    ''' ServersCMB_SelectedIndexChanged relies on. When TotalTimeS is zero, the user is told the
    ''' server file is missing and the form is closed.
    ''' </summary>
    Sub InitSVRCombo()
        'This function will initialize the servers combo box with the servers set up Avail at the 
        'ATZ_IS Registered SyncServers/ DIR
        If PRITEVIK_Reg.TotalTimeS = 0 Then
            MsgBox("The File: " & vbCrLf & PRITEVIK_Reg.appPath & "\PRITEVIK_ATZS5.ATZ" & vbCrLf & vbTab & "Could not be found!  Now Exiting Configuration - attempt a reinstall.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, PRITEVIK_TITLE)
            ApplyChanges = False
            Me.Close()
            Exit Sub
        End If
        Dim i As Short
        ' TotalTimeS is used as the last index, and the loop includes it. For example, TotalTimeS
        ' = 3 adds the four names at indexes 0 to 3.
        For i = 0 To PRITEVIK_Reg.TotalTimeS
            ServersCMB.Items.Add(PRITEVIK_Reg.ATZ_Svrs(i).Name)
            ' The stored sync host chooses which entry is shown. No entry is shown when none of
            ' the hosts match it.
            If PRITEVIK_Reg.ATZ_Svrs(i).Host = PRITEVIK_Reg.ATZDSyncH Then
                ServersCMB.Text = PRITEVIK_Reg.ATZ_Svrs(i).Name ' SET ENTRY
                ' Flag numbers start at 1 while the image list starts at 0, so Flag 1 shows image
                ' 0.
                flagPic.Image = IML.Images((PRITEVIK_Reg.ATZ_Svrs(i).Flag) - 1) ' set entry flag
            End If
        Next i

    End Sub

    Private Sub ServersCMB_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ServersCMB.SelectedIndexChanged
        ApplyChanges = True
        ApplyC.Enabled = True
        ' Uses the same flag-to-image offset as InitSVRCombo.
        flagPic.Image = IML.Images((PRITEVIK_Reg.ATZ_Svrs(ServersCMB.SelectedIndex).Flag) - 1)
        PRITEVIK_Reg.TSRemoteHost = PRITEVIK_Reg.ATZ_Svrs(ServersCMB.SelectedIndex).Host
        ' ATZDSyncH is what ApplyCNow saves and what InitSVRCombo matches against at the next
        ' start, so both fields follow the new choice.
        PRITEVIK_Reg.ATZDSyncH = PRITEVIK_Reg.TSRemoteHost
    End Sub

    Private Sub RandomCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RandomCheck.CheckedChanged
        ApplyChanges = True
        ApplyC.Enabled = True
        PRITEVIK_Reg.RandomSync = RandomCheck.Checked
    End Sub

    Private Sub SyncIntC_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SyncIntC.SelectedIndexChanged
        ApplyChanges = True
        ApplyC.Enabled = True
        PRITEVIK_Reg.SecStr = SyncIntC.Text
        ' CalcIntC recomputes values that depend on SecStr, so it must run after SecStr is
        ' updated.
        PRITEVIK_Reg.CalcIntC()

    End Sub

    Private Sub ApplyC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyC.Click
        ApplyCNow()
        ApplyC.Enabled = False
    End Sub
    ''' <summary>
    ''' Writes every setting from PRITEVIK_Reg, not just the ones edited, as named values under
    ''' ATZ_Soft. Each service is saved as enabled:TCP:UDP:port. For example, a service that is
    ''' enabled, with TCP off, UDP on and port 13, gives YES:NO:YES:13.
    ''' </summary>
    Sub ApplyCNow()
        ' Cleared first so that a later close does not ask to save again.
        ApplyChanges = False
        Dim outs As String, sYesNo As String

        Dim outs2 As String
        If PRITEVIK_Reg.RandomSync = True Then
            outs2 = "YES:"
        Else
            outs2 = "NO:"
        End If
        'Sync settings
        outs2 = outs2 & PRITEVIK_Reg.SyncV.ToString & ":" & PRITEVIK_Reg.SecStr & ":" & _
                PRITEVIK_Reg.GlobalTZCode & ":" & PRITEVIK_Reg.NTPVer.ToString

        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "Settings", outs2)

        'service specific settings
        'SNTP

        If PRITEVIK_Reg.s123e = True Then
            outs = "YES:"
        Else
            outs = "NO:"
        End If
        ' no tcp for sn
        outs = outs & "NO:"
        If PRITEVIK_Reg.s123u = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        outs = outs & PRITEVIK_Reg.prt123.ToString
        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "SNTP123", outs)

        'Daytime

        If PRITEVIK_Reg.s13e = True Then
            outs = "YES:"
        Else
            outs = "NO:"
        End If
        If PRITEVIK_Reg.s13t = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        If PRITEVIK_Reg.s13u = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        outs = outs & PRITEVIK_Reg.prt13.ToString
        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "DTS13", outs)

        'Time

        If PRITEVIK_Reg.s37e = True Then
            outs = "YES:"
        Else
            outs = "NO:"
        End If
        If PRITEVIK_Reg.s37t = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        If PRITEVIK_Reg.s37u = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        outs = outs & PRITEVIK_Reg.prt37.ToString
        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "NTP37", outs)


        'UnixTime

        If PRITEVIK_Reg.s519e = True Then
            outs = "YES:"
        Else
            outs = "NO:"
        End If
        If PRITEVIK_Reg.s519t = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        If PRITEVIK_Reg.s519u = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        outs = outs & PRITEVIK_Reg.prt519.ToString
        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "UNIX519", outs)

        'ATZ Server Client

        If PRITEVIK_Reg.s3777e = True Then
            outs = "YES:"
        Else
            outs = "NO:"
        End If
        If PRITEVIK_Reg.s3777t = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        If PRITEVIK_Reg.s3777u = True Then
            outs = outs & "YES:"
        Else
            outs = outs & "NO:"
        End If
        outs = outs & PRITEVIK_Reg.prt3777.ToString
        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZ3777", outs)


        ' config application settings etc.
        ' ATZSN Server

        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZDSyncH", PRITEVIK_Reg.ATZDSyncH)
        ' Logging is stored as the bare word YES or NO, with no trailing colon.
        sYesNo = "NO"
        If PRITEVIK_Reg.ATZLogs = True Then sYesNo = "YES"
        PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "EnableLogging", sYesNo)

        ' CanStop is false when the service is not running, and then the changes are saved without
        ' any restart prompt.
        If ATZ_Svc.CanStop Then
            If MsgBox("You have made changes to the ATZ Server.NET Service." & vbCrLf & vbCrLf & "In order for the changes to take effect, you must restart the service." & vbCrLf & "Restart the ATZ Server.NET Service now?", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information + MsgBoxStyle.YesNo, PRITEVIK_TITLE) = MsgBoxResult.Yes Then
                'do the restart thing
                Try
                    ATZ_Svc.Stop()
                    ' Each wait blocks until the service reaches that state, so stop must fully
                    ' finish before Start is called. A wait gives up after 30 seconds and throws.
                    ' A quick stop or start can pass its pending state between two looks, so those
                    ' waits give up after 2 seconds and go on.
                    Try
                        ATZ_Svc.WaitForStatus(ServiceControllerStatus.StopPending, TimeSpan.FromSeconds(2))
                    Catch
                    End Try
                    svrStat.Text = ATZ_IS & "Stopping"
                    ATZ_Svc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                    svrStat.Text = ATZ_IS & ATZ_Svc.Status.ToString
                    ATZ_Svc.Start()
                    Try
                        ATZ_Svc.WaitForStatus(ServiceControllerStatus.StartPending, TimeSpan.FromSeconds(2))
                    Catch
                    End Try
                    svrStat.Text = ATZ_IS & "ReStarting"
                    ATZ_Svc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
                    svrStat.Text = ATZ_IS & ATZ_Svc.Status.ToString
                Catch ex As Exception
                    MsgBox("ATZSN SVC Service Error: #RS " & ex.Message)
                End Try
            End If
        End If

    End Sub

    Private Sub ATZ_SVR_NET_Config_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Clears what filling the controls at Load marked; changes made since keep Apply on.
        If ApplyC.Enabled = True Then Exit Sub
        ' Reached only when ApplyC is already off; clearing the flag here keeps it consistent with
        ' the button.
        ApplyC.Enabled = False
        ApplyChanges = False
    End Sub

    Private Sub eLogc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eLogc.CheckedChanged
        ' The logging setting does not depend on the selected service, so nothing is redrawn.
        PRITEVIK_Reg.ATZLogs = eLogc.Checked
        ApplyChanges = True
        ApplyC.Enabled = True
    End Sub

    ''' <summary>
    ''' The port is stored only when Enter is pressed. If the user types without pressing Enter and
    ''' then picks another service, ATZSelected overwrites the box and the typed value is lost.
    ''' </summary>
    Private Sub prtTxt_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles prtTxt.KeyPress
        If e.KeyChar = vbCr Then
            ApplyChanges = True
            ApplyC.Enabled = True
            Select Case cSVR
                Case 1
                    ' Val reads the leading number, so 123x gives 123 and text with no leading
                    ' digits gives 0. The status label is not redrawn here.
                    PRITEVIK_Reg.prt13 = Val(prtTxt.Text)
                    If eSVRc.Checked = True Then PRITEVIK_Reg.s13e = True
                Case 2
                    PRITEVIK_Reg.prt37 = Val(prtTxt.Text)
                    If eSVRc.Checked = True Then PRITEVIK_Reg.s37e = True
                Case 3
                    PRITEVIK_Reg.prt123 = Val(prtTxt.Text)
                    If eSVRc.Checked = True Then PRITEVIK_Reg.s123e = True
                Case 4
                    PRITEVIK_Reg.prt519 = Val(prtTxt.Text)
                    If eSVRc.Checked = True Then PRITEVIK_Reg.s519e = True
                Case 5
                    PRITEVIK_Reg.prt3777 = Val(prtTxt.Text)
                    If eSVRc.Checked = True Then PRITEVIK_Reg.s3777e = True
            End Select
        End If
    End Sub

    Private Sub stopSVC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stopSVC.Click
        Try
            ' Stop only sends the request and does not wait, so the label below usually shows a
            ' pending state rather than Stopped.
            ATZ_Svc.Stop()
            stopSVC.Enabled = False
            startSVC.Enabled = True
        Catch ex As Exception
            MsgBox("Unable to stop the service!")
        End Try
        ' Runs whether or not Stop succeeded, so the label shows the real state. Status keeps
        ' what it last read until Refresh.
        ATZ_Svc.Refresh()
        svrStat.Text = ATZ_IS & ATZ_Svc.Status.ToString
    End Sub

    Private Sub startSVC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles startSVC.Click
        Try
            ' If Start throws, the buttons stay as they were. If the wait times out, start has
            ' already been disabled and stop enabled.
            ATZ_Svc.Start()
            startSVC.Enabled = False
            stopSVC.Enabled = True
            ' Blocks the form until the service reports Running; after 30 seconds the wait throws.
            ATZ_Svc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            svrStat.Text = ATZ_IS & ATZ_Svc.Status.ToString
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub svrStatLBL_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles svrStatLBL.LinkClicked
        Dim logFset As Boolean, logfile As String
        Dim dd As String = Format(Now, "dd")
        Dim mm As String = Format(Now, "MM")
        Dim yy As String = Format(Now, "yy")
        ' The name uses the current two-digit day, month and year in that order, so only today's
        ' log can be opened. Dir returns an empty string when the file does not exist.
        logfile = PRITEVIK_Reg.appPath & "\Logs\ATZSN" & dd & mm & yy & ".LOG"
        If Dir(logfile) <> "" Then ' same directory both logs
            logFset = True
        End If
        If logFset = True Then
            ' Svr_log ; Sns_log
            Process.Start(logfile)
        Else
            MsgBox("No such logfile for this day exists as of yet." & vbCrLf & vbCrLf & logfile, MsgBoxStyle.Information, PRITEVIK_TITLE)
        End If


    End Sub
End Class
