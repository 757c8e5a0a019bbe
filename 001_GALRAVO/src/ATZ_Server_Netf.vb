' Runs the window of a time server. A SyncNow timer counts each tick as one second and drives the
' work: it starts a resync on a background thread, watches the system clock for jumps, refreshes
' the local/UTC display and the traffic LEDs, and checks the trial period. State is shared through
' module-level fields, chiefly in ATZ_SVR_NET, and four frmEvs events hooked in Load report
' traffic, the chosen server and the sync source back to the form. Load must finish before
' wasLoading clears, and that flag decides whether stopping exits the application and whether
' closing saves settings. Closing stops each enabled listener and starts a hidden helper process.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Public Class ATZ_Server_Netf
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on its UI thread. Application.Run pumps
    ''' messages until the form closes or Application.Exit is called.
    ''' </summary>
    <STAThread()> Shared Sub Main()
        Application.Run(New ATZ_Server_Netf())
    End Sub

    ''' <summary>
    ''' Palette used by SetColor, which maps the colour name in ATZSNColor to a back and fore colour
    ''' for svrCurrent.
    ''' </summary>
    Dim rgbT As Color = Color.FromArgb(0, 192, 192)
    Dim rgbG As Color = Color.FromArgb(0, 192, 0)
    Dim rgbNG As Color = Color.FromArgb(0, 255, 0)
    Dim rgbR As Color = Color.Maroon
    Dim rgbW As Color = Color.White
    Dim rgbB As Color = Color.Black
    Dim rgbLO As Color = Color.FromArgb(255, 224, 192)
    Dim rgbLG As Color = Color.FromArgb(224, 224, 224)
    Dim rgbLP As Color = Color.FromArgb(192, 192, 255)
    ''' <summary>
    ''' MoveNow, presX and presY hold the drag state: MoveNow is True between MouseDown and MouseUp,
    ''' and presX/presY hold the grab point inside the form.
    ''' </summary>
    Dim MoveNow As Boolean = False
    Private WithEvents tmrPresMV As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Set by Load and UpdateSrc and cleared by the next tick, which turns the source LED off
    ''' again, so the LED stays lit for at most one tick.
    ''' </summary>
    Dim srcEnabled As Boolean
    ''' <summary>
    ''' DataIn and DataOut latch the LEDs: once one is set, UpdateDIn or UpdateDOu returns early
    ''' until the next tick redraws the LEDs as off and clears both.
    ''' </summary>
    Dim DataIn As Boolean
    Dim DataOut As Boolean
    Dim presX As Integer
    Dim presY As Integer
    ''' <summary>
    ''' Flipped by every CursorChanged event, so it records whether the title label's cursor
    ''' currently differs from its starting cursor.
    ''' </summary>
    Dim ChangeCursor As Boolean = False
    ''' <summary>
    ''' Seconds between the tick-driven clock followSyncD and the real UTC clock. Positive means the
    ''' system clock ran ahead.
    ''' </summary>
    Dim dDiff As Double
    ''' <summary>
    ''' atzsnLoad and atzsnClose bound the run time shown at shutdown as "Seconds Run".
    ''' </summary>
    Dim atzsnLoad As Date
    Dim atzsnClose As Date
    ''' <summary>
    ''' While True, MouseDown does not start a window drag.
    ''' </summary>
    Private tMenu As Boolean
    ''' <summary>
    ''' Makes StopATZServer act only on its first call.
    ''' </summary>
    Private Stopping As Boolean

    ''' <summary>
    ''' Stays True until Load has started the first sync. If Load stops early for another instance
    ''' or an expired trial, it remains True, and close then skips saving settings.
    ''' </summary>
    Private wasLoading As Boolean = True
    Dim Destination_g As Graphics
    ''' <summary>
    ''' Set by CloseATZSN_Now so later calls, from the power label or the menu, return at once.
    ''' </summary>
    Private isClosing As Boolean

    ''' <summary>
    ''' Copies a W by H pixel rectangle of Source's image, taken at (startX, StartY), onto
    ''' Destination at (X, Y). It draws straight onto the control's surface through CreateGraphics.
    ''' Every caller passes a 16 by 16 block from the origin to show the on or off LED.
    ''' </summary>
    Private Sub SetImage(ByVal Destination As PictureBox, ByVal X As Integer, ByVal Y As Integer, ByVal W As Integer, ByVal H As Integer, ByVal Source As PictureBox, ByRef startX As Integer, ByRef StartY As Integer)

        Try
            'Create the graphics object.
            Dim Img2Copy As New Bitmap(Source.Image)
            Destination_g = Destination.CreateGraphics()
            ' Update runs any pending paint of Destination first, so the control's own repaint
            ' does not cover the block drawn next.
            Destination.Update()
            Dim DestRect As New RectangleF(X, Y, W, H)
            Dim SrcRect As New RectangleF(startX, StartY, W, H)
            Destination_g.DrawImage(Img2Copy, DestRect, SrcRect, GraphicsUnit.Pixel)
            Destination_g.Dispose()
            Img2Copy.Dispose()
        Catch ex As Exception
            Dim dateAtzNow As Date = Date.UtcNow
            ' Three lines: the local weekday, month, day, year and 12-hour time; then the same UTC
            ' fields without a weekday; then a fixed label.
            Me.svrCurrent.Text = " " & UCase(Format(Now, "ddd")) & " " & UCase(Format(Now, "MMMM")) & " " & DateAndTime.Day(Now) & " " & Year(Now) & " " & Format(Now, "hh:mm:ss tt") & vbCrLf & " UTC " & UCase(Format(dateAtzNow, "MMMM")) & " " & DateAndTime.Day(dateAtzNow) & " " & Year(dateAtzNow) & " " & Format(dateAtzNow, "hh:mm:ss tt") & vbCrLf & " - Atomic Time Zone Server.NET 5300"
        End Try

    End Sub

    ''' <summary>
    ''' Runs once per tick, in this order: clock-jump check, resync countdown, login attempt, time
    ''' display, LED resets, trial check.
    ''' </summary>
    Private Sub SyncNow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SyncNow.Tick

        ' A SecsToWait of 0 would resync on every tick, so 0 is replaced by 30 seconds.
        If ATZ_SVR_NET.SecsToWait = 0 Then
            ATZ_SVR_NET.SecsToWait = 30
        End If
        ' Counts ticks since the last resync. The check below starts a new sync when the count
        ' reaches SecsToWait.
        ATZ_SVR_NET.SecsWaited += 1
        Dim dateATZNow As Date

        ' When clock watching is on, followSyncD advances one second per tick, so it tracks the
        ' time the system clock should show. ATZSync1D and ATZSync2D are stepped alongside it so
        ' they stay in step with the tick clock.
        If ATZ_SVR_NET.SSysTime Then
            ATZ_SVR_NET.followSyncD = DateAdd(DateInterval.Second, 1, ATZ_SVR_NET.followSyncD)
            ATZ_SVR_NET.ATZSync1D = DateAdd(DateInterval.Second, 1, ATZ_SVR_NET.ATZSync1D)
            ATZ_SVR_NET.ATZSync2D = DateAdd(DateInterval.Second, 1, ATZ_SVR_NET.ATZSync2D)
            ' DateDiff counts second boundaries. If the system clock is set back by 60 s, dDiff
            ' becomes about -60, which is below -SSysTimeT. If it is set forward by 60 s, dDiff
            ' becomes about 60.
            dDiff = DateDiff(DateInterval.Second, ATZ_SVR_NET.followSyncD, Date.UtcNow)
            ' With SSysTimeT = 5, tmpT = -5 and the clock may run up to 5 seconds behind the tick
            ' count before this fires.
            Dim tmpT As Integer = -ATZ_SVR_NET.SSysTimeT
            ' A jump either way fires once; a forced sync already pending holds it back.
            If (dDiff > ATZ_SVR_NET.SSysTimeT Or dDiff < tmpT) And ATZ_SVR_NET.forcedSync = False Then
                ' The difference is taken again from the clock rather than reused from dDiff.
                Me.svrCurrent.Text = "!! - Unexpected time change: " & CStr(DateDiff(DateInterval.Second, ATZ_SVR_NET.followSyncD, Date.UtcNow)) & " secs.  System TimeSecure(TM) in effect."
                ' The server counts as not synced until the next sync. forcedSync also stops the
                ' normal time display in this method and in UpdateSrc, so this warning stays on
                ' screen.
                ATZ_SVR_NET.ATZSNSVRUp = False
                ATZ_SVR_NET.forcedSync = True
                ' Pushing the count to SecsToWait makes the check just below start a resync on
                ' this same tick.
                ATZ_SVR_NET.SecsWaited = ATZ_SVR_NET.SecsToWait
            End If
        End If

        ' Uses >= so a count already past SecsToWait, for instance after SecsToWait is lowered,
        ' still triggers. With SecsToWait 30, the 30th tick resets the count to 0 and syncs.
        If ATZ_SVR_NET.SecsWaited >= ATZ_SVR_NET.SecsToWait Then
            ATZ_SVR_NET.SecsWaited = 0
            Me.SyncATZNow()
        End If

        ' A login is tried only once the server is synced and while no login is running and none
        ' has been validated. PRITEVIKLogin is set before the thread starts, so later ticks do not
        ' launch a second attempt.
        If ATZ_SVR_NET.ATZSNSVRUp = True And PRITEVIK_Connect.PRITEVIKLogin = False And PRITEVIK_Connect.PRITEVIKValid = False Then

            ' The count runs from 0 to 4 before each attempt, so at most five attempts are made.
            If ATZ_SVR_NET.PRITEVIKSyncC <= 4 Then

                ' The first attempt happens at once. Later attempts happen only on ticks where
                ' SecsWaited was just reset to 0, which is once per resync cycle.
                If ATZ_SVR_NET.PRITEVIKSyncC = 0 Or ATZ_SVR_NET.SecsWaited = 0 Then
                    ATZ_SVR_NET.PRITEVIKSyncC += 1
                    PRITEVIK_Connect.PRITEVIKLogin = True
                    ATZ_SVR_NET.PRITEVIKThread()
                End If

            End If

        End If

        dateATZNow = Date.UtcNow
        ' Skipped while forcedSync is set, so the clock-change warning is not overwritten.
        If ATZ_SVR_NET.forcedSync = False Then Me.svrCurrent.Text = " " & UCase(Format(Now, "ddd")) & " " & UCase(Format(Now, "MMMM")) & " " & DateAndTime.Day(Now) & " " & Year(Now) & " " & Format(Now, "hh:mm:ss tt") & vbCrLf & " UTC " & UCase(Format(dateATZNow, "MMMM")) & " " & DateAndTime.Day(dateATZNow) & " " & Year(dateATZNow) & " " & Format(dateATZNow, "hh:mm:ss tt") & vbCrLf & " - Atomic Time Zone Server.NET 5300"

        ' Turns off the source LED that UpdateSrc lit and refreshes its tooltip with the last sync
        ' message.
        If srcEnabled = True Then
            LEDs.Image = IML.Images(2)
            srcEnabled = False
            SVRTool.SetToolTip(Me.LEDs, ATZ_SVR_NET.LastSyncM)
        End If

        ' Compares first, so the tray text is written only when the sync message changes.
        If Me.svrTray.Text <> " ATZ Server.NET " & ATZ_SVR_NET.LastSyncM Then Me.svrTray.Text = " ATZ Server.NET " & ATZ_SVR_NET.LastSyncM

        ' Draws all four traffic LEDs as off once either latch is set, then clears both latches so
        ' the next traffic event can light them again.
        If DataIn = True Or DataOut = True Then
            SetImage(Me.LEDtx, 0, 0, 16, 16, Me.LEDoff, 0, 0)
            SetImage(Me.LEDrx, 0, 0, 16, 16, Me.LEDoff, 0, 0)
            SetImage(Me.LEDu, 0, 0, 16, 16, Me.LEDoff, 0, 0)
            SetImage(Me.LEDt, 0, 0, 16, 16, Me.LEDoff, 0, 0)
            Application.DoEvents()
            DataIn = False
            DataOut = False
        End If

        ' Runs only while DEMODays is not 5555 and Reg_CodeK is empty. DEMODays is counted in day
        ' boundaries since DEMOStart, so it reaches 15 on the fifteenth calendar day after the
        ' start.
        If PRITEVIK_Register.DEMODays <> 5555 And PRITEVIK_Register.Reg_CodeK = "" Then
            PRITEVIK_Register.DEMODays = DateDiff(DateInterval.Day, PRITEVIK_Register.DEMOStart, Now)
            If PRITEVIK_Register.DEMODays >= 15 Then
                ' The timer is stopped before the modal message in StopATZServer. Otherwise its
                ' ticks would keep firing during the message loop and run this branch again.
                Me.SyncNow.Enabled = False
                ATZ_SVR_NET.AboutLoad = True
                StopATZServer()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Two exits. With AboutLoad False, another instance was found: it shows a notice and, during
    ''' Load, exits the application. With AboutLoad True, the trial has expired: it shows the expiry
    ''' notice and the About form, and stops the listeners only if Load had finished. The
    ''' application is not exited in the trial case.
    ''' </summary>
    Public Sub StopATZServer()
        If Stopping = False Then
            Stopping = True
            If ATZ_SVR_NET.AboutLoad = False Then MsgBox("Another Instance of ATZ Server.NET is already running." & vbCrLf & "ATZ Server.NET may only run a single instance at a time.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "ATZ Server.NET (GUI Edition)")
            If ATZ_SVR_NET.AboutLoad = True Then
                MsgBox("Your trial period has expired for ATZ Server.NET!" & vbCrLf & "Trial Period from: " & DEMOStart & " -> " & DEMOFin & vbCrLf & vbCrLf & "To continue to use ATZ Server.NET, you must register and license your copy!", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "ATZ Server.NET (GUI Edition)")
                ' Creates the About form only if the shared reference is empty, so an open one is
                ' not duplicated.
                If ATZ_SVR_NET.lABT Is Nothing Then
                    ATZ_SVR_NET.lABT = New ATZ_Server_About()
                    ATZ_SVR_NET.lABT.Show()
                End If
                ' When called from Load, wasLoading is still True and no sync or listener has
                ' started yet. When called from the tick, the listeners are stopped.
                If Not wasLoading Then
                    StopAllATZServers()
                End If
            End If
            If wasLoading = True And ATZ_SVR_NET.AboutLoad = False Then
                Application.Exit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' followSyncD is seeded first so clock watching measures from this moment. AboutLoad is tested
    ''' after GetEnvironment and AppFileRW, so any value those calls leave in it is seen here.
    ''' </summary>
    Private Sub ATZ_Server_Netf_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ATZ_SVR_NET.followSyncD = Date.UtcNow
        Call PRITEVIK_Connect.GetEnvironment()
        Call PRITEVIK_Register.AppFileRW()
        If Me.RunningInstance() Or ATZ_SVR_NET.AboutLoad = True Then
            StopATZServer()
        Else
            ' Settings are read before SetColor and the positioning, which use ATZSNColor, ATZsx
            ' and ATZsy.
            ATZ_SVR_NET.ReadATZFile()
            SetColor()
            Me.Left = ATZsx
            Me.Top = ATZsy
            Me.InitSVRCombo()
            ' Loads an icon embedded in the assembly under the namespace of this form's type.
            Dim ICO As New Icon(GetType(ATZ_Server_Netf), "ATZ_Atomic.ico")
            Me.svrTray.Icon = ICO
            SVRTool.SetToolTip(Me.minlbl, " Minmize ATZ Server.NET ")
            SVRTool.SetToolTip(Me.PWRlbl, " ShutDown ATZ Server.NET ")
            SVRTool.SetToolTip(Me.optHover, " Click here to toggle options. ")
            SVRTool.SetToolTip(Me.SyncN, " Hit enter to register Change. ")
            Me.RandomCheck.Checked = ATZ_SVR_NET.RandomSync
            Me.SyncN.Text = ATZ_SVR_NET.SyncV.ToString
            Me.SyncIntC.Text = ATZ_SVR_NET.SecStr
            ' Throughout this file, image-list index 3 is the lit LED and index 2 the dark one.
            Me.LEDon.Image = IML.Images(3)
            Me.LEDoff.Image = IML.Images(2)
            Me.LEDrx.Image = IML.Images(2)
            Me.LEDtx.Image = IML.Images(2)
            Me.LEDs.Image = IML.Images(2)
            Me.LEDt.Image = IML.Images(2)
            Me.LEDu.Image = IML.Images(2)
            ' These handlers update controls directly when frmEvs raises traffic, random-server
            ' and sync-source events.
            AddHandler ATZ_SVR_NET.frmEvs.NewRandom, AddressOf UpdateRan
            AddHandler ATZ_SVR_NET.frmEvs.NewDataIn, AddressOf UpdateDIn
            AddHandler ATZ_SVR_NET.frmEvs.NewDataOu, AddressOf UpdateDOu
            AddHandler ATZ_SVR_NET.frmEvs.NewSource, AddressOf UpdateSrc
            ' Lets the first tick reset the source LED and set its tooltip.
            srcEnabled = True
            ' The first sync starts before wasLoading clears. The timer is enabled only after
            ' that, so no tick runs against half-loaded state.
            SyncATZNow()
            wasLoading = False
            Me.SyncNow.Enabled = True
            atzsnLoad = Date.UtcNow
        End If
    End Sub

    ''' <summary>
    ''' Text is black unless set otherwise, and Red uses white text. Any unknown name is reset to
    ''' "Black" with bright green text on black, so svrCurrent_Click always finds a known name.
    ''' </summary>
    Public Sub SetColor()
        svrCurrent.ForeColor = rgbB
        Select Case ATZSNColor
            Case "Blue"
                svrCurrent.BackColor = rgbT
                svrCurrent.ForeColor = rgbB
            Case "Green"
                svrCurrent.BackColor = rgbG
            Case "Red"
                svrCurrent.BackColor = rgbR
                svrCurrent.ForeColor = rgbW
            Case "Light Orange"
                svrCurrent.BackColor = rgbLO
            Case "Light Gray"
                svrCurrent.BackColor = rgbLG
            Case "Light Purple"
                svrCurrent.BackColor = rgbLP
            Case Else
                ATZSNColor = "Black"
                svrCurrent.BackColor = rgbB
                svrCurrent.ForeColor = rgbNG
        End Select
    End Sub

    ''' <summary>
    ''' Adds names from ATZ_Svrs index 0 through TotalTimeS inclusive, in array order, so a combo
    ''' index equals an array index. The entry whose Host equals ATZDSyncH is selected and its flag
    ''' shown; if several match, the last wins, and if none match, the text stays empty.
    ''' </summary>
    Public Sub InitSVRCombo()
        For iNDX As Short = 0 To TotalTimeS
            Me.ServersCMB.Items.Add(ATZ_Svrs(iNDX).Name)
            If ATZ_Svrs(iNDX).Host = ATZDSyncH Then
                Me.ServersCMB.Text = ATZ_Svrs(iNDX).Name
                ' Flag values start at 1 and the image list at 0, hence the -1. For example, Flag
                ' 4 shows image 3.
                Me.FlagPic.Image = Me.IML.Images(ATZ_Svrs(iNDX).Flag - 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Relies on the items being in ATZ_Svrs order. It changes TSRemoteHost only, not ATZDSyncH.
    ''' </summary>
    Private Sub ServersCMB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ServersCMB.SelectedIndexChanged
        Me.FlagPic.Image = Me.IML.Images(ATZ_Svrs(Me.ServersCMB.SelectedIndex).Flag - 1)
        TSRemoteHost = ATZ_Svrs(Me.ServersCMB.SelectedIndex).Host
    End Sub

    Private Sub RandomCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RandomCheck.CheckedChanged
        RandomSync = Me.RandomCheck.Checked
    End Sub

    ''' <summary>
    ''' The number in SyncN is applied only if it is numeric; otherwise the old SyncV stays.
    ''' CalcIntC is then called with both values updated.
    ''' </summary>
    Private Sub SyncIntC_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SyncIntC.SelectedIndexChanged
        If IsNumeric(Me.SyncN.Text) Then SyncV = CInt(Val(Me.SyncN.Text))
        SecStr = Me.SyncIntC.Text
        CalcIntC()
    End Sub

    Private Sub OptHover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optHover.Click
        ' Toggles between the compact height of 120 and the options height of 248; any other
        ' height becomes 120. OnScreen then keeps the taller form inside the working area.
        If Me.Height = 120 Then
            Me.Height = 248
        Else
            Me.Height = 120
        End If
        OnScreen()
    End Sub

    Private Sub PWRlbl_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PWRlbl.DoubleClick
        CloseATZSN_Now()
    End Sub

    ''' <summary>
    ''' Runs once. It saves the colour always, but saves the other settings only after a full load.
    ''' It then stops listeners and hands off to a helper process.
    ''' </summary>
    Public Sub CloseATZSN_Now()
        If isClosing = True Then Exit Sub
        ' The timer stops first so no tick overwrites the shutdown text or starts another sync.
        Me.SyncNow.Enabled = False
        TotalTCP = Total13T + Total37T + Total519T + Total3777T
        ' UDP adds the Total123U counter, which has no TCP counterpart.
        TotalUDP = Total13U + Total37U + Total519U + Total3777U + Total123U
        atzsnClose = Date.UtcNow
        Dim dSecs As Long = DateDiff(DateInterval.Second, Me.atzsnLoad, Me.atzsnClose)
        ' The format groups thousands and still prints 0 for zero. For example, 1234567 becomes
        ' "1,234,567".
        Me.svrCurrent.Text = " Shutting down..." & vbCrLf & " Total Requests Served: " & Format(TotalTCP + TotalUDP, "###,###,###,##0") & vbCrLf & " Seconds Run: " & Format(dSecs, "###,###,###,##0")
        isClosing = True
        bSetRegValue(ATZ_Soft, "ATZSNColor", ATZSNColor)
        Dim sSettings As String
        ' Builds a colon-separated record. For example, RandomSync True and SyncV 10 give
        ' "YES:10:", followed by SecStr, GlobalTZCode and NTPVer.
        If RandomSync = True Then
            sSettings = "YES:"
        Else
            sSettings = "NO:"
        End If
        sSettings = sSettings & SyncV.ToString & ":" & SecStr & ":" & GlobalTZCode & ":" & NTPVer.ToString
        ' After an aborted start the stored settings are left untouched, rather than overwritten
        ' with values that were never loaded.
        If wasLoading = False Then
            bSetRegValue(ATZ_Soft, "Settings", sSettings)
            bSetRegValue(ATZ_Soft, "ATZDSyncH", ATZDSyncH)
            bSetRegValue(ATZ_Soft, "ATZGUIXY", Me.Left.ToString & "," & Me.Top.ToString)
        End If
        StopAllATZServers()
        ' DoEvents lets the shutdown text paint before the process launch.
        Application.DoEvents()
        ' Application.Exit is called here only when the launch throws. A successful launch leaves
        ' the application running from this method's side.
        Try
            Dim myp As New System.Diagnostics.Process
            myp.StartInfo.FileName = "pritevik_process.exe"
            myp.StartInfo.WorkingDirectory = AppPath
            myp.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myp.StartInfo.Arguments = "/k galravo"
            myp.Start()
        Catch ex As Exception
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Hides the window and shows the tray icon instead; svrTray_MouseDown reverses this.
    ''' </summary>
    Private Sub MINlbl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles minlbl.Click
        Me.Hide()
        Me.svrTray.Visible = True
    End Sub

    ''' <summary>
    ''' Snaps to an edge of the working area of its screen when within 10 px of it; e.g. Top = 7
    ''' becomes 0 on a working area that starts at the top of the screen.
    ''' </summary>
    Public Sub OnScreen()
        Dim WorkArea As Rectangle = Screen.GetWorkingArea(Me)
        With Me
            If .Top < WorkArea.Top + 10 Then
                .Top = WorkArea.Top
            End If
            If .Left < WorkArea.Left + 10 Then
                .Left = WorkArea.Left
            End If
            If .Top > (WorkArea.Bottom - .Height - 10) Then
                .Top = WorkArea.Bottom - .Height
            End If
            If .Left > (WorkArea.Right - .Width - 10) Then
                .Left = WorkArea.Right - .Width
            End If
        End With
    End Sub

    ''' <summary>
    ''' Starts a drag unless the form is minimized, the right button is used, or tMenu is set. The
    ''' click point inside the form becomes the offset that tmrPresMV keeps under the cursor.
    ''' </summary>
    Private Sub ATZ_Server_Netf_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
        If e.Button = MouseButtons.Right Then Exit Sub
        If Me.tMenu = True Then Exit Sub
        presX = e.X
        presY = e.Y
        MoveNow = True
        tmrPresMV.Enabled = True
    End Sub

    ''' <summary>
    ''' Ends the drag and snaps the form to any nearby screen edge.
    ''' </summary>
    Private Sub ATZ_Server_Netf_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        MoveNow = False
        tmrPresMV.Enabled = MoveNow
        OnScreen()
    End Sub

    ''' <summary>
    ''' Places the form so the grabbed point stays under the cursor. For example, a grab at (40, 10)
    ''' with the cursor at (500, 300) moves the form to (460, 290). The timer turns itself off once
    ''' MoveNow is False.
    ''' </summary>
    Private Sub tmrPresMV_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPresMV.Tick
        If MoveNow = True Then
            Me.SetDesktopLocation(System.Windows.Forms.Cursor.Position.X - presX, System.Windows.Forms.Cursor.Position.Y - presY)
        Else
            tmrPresMV.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the name and flag of the server picked at random. Errors such as a bad index are
    ''' caught and ignored.
    ''' </summary>
    Sub UpdateRan(ByVal ShowStr As String, ByVal FlagNDX As Short)
        Try
            Me.ServersCMB.Text = ShowStr
            Me.FlagPic.Image = Me.IML.Images(ATZ_Svrs(FlagNDX).Flag - 1)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lights the TCP or UDP LED and the receive LED, and records the time shown in their tooltips.
    ''' DataIn is set only after the drawing succeeds, so a failed draw lets the next call try
    ''' again.
    ''' </summary>
    Sub UpdateDIn(ByVal tcpB As Boolean)
        If DataIn = True Then Exit Sub
        Try
            If tcpB Then
                SetImage(Me.LEDt, 0, 0, 16, 16, Me.LEDon, 0, 0)
                ATZ_SVR_NET.lastTCP = Now()
            Else
                SetImage(Me.LEDu, 0, 0, 16, 16, Me.LEDon, 0, 0)
                ATZ_SVR_NET.lastUDP = Now()
            End If
            Me.SetImage(Me.LEDrx, 0, 0, 16, 16, Me.LEDon, 0, 0)
            DataIn = True
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same as UpdateDIn but for the transmit LED. The TCP and UDP LEDs are shared, so traffic in
    ''' either direction lights them.
    ''' </summary>
    Sub UpdateDOu(ByVal tcpB As Boolean)
        If DataOut = True Then Exit Sub
        Try
            If tcpB Then
                SetImage(Me.LEDt, 0, 0, 16, 16, Me.LEDon, 0, 0)
                ATZ_SVR_NET.lastTCP = Now()
            Else
                SetImage(Me.LEDu, 0, 0, 16, 16, Me.LEDon, 0, 0)
                ATZ_SVR_NET.lastUDP = Now()
            End If
            Me.SetImage(Me.LEDtx, 0, 0, 16, 16, Me.LEDon, 0, 0)
            DataOut = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lights the source LED by setting Image, which lasts until the next tick clears srcEnabled.
    ''' The third line of the display shows TSRemoteHost.
    ''' </summary>
    Sub UpdateSrc(ByVal host As String)
        Try
            Dim dateATZNow As Date = Date.UtcNow
            Me.srcEnabled = True
            LEDs.Image = IML.Images(3)
            If ATZ_SVR_NET.forcedSync = False Then Me.svrCurrent.Text = " " & UCase(Format(Now, "ddd")) & " " & UCase(Format(Now, "MMMM")) & " " & DateAndTime.Day(Now) & " " & Year(Now) & " " & Format(Now, "hh:mm:ss tt") & vbCrLf & " UTC " & UCase(Format(dateATZNow, "MMMM")) & " " & DateAndTime.Day(dateATZNow) & " " & Year(dateATZNow) & " " & Format(dateATZNow, "hh:mm:ss tt") & vbCrLf & " -Sync: " & TSRemoteHost
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LEDs_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LEDs.DoubleClick
        Me.SyncATZNow()
    End Sub

    ''' <summary>
    ''' Each call starts a new thread at highest priority and stores it in the shared
    ''' ATZ_SyncThread, replacing the previous reference. Any failure to start is ignored.
    ''' </summary>
    Public Sub SyncATZNow()
        Try
            ATZ_SVR_NET.ATZ_SyncThread = New Thread(AddressOf SyncATZSVR)
            ATZ_SVR_NET.ATZ_SyncThread.Name = "ATZ_SyncThread"
            ATZ_SVR_NET.ATZ_SyncThread.Priority = ThreadPriority.Highest
            ATZ_SVR_NET.ATZ_SyncThread.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Cycles through the seven named colours and wraps from Light Purple back to Black. An unknown
    ''' name matches no case, and SetColor then turns it into Black.
    ''' </summary>
    Private Sub svrCurrent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles svrCurrent.Click
        Select Case ATZSNColor
            Case "Black"
                ATZSNColor = "Blue"

            Case "Blue"
                ATZSNColor = "Green"

            Case "Green"
                ATZSNColor = "Red"

            Case "Red"
                ATZSNColor = "Light Orange"

            Case "Light Orange"
                ATZSNColor = "Light Gray"

            Case "Light Gray"
                ATZSNColor = "Light Purple"

            Case "Light Purple"
                ATZSNColor = "Black"
        End Select
        SetColor()
    End Sub

    ''' <summary>
    ''' Config form reused across clicks. If Show throws, for example on a form that was already
    ''' closed and disposed, a new one is created.
    ''' </summary>
    Private lCFG As Form

    ''' <summary>
    ''' The click action depends on the cursor's offset from the form's left edge. Above 250 px
    ''' opens the config form, below 135 px opens About, and anywhere between does nothing. For
    ''' example, a form at x 100 clicked at x 400 gives 300, which opens config.
    ''' </summary>
    Private Sub ATZSVRT1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ATZSVRT1.Click
        Dim formX As Integer = Me.DesktopLocation.X
        Dim cursorX As Integer = Cursor.Position.X
        If cursorX - formX > 250 Then
            If lCFG Is Nothing Then
                lCFG = New ATZ_SVR_NET_Config
                lCFG.Show()
            Else
                Try
                    lCFG.Show()
                    lCFG.Select()
                Catch ex As Exception
                    lCFG = Nothing
                    lCFG = New ATZ_SVR_NET_Config
                    lCFG.Show()
                End Try
            End If
        ElseIf cursorX - formX < 135 Then

            If ATZ_SVR_NET.lABT Is Nothing Then
                ATZ_SVR_NET.lABT = New ATZ_Server_About()
                ATZ_SVR_NET.lABT.Show()
            Else
                Try
                    ATZ_SVR_NET.lABT.Show()
                Catch ex As Exception
                    ATZ_SVR_NET.lABT = Nothing
                    ATZ_SVR_NET.lABT = New ATZ_Server_About()
                    ATZ_SVR_NET.lABT.Show()
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Uses the same zones as the click handler: a hand cursor over the two active zones, and the
    ''' default cursor back in the middle. ChangeCursor stops the cursor being set again when it is
    ''' already changed.
    ''' </summary>
    Private Sub ATZSVRT1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ATZSVRT1.MouseMove
        Dim formX As Integer = Me.DesktopLocation.X
        Dim cursorX As Integer = Cursor.Position.X
        If cursorX - formX > 250 Or cursorX - formX < 135 Then
            If ChangeCursor = False Then Me.ATZSVRT1.Cursor = Cursors.Hand
        ElseIf ChangeCursor = True Then
            Me.ATZSVRT1.Cursor = Cursors.Default
        End If

    End Sub

    Private Sub ATZSVRT1_CursorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ATZSVRT1.CursorChanged
        ChangeCursor = Not ChangeCursor
    End Sub

    ''' <summary>
    ''' Sizes an owner-drawn menu item: "-" is a thin separator, any other item its text beside a
    ''' 16 px icon column.
    ''' </summary>
    Private Sub MeasureItems(ByVal e As System.Windows.Forms.MeasureItemEventArgs, ByVal mItem As MenuItem)
        If mItem.Text = "-" Then
            e.ItemHeight = 5
        Else
            Dim txtSize As SizeF = e.Graphics.MeasureString(mItem.Text, SystemInformation.MenuFont)
            e.ItemHeight = Math.Max(20, CInt(txtSize.Height) + 4)
            e.ItemWidth = CInt(txtSize.Width) + 28
        End If
    End Sub

    ''' <summary>
    ''' Draws an owner-drawn menu item: the separator line for "-", else the icon when one is passed
    ''' and the text, on the highlight colour while the item is selected.
    ''' </summary>
    Private Sub DrawItems(ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal mItem As MenuItem, ByVal ICO As Icon)
        Dim mBack As Brush = SystemBrushes.Menu
        Dim mText As Brush = SystemBrushes.MenuText
        If mItem.Text <> "-" And (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
            mBack = SystemBrushes.Highlight
            mText = SystemBrushes.HighlightText
        End If
        e.Graphics.FillRectangle(mBack, e.Bounds)
        If mItem.Text = "-" Then
            Dim midY As Integer = e.Bounds.Top + e.Bounds.Height \ 2
            e.Graphics.DrawLine(SystemPens.ControlDark, e.Bounds.Left + 2, midY, e.Bounds.Right - 2, midY)
            Exit Sub
        End If
        If Not ICO Is Nothing Then e.Graphics.DrawIcon(ICO, New Rectangle(e.Bounds.Left + 2, e.Bounds.Top + (e.Bounds.Height - 16) \ 2, 16, 16))
        Dim mFont As Font = SystemInformation.MenuFont
        e.Graphics.DrawString(mItem.Text, mFont, mText, e.Bounds.Left + 24, e.Bounds.Top + (e.Bounds.Height - mFont.Height) / 2)
    End Sub

    Private Sub MenuItem1_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles MenuItem1.MeasureItem
        MeasureItems(e, MenuItem1)
    End Sub

    Private Sub MenuItem1_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MenuItem1.DrawItem
        ' The icon is loaded and disposed on every draw.
        Dim ICO As New Icon(GetType(ATZ_Server_Netf), "ATZ_Atomic16.ico")
        DrawItems(e, MenuItem1, ICO)
        ICO.Dispose()
    End Sub

    Private Sub MenuItem2_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles MenuItem2.MeasureItem
        MeasureItems(e, MenuItem2)
    End Sub

    Private Sub MenuItem2_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MenuItem2.DrawItem
        DrawItems(e, MenuItem2, Nothing)
    End Sub

    Private Sub MenuItem3_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles MenuItem3.MeasureItem
        MeasureItems(e, MenuItem3)
    End Sub

    Private Sub MenuItem3_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MenuItem3.DrawItem
        DrawItems(e, MenuItem3, Nothing)
    End Sub

    Private Sub MenuItem4_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles MenuItem4.MeasureItem
        MeasureItems(e, MenuItem4)
    End Sub

    Private Sub MenuItem4_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MenuItem4.DrawItem
        Dim ICO As New Icon(GetType(ATZ_Server_Netf), "time.ico")
        DrawItems(e, MenuItem4, ICO)
        ICO.Dispose()
    End Sub

    Private Sub MenuItem5_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles MenuItem5.MeasureItem
        MeasureItems(e, MenuItem5)
    End Sub

    Private Sub MenuItem5_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MenuItem5.DrawItem
        DrawItems(e, MenuItem5, Nothing)
    End Sub

    Private Sub MenuItem6_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles MenuItem6.MeasureItem
        MeasureItems(e, MenuItem6)
    End Sub

    Private Sub MenuItem6_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MenuItem6.DrawItem
        DrawItems(e, MenuItem6, Nothing)
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        LoadHelp()
    End Sub

    ''' <summary>
    ''' Any mouse button on the tray icon restores the window and hides the icon.
    ''' </summary>
    Private Sub svrTray_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles svrTray.MouseDown
        Me.Show()
        Me.svrTray.Visible = False
    End Sub

    ''' <summary>
    ''' Each StopATZServers call is made only when both of its two flags are True. Calls guarded by
    ''' a t flag pass True and calls guarded by a u flag pass False. NTP has only the False call.
    ''' </summary>
    Public Sub StopAllATZServers()
        If s13e = True And s13t = True Then
            StopATZServers("DayTime", True)
        End If
        If s13e = True And s13u = True Then
            StopATZServers("DayTime", False)
        End If
        If s37e = True And s37t = True Then
            StopATZServers("Time", True)
        End If
        If s37e = True And s37u = True Then
            StopATZServers("Time", False)
        End If
        If s123e = True And s123u = True Then
            StopATZServers("NTP", False)
        End If
        If s519e = True And s519t = True Then
            StopATZServers("UnixTime", True)
        End If
        If s519e = True And s519u = True Then
            StopATZServers("UnixTime", False)
        End If
        If s3777e = True And s3777t = True Then
            StopATZServers("ATZ", True)
        End If
        If s3777e = True And s3777u = True Then
            StopATZServers("ATZ", False)
        End If
    End Sub

    Private Sub LEDs_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles LEDs.MouseEnter
        SVRTool.SetToolTip(Me.LEDs, LastSyncM)
    End Sub

    ''' <summary>
    ''' Totals are recomputed on hover, so the tooltip shows the counts at that moment.
    ''' </summary>
    Private Sub LEDt_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles LEDt.MouseEnter
        Try
            TotalTCP = Total13T + Total37T + Total519T + Total3777T
            SVRTool.SetToolTip(Me.LEDt, " TCP: " & TotalTCP & "  - " & lastTCP)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LEDu_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles LEDu.MouseEnter
        Try
            TotalUDP = Total13U + Total37U + Total519U + Total123U + Total3777U
            SVRTool.SetToolTip(Me.LEDu, " UDP: " & TotalUDP & "  - " & lastUDP)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        If lCFG Is Nothing Then
            lCFG = New ATZ_SVR_NET_Config
            lCFG.Show()
        Else
            Try
                lCFG.Show()
            Catch ex As Exception
                lCFG = Nothing
                lCFG = New ATZ_SVR_NET_Config
                lCFG.Show()
            End Try
        End If
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        SyncATZNow()
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        CloseATZSN_Now()
    End Sub

    ''' <summary>
    ''' Key code 13 is Enter. A non-numeric entry leaves SyncV unchanged, but CalcIntC still runs.
    ''' </summary>
    Private Sub SyncN_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SyncN.KeyPress
        If Asc(e.KeyChar) = 13 Then
            If IsNumeric(Me.SyncN.Text) Then SyncV = CInt(Val(Me.SyncN.Text))
            CalcIntC()
        End If
    End Sub

    ''' <summary>
    ''' UBound is the element count minus one, so "&gt; 0" needs at least two processes named
    ''' GALRAVO, this one included. For example, a lone copy gives UBound 0 and is not counted. Any
    ''' process named atzs_net_svc counts on its own.
    ''' </summary>
    Public Function RunningInstance() As Boolean
        Dim myPrc() As Process = Process.GetProcessesByName("atzs_net_svc")
        If UBound(Process.GetProcessesByName("GALRAVO")) > 0 Or myPrc.Length > 0 Then Return True
        Return False
    End Function

    Private Sub ATZ_Server_Netf_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Keeps the window hidden while the trial has expired, or hides it at its first activation
        ' when the app is set to start minimized; only the second case restores the tray icon.
        Static bActivated As Boolean
        If ATZ_SVR_NET.AboutLoad = True Or (ATZ_SVR_NET.OpenMinned And Not bActivated) Then
            Me.Hide()
            If OpenMinned Then Me.svrTray.Visible = True
        End If
        bActivated = True
    End Sub

    ''' <summary>
    ''' Double-clicking the receive LED runs CheckB_A_IPS.
    ''' </summary>
    Private Sub LEDrx_DClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LEDrx.DoubleClick
        CheckB_A_IPS()
    End Sub

    ''' <summary>
    ''' Shows the up time once the server is synced. Otherwise it shows the last sync error and the
    ''' current time.
    ''' </summary>
    Private Sub svrCurrent_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles svrCurrent.MouseHover
        If ATZSNSVRUp = True Then
            SVRTool.SetToolTip(Me.svrCurrent, " Up since: " & ATZSVRUpTime & " ")
        Else
            SVRTool.SetToolTip(Me.svrCurrent, "This server is not yet Synched and therefore is not yet accepting time requests. " & ATZSyncErr & " " & Now())
        End If
    End Sub

End Class
