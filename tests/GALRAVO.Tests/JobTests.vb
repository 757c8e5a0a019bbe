Imports GALRAVO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test for each job of the window, done through its controls as a user does.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Whatever window the test opened; Dispose hands it to Finish.
    ''' </summary>
    Private f As ATZ_Server_Netf

    Public Sub Dispose() Implements IDisposable.Dispose
        Finish(f)
    End Sub

    Private Shared Function Secs1900(ByVal b() As Byte) As Double
        ' Reads four big-endian bytes as seconds since 1900. Double keeps the product from
        ' overflowing; for example, {0, 0, 1, 0} gives 256.
        Return ((CDbl(b(0)) * 256 + b(1)) * 256 + b(2)) * 256 + b(3)
    End Function

    Private Shared Function Now1900() As Double
        Return (Date.UtcNow - New Date(1900, 1, 1)).TotalSeconds
    End Function

    <Fact>
    Public Sub StartShowsTimeSyncsAndServes()
        Begin()
        ' Counted before start: opening the window must set the clock exactly once.
        Dim setBefore As Integer = SetTimeCount()
        f = StartWindow()
        Assert.True(ATZ_SVR_NET.ATZSNSVRUp)
        Assert.Equal(setBefore + 1, SetTimeCount())
        ' The status text shows UTC followed by the month name in upper case.
        Assert.Contains(" UTC " & UCase(Format(Date.UtcNow, "MMMM")), f.svrCurrent.Text)
        ' The LED tooltip is filled a little after start, so the test pumps for up to 1.5 s.
        Pump(Function() f.SVRTool.GetToolTip(f.LEDs) <> "", 1500)
        Assert.StartsWith(" LS: ", f.SVRTool.GetToolTip(f.LEDs))
        ' The listeners here use ports offset by 21000. Time on 21037 must be within 3 s of now.
        Assert.InRange(Secs1900(Serving(21037)), Now1900() - 3, Now1900() + 3)
        ' 0x1B is an NTP version 3 client request. The reply's byte 1, the stratum, is expected to
        ' be 2.
        Dim req(47) As Byte : req(0) = &H1B
        Dim ntp As Byte() = AskUdp(21123, req)
        Assert.Equal(48, ntp.Length)
        Assert.Equal(2, CInt(ntp(1)))
        ' The transmit timestamp starts at byte 40; Secs1900 reads only its four seconds bytes.
        Assert.InRange(Secs1900(ntp.Skip(40).ToArray), Now1900() - 3, Now1900() + 3)
        Assert.Contains("UTC(ATZS)", Text.Encoding.ASCII.GetString(AskTcp(21013)))
        Dim log As String = IO.Path.Combine(Bin, "Logs", "ATZSN" & Format(Now, "ddMMyy") & ".LOG")
        ' The daytime request is logged with its port and service name; this waits for up to 1 s.
        Assert.True(Pump(Function() File.ReadAllText(log).Contains(" 21013 DayTime Service TCP"), 1000))
        ' No message box may have been raised during the run.
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Public Sub OptionsPanelPicksServerIntervalAndSyncs()
        Begin()
        f = StartWindow()
        ' Each click toggles the options panel: 248 pixels high when open, 120 when closed.
        Click(f.optHover)
        Assert.Equal(248, f.Height)
        f.ServersCMB.SelectedIndex = 3
        Assert.Equal("time.nrc.ca", ATZ_SVR_NET.TSRemoteHost)
        f.RandomCheck.Checked = True
        Assert.True(ATZ_SVR_NET.RandomSync)
        f.RandomCheck.Checked = False
        ' With 3 in SyncN, choosing list index 2 gives 3 × 3600 s. Typing 2 and pressing Enter
        ' recomputes 7200 s without touching the list.
        f.SyncN.Text = "3"
        f.SyncIntC.SelectedIndex = 2
        Assert.Equal(3 * 3600, ATZ_SVR_NET.SecsToWait)
        f.SyncN.Text = "2" : Enter(f.SyncN)
        Assert.Equal(2 * 3600, ATZ_SVR_NET.SecsToWait)
        ' The upstream of this machine is not in the list.
        ATZ_SVR_NET.TSRemoteHost = "127.0.0.12"
        ' Double-clicking the LEDs and the menu item each trigger a synchronisation with the host
        ' set just above.
        Assert.True(Synced(Sub() Raise(f.LEDs, "OnDoubleClick", EventArgs.Empty)))
        Assert.True(Synced(AddressOf f.MenuItem4.PerformClick))
        Click(f.optHover)
        Assert.Equal(120, f.Height)
    End Sub

    <Fact>
    Public Sub SetupWindowStartsAndStopsListenersAtOnce()
        Begin()
        f = StartWindow()
        f.MenuItem3.PerformClick()
        Dim cfg As ATZ_SVR_NET_Config = OpenForm(Of ATZ_SVR_NET_Config)()
        ' Raised by hand to run the setup window's activation handler before the tree is used.
        Raise(cfg, "OnActivated", EventArgs.Empty)
        cfg.ATZ_TV.SelectedNode = cfg.ATZ_TV.Nodes(0).Nodes(1)
        Assert.Equal("Time Service Server", cfg.SVR_Frame.Text)
        ' Clearing the enable box closes the listener at once; the connection is then refused and
        ' AskTcp gives Nothing.
        cfg.eSVRc.Checked = False
        Assert.Null(AskTcp(21037))
        cfg.eSVRc.Checked = True
        Assert.NotNull(Serving(21037))
        cfg.eTCPc.Checked = False
        Assert.Null(AskTcp(21037))
        cfg.eTCPc.Checked = True
        ' Moving the port closes 21037 and opens 21038 for TCP and UDP. The UDP answer is the same
        ' 4-byte time.
        cfg.prtTxt.Text = "21038" : Enter(cfg.prtTxt)
        Assert.Null(AskTcp(21037))
        Assert.NotNull(Serving(21038))
        Assert.Equal(4, AskUdp(21038, New Byte() {1}).Length)
        Assert.True(Pump(Function() cfg.LKCopyLBL.Text = "Last User: " & Host.ToString, 1500))
        cfg.svrTabs.SelectedIndex = 1 : Click(cfg.svrTabs)
        ' Three time requests were answered: TCP on 21037, then TCP and UDP on 21038. The refused
        ' attempts add nothing.
        Assert.Contains("Time: 3", cfg.svrTotals.Text)
        cfg.Close()
        ' Closing the setup window saves the service's settings with the new port.
        Assert.Equal("YES:YES:YES:21038", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.ATZ_Soft, "NTP37"))
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Public Sub AboutWindowReportsTheLicenceServersRefusal()
        Begin()
        Dim stub As Process = Process.Start("python3", """" & IO.Path.Combine(Bin, "..", "..", "..", "stubs", "pritevik_server.py") & """ 127.0.0.3 3778")
        Try
            Assert.True(Pump(Function()
                     Try
                         Using c As New TcpClient("127.0.0.3", 3778)
                         End Using
                         Return True
                     Catch ex As Exception
                         Return False
                     End Try
                 End Function, 3000))
            f = StartWindow()
            f.MenuItem3.PerformClick()
            Dim cfg As ATZ_SVR_NET_Config = OpenForm(Of ATZ_SVR_NET_Config)()
            cfg.ATZ_TV.SelectedNode = cfg.ATZ_TV.Nodes(1)
            Dim abt As ATZ_Server_About = OpenForm(Of ATZ_Server_About)()
            ' A fresh trial runs from today to 15 days on, with all 15 days left.
            Assert.Contains("Trial Period from: " & Today & " -> " & Today.AddDays(15), abt.TrialLbl.Text)
            Assert.Contains("Days left: 15", abt.TrialLbl.Text)
            abt.RegCode.Text = "ATZ-1234"
            abt.RegButton.PerformClick()
            Assert.Equal("The licence server answered: DENIED", abt.AnswerLbl.Text)
            ' After the refusal the registration line of the trial file stays blank.
            Assert.Equal("", Trim(File.ReadAllLines(IO.Path.Combine(Bin, "PRITEVIK_ATZSN.REG"))(1)))
        Finally
            ' Killed in Finally so the licence server never outlives the test.
            stub.Kill()
            stub.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub StatusColoursTrayAndHelp()
        Begin()
        ' An unknown colour name leaves the status black. Clicks cycle Blue, Green and so on;
        ' after eight clicks it is Blue again, so the cycle has seven colours.
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZSNColor", "Pink")
        f = StartWindow()
        Assert.Equal(Color.Black, f.svrCurrent.BackColor)
        Click(f.svrCurrent)
        Assert.Equal("Blue", ATZ_SVR_NET.ATZSNColor)
        Click(f.svrCurrent)
        Assert.Equal("Green", ATZ_SVR_NET.ATZSNColor)
        Assert.Equal(Color.FromArgb(0, 192, 0), f.svrCurrent.BackColor)
        For i As Integer = 1 To 6 : Click(f.svrCurrent) : Next
        Assert.Equal("Blue", ATZ_SVR_NET.ATZSNColor)
        ' The minimise label hides the window and shows the tray icon; a left press on the icon
        ' reverses both.
        Click(f.minlbl)
        Assert.False(f.Visible)
        Assert.True(f.svrTray.Visible)
        Raise(f.svrTray, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.True(f.Visible)
        Assert.False(f.svrTray.Visible)
        Assert.Contains("Setup", File.ReadAllText(IO.Path.Combine(PRITEVIK_Connect.AppPath, "help", "ATZSN_Advanced.htm")))
    End Sub

    <Fact>
    Public Sub AnAtzClientThatResetsBeforeItsRequestLeavesTheServerServing()
        Begin()
        ' The program runs on its own here: what fails on a thread-pool thread ends its process.
        Dim server As Process = Process.Start("mono", """" & IO.Path.Combine(Bin, "GALRAVO.exe") & """")
        Try
            Assert.True(Pump(Function() AskTcp(21037) IsNot Nothing, 10000))
            ' At once, before the server reads the client's address, then while it waits for the request.
            For Each wait As Integer In {0, 500}
                ' 23777 is the ATZ port offset by 21000. The reset must reach the ATZ listener
                ' while the time port keeps the process checkable.
                Dim c As New TcpClient("127.0.0.1", 23777)
                Threading.Thread.Sleep(wait)
                c.Client.LingerState = New LingerOption(True, 0)
                c.Client.Close()
            Next
            Threading.Thread.Sleep(500)
            ' The process must still be running after both resets.
            Assert.False(server.HasExited)
        Finally
            If Not server.HasExited Then server.Kill()
            server.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub ShutdownSummarisesClosesListenersAndSaves()
        Begin()
        f = StartWindow()
        ' Two requests are served here, which the shutdown summary must report as its total.
        Serving(21037) : Serving(21013)
        Click(f.svrCurrent)
        f.SyncN.Text = "5" : Enter(f.SyncN)
        f.Left = 40 : f.Top = 30
        ' Double-clicking the power label shuts down: it shows the summary, closes the listeners
        ' and saves the colour, position and settings.
        Raise(f.PWRlbl, "OnDoubleClick", EventArgs.Empty)
        Assert.Contains("Total Requests Served: 2", f.svrCurrent.Text)
        Assert.True(f.IsDisposed)
        Assert.Null(AskTcp(21037))
        Assert.Null(AskTcp(21013))
        Assert.Null(AskUdp(21123, New Byte(47) {}))
        Assert.Equal("Green", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZSNColor"))
        Assert.Equal("40,30", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZGUIXY"))
        ' SyncN 5 with the unit the window has selected is saved in the Settings string.
        Assert.Equal("NO:5:Minute/s:NA:36", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.ATZ_Soft, "Settings"))
        Assert.Equal("127.0.0.12", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZDSyncH"))
    End Sub

    <Fact>
    Public Sub TrialEndShowsMessageAndAboutAndServesNothing()
        Begin(Today.AddDays(-20))
        ' StartWindow is not used because an expired trial must show a message box; Begin was
        ' given a start date 20 days back.
        f = New ATZ_Server_Netf
        f.Show()
        Application.DoEvents()
        Assert.StartsWith("Your trial period has expired", Boxes.Single)
        Assert.NotNull(OpenForm(Of ATZ_Server_About)())
        Assert.False(ATZ_SVR_NET.ATZSNSVRUp)
        Assert.Null(AskTcp(21037))
    End Sub

    <Fact>
    Public Sub StartWhileTheServiceRunsEndsWithTheInstanceMessage()
        Begin()
        ' A stand-in process that bears the process name of part 003.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "atz_" & Process.GetCurrentProcess.Id)
        IO.Directory.CreateDirectory(dir)
        File.Copy("/bin/sleep", IO.Path.Combine(dir, "ATZS_NET_SVC"), True)
        Dim svc As Process = Process.Start(IO.Path.Combine(dir, "ATZS_NET_SVC"), "30")
        Try
            Assert.True(Pump(Function() Process.GetProcessesByName("ATZS_NET_SVC").Length = 1, 2000))
            f = New ATZ_Server_Netf
            f.Show()
            Application.DoEvents()
            Assert.StartsWith("Another Instance of ATZ Server.NET is already running.", Boxes.Single)
            ' The window disposes itself after the message and opens no listener.
            Assert.True(f.IsDisposed)
            Assert.Null(AskTcp(21037))
        Finally
            svc.Kill()
            svc.WaitForExit()
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub SyncAddsHalfTheRoundTripToTheUpstreamsTransmitTime()
        Begin()
        f = StartWindow()
        ATZ_SVR_NET.SSysTime = False
        ATZ_SVR_NET.TSRemoteHost = "127.0.0.3"
        ' The upstream answers 600 ms after the request came, with a transmit time 100.1 ms past
        ' a second ending in 5.
        Dim secs As Long = (CLng(Now1900()) \ 10) * 10 + 15
        Using u As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.3"), 123))
            Dim t As New Threading.Thread(Sub()
                                              Dim ep As New IPEndPoint(IPAddress.Any, 0)
                                              Dim req As Byte() = u.Receive(ep)
                                              Dim rep(47) As Byte : rep(0) = 28 : rep(1) = 2
                                              ' Copies the request's transmit timestamp (bytes
                                              ' 40–47) into the reply's originate field (bytes
                                              ' 24–31).
                                              Array.Copy(req, 40, rep, 24, 8)
                                              Dim stamp As Byte() = {CByte(secs >> 24 And 255), CByte(secs >> 16 And 255), CByte(secs >> 8 And 255), CByte(secs And 255), &H19, &HA0, &H27, &HBD}
                                              ' The same stamp fills the receive field at 32 and
                                              ' the transmit field at 40. The 600 ms sleep makes
                                              ' the measured round trip at least that long.
                                              Array.Copy(stamp, 0, rep, 32, 8) : Array.Copy(stamp, 0, rep, 40, 8)
                                              Threading.Thread.Sleep(600)
                                              u.Send(rep, 48, ep)
                                          End Sub)
            t.Start()
            Assert.True(Synced(AddressOf f.MenuItem4.PerformClick))
        End Using
        Dim setTo As Date = Date.ParseExact(File.ReadAllLines(SetTimeLog).Last, "yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        ' The time set should be the stamp plus about 100 ms plus half the round trip. Allowing a
        ' half trip of 250–750 ms gives 350–850 ms past secs.
        Assert.InRange((setTo - New Date(1900, 1, 1)).TotalMilliseconds - secs * 1000, 100 + 250, 100 + 750)
    End Sub

    <Fact>
    Public Sub ClockJumpWarnsAndForcesASync()
        Begin()
        f = StartWindow()
        ' Kept to show that the clock jump starts a new sync thread.
        Dim last As Threading.Thread = ATZ_SVR_NET.ATZ_SyncThread
        ' Moving the expected next-sync time back 30 s looks like an unexpected clock change,
        ' which triggers the warning and a forced sync.
        ATZ_SVR_NET.followSyncD = ATZ_SVR_NET.followSyncD.AddSeconds(-30)
        Assert.True(Pump(Function() f.svrCurrent.Text.StartsWith("!! - Unexpected time change: "), 1500))
        Assert.Contains("System TimeSecure(TM) in effect.", f.svrCurrent.Text)
        Assert.NotSame(last, ATZ_SVR_NET.ATZ_SyncThread)
        SyncDone()
        Assert.True(ATZ_SVR_NET.ATZSNSVRUp)
        ' Once the forced sync is done, the server is up again and the forced flag is cleared.
        Assert.False(ATZ_SVR_NET.forcedSync)
    End Sub

    <Fact>
    Public Sub StartedMinimisedTheTrayIconShowsTheWindowAgain()
        Begin()
        ' With OpenMinimized set, activation hides the window and leaves only the tray icon.
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "OpenMinimized", "YES")
        f = StartWindow()
        Raise(f, "OnActivated", EventArgs.Empty)
        Assert.False(f.Visible)
        Assert.True(f.svrTray.Visible)
        Raise(f.svrTray, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        ' Shown, the window is activated.
        Raise(f, "OnActivated", EventArgs.Empty)
        Assert.True(f.Visible)
    End Sub
End Class
