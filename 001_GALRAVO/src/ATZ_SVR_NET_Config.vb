' Lets the user switch on and off five time services on the TCP and UDP transports, change their
' ports, and keep an IP allow or block list. It also saves all of these settings when the form
' closes. cSVR holds the service being shown (1 DayTime, 2 Time, 3 NTP, 4 UnixTime, 5 ATZ). The
' tree index, used as isel, is always cSVR - 1. The checkbox handlers change the shared
' per-service flags (sNNe enabled, sNNt TCP, sNNu UDP), start or stop listeners through
' LoadATZServers and StopATZServers, and then call ATZSelected to redraw. ATZSelected does nothing
' until the first Activated event sets loadOnce, and the LKU_Update timer then refreshes the
' display.
Imports System.ComponentModel
Public Class ATZ_SVR_NET_Config

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Service on display, 1 to 5. It is read from gcSVR on Load, written back by ATZSelected and
    ''' on Closing, and picks the flag set that every handler below acts on.
    ''' </summary>
    Private cSVR As Int16
    ''' <summary>
    ''' Stays False until the first Activated event. ATZSelected returns at once while it is False,
    ''' so control changes made during Load do not redraw or touch the services.
    ''' </summary>
    Private loadOnce As Boolean

#Region " Load Configurations "
    ''' <summary>
    ''' Copies the global settings into the controls. A region code not in the list leaves svrRegion
    ''' unselected. Setting SelectedItem raises svrRegion_SelectedIndexChanged, which writes
    ''' GlobalTZCode back and calls CalcRandR.
    ''' </summary>
    Private Sub ATZ_SVR_NET_Config_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ATZ_TV.ExpandAll()
        Select Case GlobalTZCode
            Case "NA"
                svrRegion.SelectedItem = svrRegion.Items.Item(0)
            Case "SA"
                svrRegion.SelectedItem = svrRegion.Items.Item(1)
            Case "EU"
                svrRegion.SelectedItem = svrRegion.Items.Item(2)
            Case "AF"
                svrRegion.SelectedItem = svrRegion.Items.Item(3)
            Case "AW"
                svrRegion.SelectedItem = svrRegion.Items.Item(4)
            Case "AE"
                svrRegion.SelectedItem = svrRegion.Items.Item(5)
            Case "AP"
                svrRegion.SelectedItem = svrRegion.Items.Item(6)
        End Select
        eLogc.Checked = ATZLogs
        elLogc.Checked = LocLogs
        eMinc.Checked = OpenMinned
        eRunAtc.Checked = RunStartup
        ' eSysVal must be filled before eSysTime is checked. Setting Checked raises
        ' eSysTime_CheckedChanged, which reads eSysVal.Text to set SSysTimeT, and an empty box
        ' there would give 5.
        eSysVal.Text = SSysTimeT
        eSysTime.Checked = SSysTime
        cSVR = gcSVR
        ' Setting Checked from code raises no MouseDown, so loading the mode does not ask
        ' NotifyRuleChange for confirmation.
        If ATZSBlock = True Then optButton1.Checked = True Else optButton0.Checked = True
    End Sub
#End Region

#Region " Change Server Status "
    ''' <summary>
    ''' Turns the whole service in cSVR on or off. Enabling sets the enabled flag and starts one
    ''' listener per transport box that is ticked. Disabling closes the UDP socket if its flag is
    ''' set and stops TCP if a TCP object exists. Each branch acts only when the flag differs from
    ''' the checkbox, so when ATZSelected assigns the same state while switching services, nothing
    ''' restarts.
    ''' </summary>
    Private Sub eSVRc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eSVRc.CheckedChanged
        Try
            Select Case cSVR
                Case 1 ' DT'
                    If (s13e = False) And (eSVRc.Checked = True) Then
                        s13e = True
                        If eTCPc.Checked = True Then LoadATZServers("DayTime", True)
                        If eUDPc.Checked = True Then LoadATZServers("DayTime", False)
                    ElseIf (s13e = True) And (eSVRc.Checked = False) Then
                        s13e = False
                        If s13u = True Then udp13s.Close()
                        If tcp13T Is Nothing = False Then StopATZServers("DayTime", True)
                    End If
                Case 2 ' T'
                    If (s37e = False) And (eSVRc.Checked = True) Then
                        s37e = True
                        If eTCPc.Checked = True Then LoadATZServers("Time", True)
                        If eUDPc.Checked = True Then LoadATZServers("Time", False)
                    ElseIf (s37e = True) And (eSVRc.Checked = False) Then
                        s37e = False
                        If s37u = True Then udp37s.Close()
                        If tcp37T Is Nothing = False Then StopATZServers("Time", True)
                    End If
                ' NTP has only a UDP listener, so there is no TCP start or stop here.
                Case 3 'NTP
                    If (s123e = False) And (eSVRc.Checked = True) Then
                        s123e = True
                        If eUDPc.Checked = True Then LoadATZServers("NTP", False)
                    ElseIf (s123e = True) And (eSVRc.Checked = False) Then
                        s123e = False
                        If s123u = True Then udp123S.Close()
                    End If
                Case 4 'UnixTime
                    If (s519e = False) And (eSVRc.Checked = True) Then
                        s519e = True
                        If eTCPc.Checked = True Then LoadATZServers("UnixTime", True)
                        If eUDPc.Checked = True Then LoadATZServers("UnixTime", False)
                    ElseIf (s519e = True) And (eSVRc.Checked = False) Then
                        s519e = False
                        If s519u = True Then udp519s.Close()
                        If tcp519T Is Nothing = False Then StopATZServers("UnixTime", True)
                    End If
                Case 5 'ATZServer
                    If (s3777e = False) And (eSVRc.Checked = True) Then
                        s3777e = True
                        If eTCPc.Checked = True Then LoadATZServers("ATZ", True)
                        If eUDPc.Checked = True Then LoadATZServers("ATZ", False)
                    ElseIf (s3777e = True) And (eSVRc.Checked = False) Then
                        s3777e = False
                        If s3777u = True Then udp3777s.Close()
                        If tcp3777T Is Nothing = False Then StopATZServers("ATZ", True)
                    End If
            End Select
            ' Turns cSVR back into a tree index, for example cSVR 3 gives isel 2 (NTP). The 0
            ' converts to False, so the checkboxes and port box are rewritten from the flags.
            ATZSelected(cSVR - 1, 0)
        Catch ex As Exception
            ' The flag flipped before the failing call stays as it is, and only the message is
            ' shown.
            MsgBox("Error Changing Settings: " & ex.Message)
        End Try
    End Sub
#End Region

#Region " Change Server Selection "
    ''' <summary>
    ''' The About/Registration node opens the about window and minimises this form instead of
    ''' selecting a service. Every other node passes its Index to ATZSelected, where 0 to 4 are
    ''' services and 5 and 8 are ignored.
    ''' </summary>
    Private Sub ATZ_TV_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles ATZ_TV.AfterSelect
        If ATZ_TV.SelectedNode.Text = "About/Registration" Then
            Me.WindowState = FormWindowState.Minimized
            If lABT Is Nothing = True Then
                lABT = New ATZ_Server_About()
                lABT.Show()
            Else
                ' If showing the kept instance throws, for example because that window was closed
                ' and disposed, a new instance replaces it.
                Try
                    lABT.Show()
                Catch ex As Exception
                    lABT = Nothing
                    lABT = New ATZ_Server_About()
                    lABT.Show()
                End Try
            End If
        Else
            ATZSelected(ATZ_TV.SelectedNode.Index)
        End If
    End Sub

    ''' <summary>
    ''' Loads the globals of one service into locals and redraws the frame title, last host and
    ''' status text. When isUpdate is False (a real selection), it also writes the service state
    ''' into the checkboxes and port box and stores gcSVR. The timer passes True so that it only
    ''' refreshes text and never overwrites what the user is editing.
    ''' </summary>
    Public Sub ATZSelected(ByVal isel As Int16, Optional ByVal isUpdate As Boolean = False)
        If loadOnce = False Then Exit Sub
        Dim DisState As String, nprt As Int16, eProc As Boolean
        Dim iUD As String, iTCP As Boolean, iUDP As Boolean
        Dim T1 As Int32, T2 As Int32, sLastHost As String, sLastTime As String
        Dim lbl As String
        Select Case isel
            ' -1 arrives when gcSVR is 0, because Activated passes gcSVR - 1, so an unset value
            ' falls back to DayTime.
            Case -1, 0 'DT'
                ' cSVR is set before any checkbox is assigned below. The CheckedChanged handlers
                ' those assignments raise must act on the newly chosen service.
                cSVR = 1
                nprt = prt13
                eProc = s13e
                T1 = Total13T : T2 = Total13U
                iTCP = s13t : iUDP = s13u
                sLastHost = l13IP : sLastTime = date13
                lbl = "Daytime Service Server"
            Case 1 ' T'
                cSVR = 2
                nprt = prt37
                eProc = s37e
                T1 = Total37T : T2 = Total37U
                iTCP = s37t : iUDP = s37u
                sLastHost = l37IP : sLastTime = date37
                lbl = "Time Service Server"
            Case 2 'NTP
                cSVR = 3
                nprt = prt123
                eProc = s123e
                T1 = 0 : T2 = Total123U
                iTCP = False : iUDP = s123u
                eTCPc.Enabled = False
                sLastHost = l123IP : sLastTime = date123
                lbl = "SNTP Service Server"
            Case 3 'UnixTime
                cSVR = 4
                nprt = prt519
                eProc = s519e
                T1 = Total519T : T2 = Total519U
                iTCP = s519t : iUDP = s519u
                sLastHost = l519IP : sLastTime = date519
                lbl = "UnixTime Service Server"
            Case 4 'ATZServer
                cSVR = 5
                nprt = prt3777
                eProc = s3777e
                T1 = Total3777T : T2 = Total3777U
                iTCP = s3777t : iUDP = s3777u
                sLastHost = l3777IP : sLastTime = date3777
                lbl = "ATZ Server Client Server"
            ' Indexes 5 and 8 leave every control and cSVR as they were.
            Case 5
                Exit Sub
            Case 8
                Exit Sub
        End Select
        ' Refreshes the totals only while the Logging tab is visible.
        Select Case svrTabs.SelectedTab.Text
            Case "Logging"
                UpdateSVRTotals()
        End Select
        ' When the service has had no request yet, the label shows "None." and the tooltip is
        ' cleared. Otherwise the tooltip holds the time of the last request.
        If ATZLastHost.Text = "" Or sLastHost = "" Then
            ATZLastHost.Text = "None."
            eTCPTool.SetToolTip(ATZLastHost, "")
        Else
            ' The label and tooltip are rewritten only on a change, so the one-second style timer
            ' refresh does not reset the tooltip while it is open.
            If ATZLastHost.Text <> sLastHost Then
                ATZLastHost.Text = sLastHost
                eTCPTool.SetToolTip(ATZLastHost, sLastTime)
            End If
        End If
        If SVR_Frame.Text <> lbl Then SVR_Frame.Text = lbl
        If isUpdate = False Then
            If eTCPc.Enabled = False And Not isel = 2 Then eTCPc.Enabled = True
            ' Each assignment that changes a value raises that box's handler. The handlers find
            ' the flags already equal and only call ATZSelected again. Because an unchanged
            ' Checked raises no event, this nesting stops after at most one round per box.
            eSVRc.Checked = eProc : eTCPc.Checked = iTCP : eUDPc.Checked = iUDP
            ' Assigning the port also raises prtTxt_TextChanged, which sets the "Hit Enter"
            ' tooltip.
            prtTxt.Text = nprt
            gcSVR = cSVR
        End If
        If eProc = True Then DisState = "Enabled" Else DisState = "Disabled"
        If iTCP = True Then iUD = "TCP: ON - " Else iUD = "TCP: OFF - "
        If iUDP = True Then iUD &= "UDP: ON" Else iUD &= "UDP: OFF"

        Dim fSTat As String
        ' Example: service enabled, TCP on, UDP off, 12 TCP and 3 UDP requests gives "This Server
        ' is: Enabled", "TCP: ON - UDP: OFF", "IN: 12/t - 3/u" on three lines. "/t" and "/u" are
        ' literal text.
        fSTat = "This Server is: " & DisState & vbCrLf & iUD & vbCrLf & "IN: " & T1 & "/t - " & T2 & "/u"
        ' Assigns only on a change so each timer tick does not repaint the label.
        If fSTat <> svrStatlbl.Text Then svrStatlbl.Text = fSTat
    End Sub
#End Region

#Region " Change Server Type "
    ''' <summary>
    ''' Starts or stops only the UDP listener of the current service, and only while the service is
    ''' enabled. When it is disabled, the box is not copied into the flags, and the eSVRc handler
    ''' reads the box itself when the service is turned on.
    ''' </summary>
    Private Sub eUDPc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eUDPc.CheckedChanged
        If eSVRc.Checked = True Then
            Select Case cSVR
                Case 1
                    If (eUDPc.Checked = True) And (s13u = False) Then
                        s13u = True
                        LoadATZServers("DayTime", False)
                    ElseIf (eUDPc.Checked = False) And (s13u = True) Then
                        s13u = False
                        udp13s.Close()
                    End If
                Case 2
                    If (eUDPc.Checked = True) And (s37u = False) Then
                        s37u = True
                        LoadATZServers("Time", False)
                    ElseIf (eUDPc.Checked = False) And (s37u = True) Then
                        s37u = False
                        udp37s.Close()
                    End If
                Case 3
                    If (eUDPc.Checked = True) And (s123u = False) Then
                        s123u = True
                        LoadATZServers("NTP", False)
                    ElseIf (eUDPc.Checked = False) And (s123u = True) Then
                        s123u = False
                        ' NTP is stopped through StopATZServers instead of closing udp123S
                        ' directly as in the other cases.
                        StopATZServers("NTP", False)
                    End If
                Case 4
                    If (eUDPc.Checked = True) And (s519u = False) Then
                        s519u = True
                        LoadATZServers("UnixTime", False)
                    ElseIf (eUDPc.Checked = False) And (s519u = True) Then
                        s519u = False
                        udp519s.Close()
                    End If
                Case 5
                    If (eUDPc.Checked = True) And (s3777u = False) Then
                        s3777u = True
                        LoadATZServers("ATZ", False)
                    ElseIf (eUDPc.Checked = False) And (s3777u = True) Then
                        s3777u = False
                        udp3777s.Close()
                    End If
            End Select
            ATZSelected(cSVR - 1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same scheme as the UDP handler but for TCP listeners. NTP (cSVR 3) has no case because its
    ''' TCP box is disabled.
    ''' </summary>
    Private Sub eTCPc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eTCPc.CheckedChanged
        If eSVRc.Checked = True Then
            Select Case cSVR
                Case 1
                    If (eTCPc.Checked = True) And (s13t = False) Then
                        s13t = True
                        LoadATZServers("DayTime", True)
                    ElseIf (eTCPc.Checked = False) And (s13t = True) Then
                        s13t = False
                        ' StopATZServers is called only when a TCP object exists, so turning off a
                        ' listener that never started does nothing.
                        If tcp13T Is Nothing = False Then StopATZServers("DayTime", True)
                    End If
                Case 2
                    If (eTCPc.Checked = True) And (s37t = False) Then
                        s37t = True
                        LoadATZServers("Time", True)
                    ElseIf (eTCPc.Checked = False) And (s37t = True) Then
                        s37t = False
                        If tcp37T Is Nothing = False Then StopATZServers("Time", True)
                    End If
                Case 4
                    If (eTCPc.Checked = True) And (s519t = False) Then
                        s519t = True
                        LoadATZServers("UnixTime", True)
                    ElseIf (eTCPc.Checked = False) And (s519t = True) Then
                        s519t = False
                        If tcp519T Is Nothing = False Then StopATZServers("UnixTime", True)
                    End If
                Case 5
                    If (eTCPc.Checked = True) And (s3777t = False) Then
                        s3777t = True
                        LoadATZServers("ATZ", True)
                    ElseIf (eTCPc.Checked = False) And (s3777t = True) Then
                        s3777t = False
                        If tcp3777T Is Nothing = False Then StopATZServers("ATZ", True)
                    End If
            End Select
            ATZSelected(cSVR - 1, 0)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Saves every setting under ATZ_Soft through bSetRegValue when the form closes. The checkbox
    ''' states are copied into the globals first because the saved strings are built from those
    ''' globals, not from the controls.
    ''' </summary>
    Private Sub ATZ_SVR_NET_Config_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        gcSVR = cSVR

        Dim sKey As String, vKey As String
        Dim sYesNo As String = "NO"
        If eLogc.Checked = True Then ATZLogs = True Else ATZLogs = False
        If elLogc.Checked = True Then LocLogs = True Else LocLogs = False
        If eMinc.Checked = True Then OpenMinned = True Else OpenMinned = False
        If eRunAtc.Checked = True Then RunatStart = True Else RunatStart = False
        ' Settings string: "YES:" or "NO:" for RandomSync, then SyncV, SecStr, the region code and
        ' NTPVer, joined by colons.
        If RandomSync = True Then sKey = "YES:" Else sKey = "NO:"
        sKey &= SyncV.ToString & ":" & SecStr & ":" & GlobalTZCode & ":" & NTPVer.ToString

        bSetRegValue(ATZ_Soft, "Settings", sKey)
        ' The SystemTimeSecure value is "1:" or "0:" followed by the tolerance, e.g. "1:5".
        ' Non-numeric text is saved as 5.
        If SSysTime = True Then sKey = "1:" Else sKey = "0:"
        ' IsNumeric accepts decimals, so "5.7" stores 6 in SSysTimeT after CInt while the text
        ' "5.7" is what is written.
        If IsNumeric(eSysVal.Text) Then
            SSysTimeT = CInt(Val(eSysVal.Text))
            sKey &= Trim(eSysVal.Text)
        Else
            sKey &= "5"
        End If
        bSetRegValue(ATZ_Soft, "SystemTimeSecure", sKey)
        ' sYesNo starts as "NO", so only the YES case needs setting.
        If OpenMinned = True Then sYesNo = "YES"
        bSetRegValue(ATZ_Soft, "OpenMinimized", sYesNo)
        ' Reset before reuse, otherwise a YES left from OpenMinimized would carry over to
        ' EnableLogging.
        sYesNo = "NO"
        If ATZLogs = True Then sYesNo = "YES"
        bSetRegValue(ATZ_Soft, "EnableLogging", sYesNo)
        ' RunatStart is what the user asked for, and RunStartup is whether the startup value is
        ' currently written. The value is written or deleted only when the two differ, so closing
        ' with no change touches neither.
        If RunatStart = True And RunStartup = False Then
            ' The value is named by ATZ_Root and points at GALRAVO.exe in AppPath.
            bSetRegValue(SURegistry, ATZ_Root, AppPath & "\GALRAVO.exe")
            RunStartup = True
        ElseIf RunStartup = True And RunatStart = False Then
            DeleteValue(SURegistry, ATZ_Root)
            RunStartup = False
        End If

        ' Start Auto-Save
        If s123e = True Then vKey = "YES:" Else vKey = "NO:"
        ' The NTP record keeps the same four-field layout as the others, with the TCP field always
        ' "NO". Example: enabled, UDP on, port 123 gives "YES:NO:YES:123".
        vKey &= "NO:" : If s123u = True Then vKey &= "YES:" Else vKey &= "NO:" ' TCP Not Used for NTP Protocol.
        vKey &= prt123.ToString : bSetRegValue(ATZ_Soft, "SNTP123", vKey)


        ' Each service record is enabled:TCP:UDP:port. For example, DayTime enabled with TCP only
        ' on port 13 is saved as "YES:YES:NO:13".
        If s13e = True Then vKey = "YES:" Else vKey = "NO:"
        If s13t = True Then vKey &= "YES:" Else vKey &= "NO:"
        If s13u = True Then vKey &= "YES:" Else vKey &= "NO:"
        vKey &= prt13.ToString : bSetRegValue(ATZ_Soft, "DTS13", vKey)

        If s37e = True Then vKey = "YES:" Else vKey = "NO:"
        If s37t = True Then vKey &= "YES:" Else vKey &= "NO:"
        If s37u = True Then vKey &= "YES:" Else vKey &= "NO:"
        vKey &= prt37.ToString : bSetRegValue(ATZ_Soft, "NTP37", vKey)

        If s519e = True Then vKey = "YES:" Else vKey = "NO:"
        If s519t = True Then vKey &= "YES:" Else vKey &= "NO:"
        If s519u = True Then vKey &= "YES:" Else vKey &= "NO:"
        vKey &= prt519.ToString : bSetRegValue(ATZ_Soft, "UNIX519", vKey)

        If s3777e = True Then vKey = "YES:" Else vKey = "NO:"
        If s3777t = True Then vKey &= "YES:" Else vKey &= "NO:"
        If s3777u = True Then vKey &= "YES:" Else vKey &= "NO:"
        vKey &= prt3777.ToString : bSetRegValue(ATZ_Soft, "ATZ3777", vKey)
    End Sub

#Region " Port Changes Handlers "
    ''' <summary>
    ''' A typed port is not applied here. Only Enter in prtTxt_KeyPress stores it and restarts the
    ''' listeners.
    ''' </summary>
    Private Sub prtTxt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles prtTxt.TextChanged
        eTCPTool.SetToolTip(prtTxt, " Hit Enter to Register a Port Change! ")
    End Sub

    Private Sub svrRegion_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles svrRegion.SelectedIndexChanged
        ' The first two characters of the chosen item are the region code, matching the codes
        ' tested in Load, and CalcRandR is run again with the new code.
        GlobalTZCode = Mid(svrRegion.Text, 1, 2)
        CalcRandR()
    End Sub


    Private Sub selTZButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles selTZButton.Click
        Try
            ' Opens the Windows Date and Time control panel without waiting for it to close.
            Shell("rundll32.exe shell32.dll,Control_RunDLL timedate.cpl", CType(5, AppWinStyle), False)
        Catch
            MsgBox(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Rereads the last requesting host of the current service when the mouse enters, so the label
    ''' is fresh even between timer ticks.
    ''' </summary>
    Private Sub ATZLastHost_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ATZLastHost.MouseEnter
        Dim sLastHost As String
        ' sLastHost stays Nothing for any other value. Nothing compares equal to "", so "None."
        ' is shown.
        Select Case cSVR
            Case 1 ' DT'
                sLastHost = l13IP
            Case 2 ' T'
                sLastHost = l37IP
            Case 3 'NTP
                sLastHost = l123IP
            Case 4 'UnixTime
                sLastHost = l519IP
            Case 5 'ATZServer
                sLastHost = l3777IP
        End Select
        If sLastHost <> "" Then
            ATZLastHost.Text = sLastHost
        Else
            ATZLastHost.Text = "None."
        End If
    End Sub

    Private Sub svrStatlbl_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles svrStatlbl.MouseEnter

    End Sub

    ''' <summary>
    ''' Enter stores the typed port for the current service. Val reads leading digits only, so "80x"
    ''' gives 80 and an empty box gives 0. If the service is enabled, its listeners are stopped and
    ''' then started again on the new port for each transport still ticked.
    ''' </summary>
    Private Sub prtTxt_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles prtTxt.KeyPress
        If e.KeyChar = Chr(13) Then
            Try
                Select Case cSVR
                    Case 1 ' DT'
                        prt13 = Val(prtTxt.Text)
                        If eSVRc.Checked = True Then
                            ' The enabled flag is set again because the restart below depends on
                            ' it being True.
                            s13e = True
                            If tcp13T Is Nothing = False Then StopATZServers("DayTime", True)
                            udp13s.Close()
                            ' Processes pending window messages between stopping and starting the
                            ' listeners.
                            Application.DoEvents()
                            If eTCPc.Checked = True Then LoadATZServers("DayTime", True)
                            If eUDPc.Checked = True Then LoadATZServers("DayTime", False)
                        End If
                    Case 2 ' T'
                        prt37 = Val(prtTxt.Text)
                        If eSVRc.Checked = True Then
                            s37e = True
                            If tcp37T Is Nothing = False Then StopATZServers("Time", True)
                            udp37s.Close()
                            Application.DoEvents()
                            If eTCPc.Checked = True Then LoadATZServers("Time", True)
                            If eUDPc.Checked = True Then LoadATZServers("Time", False)
                        End If
                    Case 3 'NTP
                        prt123 = Val(prtTxt.Text)
                        If eSVRc.Checked = True Then
                            s123e = True
                            ' NTP has no TCP listener, so only the UDP side is stopped through
                            ' StopATZServers.
                            StopATZServers("NTP", False)
                            Application.DoEvents()
                            If eUDPc.Checked = True Then LoadATZServers("NTP", False)
                        End If
                    Case 4 'UnixTime
                        prt519 = Val(prtTxt.Text)
                        If eSVRc.Checked = True Then
                            s519e = True
                            If tcp519T Is Nothing = False Then StopATZServers("UnixTime", True)
                            udp519s.Close()
                            Application.DoEvents()
                            If eTCPc.Checked = True Then LoadATZServers("UnixTime", True)
                            If eUDPc.Checked = True Then LoadATZServers("UnixTime", False)
                        End If
                    Case 5 'ATZServer
                        prt3777 = Val(prtTxt.Text)
                        If eSVRc.Checked = True Then
                            s3777e = True
                            If tcp3777T Is Nothing = False Then StopATZServers("ATZ", True)
                            udp3777s.Close()
                            Application.DoEvents()
                            If eTCPc.Checked = True Then LoadATZServers("ATZ", True)
                            If eUDPc.Checked = True Then LoadATZServers("ATZ", False)
                        End If
                End Select
            Catch
                ' Any exception during the restart ends here. The new port value has already been
                ' stored by then.
                MsgBox("Error changing port setting to: " & prtTxt.Text)
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Local logging can be changed only while logging is on. Turning logging off disables elLogc
    ''' but keeps its check state.
    ''' </summary>
    Private Sub eLogc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eLogc.CheckedChanged
        If eLogc.Checked = True Then ATZLogs = True : elLogc.Enabled = True Else ATZLogs = False : elLogc.Enabled = False
    End Sub

    ''' <summary>
    ''' Periodic refresh passes isUpdate True so only the display text changes. The checkboxes, port
    ''' box and gcSVR are left alone.
    ''' </summary>
    Private Sub LKU_Update_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LKU_Update.Tick
        ATZSelected(cSVR - 1, True)
        If GlobalLast <> "" Then LKCopyLBL.Text = "Last User: " & GlobalLast
    End Sub

    Private Sub helpClick_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles helpClick.LinkClicked
        LoadHelp()
    End Sub

    ''' <summary>
    ''' Activated runs every time the form gains focus, and loadOnce makes only the first run select
    ''' the saved service and start the refresh timer. That call happens after loadOnce is set,
    ''' because ATZSelected returns while it is False.
    ''' </summary>
    Private Sub ATZ_SVR_NET_Config_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If loadOnce = False Then
            loadOnce = True
            ATZSelected(gcSVR - 1)
            LKU_Update.Enabled = True
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' A tolerance that is not numeric is stored as 5, but the text box keeps what was typed.
    ''' </summary>
    Private Sub eSysTime_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eSysTime.CheckedChanged
        If IsNumeric(eSysVal.Text) Then
            SSysTimeT = CInt(Val(eSysVal.Text))
        Else
            SSysTimeT = 5
        End If
        SSysTime = eSysTime.Checked
    End Sub

    ''' <summary>
    ''' Lets only the digits 1 to 9 and Backspace (code 8) into the box. Enter applies the value,
    ''' and a value that is not numeric is replaced by 5 in both the global and the box.
    ''' </summary>
    Private Sub eSysVal_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles eSysVal.KeyPress
        Select Case e.KeyChar
            Case Chr(13)
                If IsNumeric(eSysVal.Text) Then
                    SSysTimeT = CInt(Val(eSysVal.Text))
                Else
                    SSysTimeT = 5 : eSysVal.Text = "5"
                End If
            Case "1"c To "9"c
                e.Handled = False
            Case Else
                If Asc(e.KeyChar) = 8 Then
                Else
                    e.Handled = True
                End If
        End Select
    End Sub
    ''' <summary>
    ''' NTP has no TCP counter, so Total123U is counted only in the UDP sum. The format gives
    ''' 1234567 as "1,234,567" and 0 as "0".
    ''' </summary>
    Public Sub UpdateSVRTotals()
        TotalTCP = Total13T + Total37T + Total519T + Total3777T
        TotalUDP = Total13U + Total37U + Total519U + Total3777U + Total123U
        svrTotals.Text = "Synchronizations: " & Format(TotalTCP + TotalUDP, "###,###,###,##0") & " - Last Request: " & GlobalLast & " - Totals DT: " & Total13T + Total13U & " - Time: " & _
            Total37T + Total37U & " - NTP: " & Total123U & " - Unix: " & Total519T + Total519U & " - ATZ: " & Total3777T + Total3777U

    End Sub

    ''' <summary>
    ''' Opening the Security tab rebuilds the list from ATZFWSpl entries 0 to ATZFIPNum and skips
    ''' empty entries.
    ''' </summary>
    Private Sub svrTabs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles svrTabs.Click
        Select Case svrTabs.SelectedTab.Text
            Case "Logging"
                UpdateSVRTotals()
            Case "Security"
                Dim i As Int16 : svrSecLST.Items.Clear()
                For i = 0 To ATZFIPNum
                    If ATZFWSpl(i) <> "" Then svrSecLST.Items.Add(ATZFWSpl(i))
                Next
        End Select
    End Sub

#Region " Firewall Code "
    ''' <summary>
    ''' Puts the last requesting host into the entry box so it can be added as a rule.
    ''' </summary>
    Private Sub LKCopyLBL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LKCopyLBL.Click
        ipBAtxt.Text = GlobalLast
    End Sub

    ''' <summary>
    ''' The confirmation names the rule type from the current mode. After Yes, the entry leaves the
    ''' list box and WriteNewIPRules rebuilds the stored rules without it.
    ''' </summary>
    Private Sub RemoveB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveB.Click
        If svrSecLST.SelectedItem Is Nothing Then Exit Sub
        Dim bT As String
        bT = "Allow" : If ATZSBlock = True Then bT = "Block"
        If MsgBox("Are you sure you wish to remove the firewall " & bT & " rule:" & vbCrLf & svrSecLST.SelectedItem & "?", vbYesNo, "Remove the Selected IP Rule?") = vbYes Then
            Dim sRule As String
            sRule = CStr(svrSecLST.SelectedItem)
            svrSecLST.Items.Remove(svrSecLST.SelectedItem)
            WriteNewIPRules(False, sRule)
        End If
    End Sub
    ''' <summary>
    ''' A value already in the list box is refused. The message calls the list Allow when optButton0
    ''' is checked, which is how Load shows ATZSBlock = False, and Block otherwise.
    ''' </summary>
    Private Sub addButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles addButton.Click
        If ipBAtxt.Text = "" Then Exit Sub
        Dim i As Int16, bEx As Boolean, bAl As Boolean
        For i = 0 To svrSecLST.Items.Count - 1
            If ipBAtxt.Text = svrSecLST.Items(i) Then bEx = True : Exit For
        Next
        If optButton0.Checked = True Then bAl = True
        If bEx = True Then
            If bAl = True Then
                MsgBox("The specified Value already exists in your Allow List." & vbCrLf & ipBAtxt.Text, MsgBoxStyle.Exclamation, "Unable to add allow, Already exists!")
            Else
                MsgBox("The specified Value already exists in your Block List." & vbCrLf & ipBAtxt.Text, MsgBoxStyle.Exclamation, "Unable to add block, Already exists!")
            End If
        Else
            svrSecLST.Items.Add(ipBAtxt.Text)
            WriteNewIPRules(True, ipBAtxt.Text)
        End If
    End Sub

    Public Sub WriteNewIPRules(ByVal addtoRule As Boolean, ByVal IPremAdd As String)
        ATZFWRules = ""
        Dim a As Int16
        Dim flname As String, reSt As String, i As Int16
        If addtoRule = True Then reSt = IPremAdd & ":"
        For i = 0 To ATZFIPNum
            If IPremAdd <> ATZFWSpl(i) Then
                If ATZFWSpl(i) <> "" Then
                    reSt &= ATZFWSpl(i) & ":"
                End If
            End If
        Next
        ' Drops the colon left after the last entry so Split does not produce an empty last
        ' element.
        If Microsoft.VisualBasic.Strings.Right(reSt, 1) = ":" Then reSt = Mid(reSt, 1, Len(reSt) - 1)
        Erase ATZFWSpl
        ATZFWSpl = Split(reSt, ":")
        ATZFWRules = reSt
        ATZFIPNum = UBound(ATZFWSpl)
        MsgBox(reSt & vbCrLf & ATZFIPNum)
        a = FreeFile()
        flname = AppPath & "\ATZSNIPrules.ATZ"
        ' Output mode replaces the whole file, and the full rule string is written as one line.
        FileOpen(a, flname, OpenMode.Output, OpenAccess.Write)
        PrintLine(a, ATZFWRules)
        FileClose(a)
        ' The entry box is cleared after both adding and removing.
        ipBAtxt.Text = ""
    End Sub

    Private Sub svrSecLST_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles svrSecLST.SelectedIndexChanged
        ' The tooltip repeats the selected rule so a long entry can be read in full.
        eTCPTool.SetToolTip(svrSecLST, " " & svrSecLST.SelectedItem)
    End Sub

    ''' <summary>
    ''' fromTO is the mode being left, and the other mode is offered. Only Yes flips ATZSBlock and
    ''' checks the option of the new mode. No leaves both unchanged.
    ''' </summary>
    Public Sub NotifyRuleChange(ByVal fromTO As String)
        Dim toRule As String : toRule = "Allow" : If fromTO = "Allow" Then toRule = "Block"
        If MsgBox("You are changing your IP Rules from " & fromTO & " to " & toRule & ".", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Confirm your IP Rules Change?") = MsgBoxResult.Yes Then
            ATZSBlock = Not ATZSBlock
            If fromTO = "Allow" Then optButton1.Checked = True Else optButton0.Checked = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' optButton0 is the Allow mode. Pressing it while unchecked means leaving Block, so
    ''' confirmation is asked before the mode changes.
    ''' </summary>
    Private Sub optButton0_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optButton0.MouseDown
        If optButton0.Checked = False Then NotifyRuleChange("Block")
    End Sub

    ''' <summary>
    ''' optButton1 is the Block mode. Pressing it while unchecked means leaving Allow.
    ''' </summary>
    Private Sub optButton1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optButton1.MouseDown
        If optButton1.Checked = False Then NotifyRuleChange("Allow")
    End Sub
End Class
