Imports System.Windows.Forms
Imports ATZSN_Configure
Imports ATZSN_Configure.PRITEVIK_Reg

''' <summary>
''' The window's jobs as a user does them, with the service run by the NET stand-in.
''' </summary>
Public Class WindowJobs
    Inherits WindowTest

    <Fact>
    Public Sub OpensOnTheRunningServiceAndStopsAndStartsIt()
        ' The service is running before the window opens, so the window has to find it running
        ' rather than start it.
        Assert.Contains("started successfully", Net("START"))
        Dim asked As List(Of String) = WithWindow(
            Sub(frm)
                ' The status text and both buttons follow the running service.
                Assert.EndsWith("Running", frm.svrStat.Text)
                Assert.True(frm.stopSVC.Enabled)
                Assert.False(frm.startSVC.Enabled)
                frm.stopSVC.PerformClick()
                Assert.DoesNotContain("Running", frm.svrStat.Text)
                Assert.True(frm.startSVC.Enabled)
                ' Waits until the process named in the lock file is gone before starting again.
                Assert.True(WaitFor(Function() Not ServiceRunning()))
                frm.startSVC.PerformClick()
                Assert.EndsWith("Running", frm.svrStat.Text)
                ' The status reads Running and the process exists as soon as the click returns.
                Assert.True(ServiceRunning())
            End Sub)
        Assert.Empty(asked)
    End Sub

    <Fact>
    Public Sub AServerAppliedWithARestartIsServedAsSaved()
        Net("START")
        ' Kept so the test can tell when the restart below has counted its own start.
        Dim sUses As String = Soft("ATZSVRUses")
        Dim asked As List(Of String) = WithWindow(
            Sub(frm)
                ' Node 0 is the Daytime server, shown with its default port 13.
                frm.ATZ_TV.SelectedNode = frm.ATZ_TV.Nodes(0).Nodes(0)
                Assert.Equal("Daytime Service Server", frm.SVR_Frame.Text)
                Assert.Equal("13", frm.prtTxt.Text)
                frm.eSVRc.Checked = True
                frm.eTCPc.Checked = True
                frm.prtTxt.Text = "21013"
                ' The typed port counts only after Enter is pressed in the box.
                Raise(frm.prtTxt, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
                ' With the service running, Apply asks whether to restart it; the Yes passed to
                ' WithWindow answers.
                frm.ApplyC.PerformClick()
                Assert.EndsWith("Running", frm.svrStat.Text)
            End Sub, DialogResult.Yes)
        Assert.StartsWith("You have made changes to the ATZ Server.NET Service.", asked.Single)
        ' The restarted service has counted its start: no write of its is under way.
        Assert.True(WaitFor(Function() Not {"", sUses}.Contains(Soft("ATZSVRUses"))))
        ' Saved as enabled, TCP on, UDP off, port 21013.
        Assert.Equal("YES:YES:NO:21013", Soft("DTS13"))
        ' Retried until the restarted service answers Daytime on the saved port, since its
        ' listener may not be open yet.
        Assert.True(WaitFor(Function() TcpAnswer(21013) <> ""), "no Daytime answer on the saved port")
    End Sub

    <Fact>
    Public Sub SyncSettingsAreSavedOnApply()
        Dim asked As List(Of String) = WithWindow(
            Sub(frm)
                ' Region index 2 and server index 5 give the zone and the host saved below, and
                ' interval index 2 gives Hour/s; the 59 and the 36 come from the settings the base
                ' class stored.
                frm.svrRegion.SelectedIndex = 2
                frm.ServersCMB.SelectedIndex = 5
                frm.RandomCheck.Checked = True
                frm.SyncIntC.SelectedIndex = 2
                frm.eLogc.Checked = True
                frm.ApplyC.PerformClick()
            End Sub)
        ' A stopped service is not offered a restart.
        Assert.Empty(asked)
        Assert.Equal("YES:59:Hour/s:EU:36", Soft("Settings"))
        Assert.Equal("ptbtime1.ptb.de", Soft("ATZDSyncH"))
        Assert.Equal("YES", Soft("EnableLogging"))
    End Sub

    <Fact>
    Public Sub ViewLogFileSaysWhenTodaysLogIsNotThereYet()
        ' Raises the status link's click as a user would, while today's service log does not exist
        ' yet.
        Dim asked As List(Of String) = WithWindow(Sub(frm) Raise(frm.svrStatLBL, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(frm.svrStatLBL.Links(0))))
        Assert.StartsWith("No such logfile for this day exists as of yet.", asked.Single)
        ' The message ends with a backslash path: Logs, then ATZSN with the day, the month and the
        ' two-digit year.
        Assert.EndsWith("\Logs\ATZSN" & Format(Now, "ddMMyy") & ".LOG", asked.Single)
    End Sub

    <Fact>
    Public Sub TheAboutNodeOpensTheAboutWindow()
        WithWindow(
            Sub(frm)
                frm.ATZ_TV.SelectedNode = frm.ATZ_TV.Nodes(1)
                ' Selecting the node opens exactly one About window, which is then closed so it is
                ' not left open after the test.
                Assert.True(Application.OpenForms.OfType(Of ATZ_Server_About).Single.Visible)
                Application.OpenForms.OfType(Of ATZ_Server_About).Single.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingWithChangesAsksAndSavesOnYes()
        ' One change, then the close that WithWindow makes at the end; the save question is
        ' answered Yes.
        Dim asked As List(Of String) = WithWindow(Sub(frm) frm.RandomCheck.Checked = True, DialogResult.Yes)
        Assert.Equal("Would you like to save your Changes?", asked.Single)
        ' The random-sync change is saved as the first field of Settings.
        Assert.StartsWith("YES:", Soft("Settings"))
    End Sub

    <Fact>
    Public Sub WithTheServiceNotInstalledItSaysSoAndEnds()
        ' Without the Description under the service key, the window treats the service as not
        ' installed.
        SetValues(ServiceKey, "Description", Nothing)
        Dim bOpen As Boolean = True
        Dim asked As List(Of String) = WithWindow(Sub(frm) bOpen = Not frm.IsDisposed AndAlso frm.Visible)
        Assert.StartsWith("The ATZ Server.NET Service is not installed on this machine.", asked.Single)
        Assert.False(bOpen)
    End Sub

    <Fact>
    Public Sub ChangesStayPendingWhenTheWindowIsActivatedAgain()
        Dim asked As List(Of String) = WithWindow(
            Sub(frm)
                frm.RandomCheck.Checked = True
                ' Back from another window.
                Raise(frm, "OnActivated", EventArgs.Empty)
                ' Apply stays enabled, and the close at the end still asks about saving.
                Assert.True(frm.ApplyC.Enabled)
            End Sub)
        Assert.Equal("Would you like to save your Changes?", asked.Single)
    End Sub

    <Fact>
    Public Sub AStartThatFailsEndsTheWaitWithAMessage()
        ' The only message is the time-out reported when the start fails.
        Assert.StartsWith("Time out has expired", WithFailingStarts(Sub(frm) frm.startSVC.PerformClick()).Single)
    End Sub

    <Fact>
    Public Sub ARestartWhoseStartFailsEndsTheWaitWithAMessage()
        ' Running first, so that Apply with a change asks to restart.
        Net("START")
        Dim asked As List(Of String) = WithFailingStarts(
            Sub(frm)
                frm.RandomCheck.Checked = True
                frm.ApplyC.PerformClick()
            End Sub, DialogResult.Yes)
        ' asked(0) is the restart question and asked(1) the error from its failed start.
        Assert.StartsWith("ATZSN SVC Service Error: #RS Time out has expired", asked(1))
    End Sub
End Class
