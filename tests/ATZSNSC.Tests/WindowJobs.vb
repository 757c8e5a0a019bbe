Imports Client = ATZSN_SC.PRITEVIK_SVR_Client

''' <summary>
''' The client window's jobs, run in this process (under xvfb-run) against part 003's ATZ server
''' on loopback.
''' </summary>
Public Class WindowJobs
    Inherits ClientSettingsKept
    ''' <summary>
    ''' The value name under the Run key. Closing with WinStartC checked writes the client's exe
    ''' path there; closing with it cleared writes "".
    ''' </summary>
    Private Const RunName As String = "Atomic Time Zone Server - Client.NET"
    ''' <summary>
    ''' Kept so Dispose can close a window the test left open.
    ''' </summary>
    Private wClient As ATZSN_SC.ATZSN_SC

    Public Overrides Sub Dispose()
        ' Skipped when the test already closed the window, for example through the tray's exit
        ' item.
        If wClient IsNot Nothing AndAlso Not wClient.IsDisposed Then wClient.Close()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' The settings string holds host, interval, unit, the minimised flag and the ATZ server,
    ''' separated by colons.
    ''' </summary>
    Private Function Opened(ByVal sSettings As String) As ATZSN_SC.ATZSN_SC
        SetValue(SoftKey, "ATZClient", sSettings)
        ' What a new process starts with.
        Client.runStartUp = False
        Client.ClientLOGS = False
        Client.ATZSSecondary = Nothing
        wClient = New ATZSN_SC.ATZSN_SC
        wClient.Show()
        ' Lets Load run and the first synchronisation begin before the test reads the controls.
        Application.DoEvents()
        Return wClient
    End Function

    Private Function Pumped(ByVal bCheck As Func(Of Boolean)) As Boolean
        ' Pumping messages inside each check lets the window's callbacks run on this thread while
        ' the test waits.
        Return WaitFor(Function()
                           Application.DoEvents()
                           Return bCheck()
                       End Function)
    End Function

    <Fact>
    Public Sub OpensWithTheSettingsSynchronisesAtOnceAndSyncNowTakesTheHostTyped()
        SetValue(SoftKey, "ATZClientLOG", "YES")
        SetValue(RunKey, RunName, "")
        Dim f As ATZSN_SC.ATZSN_SC = Opened("127.0.0.1:2:Hour/s:NO:" & AtzServer())
        Assert.Equal({"127.0.0.1", "2", "Hour/s"}, {f.hostAddr.Text, f.SyncV.Text, f.SyncFreC.Text})
        ' logCheck follows ATZClientLOG = YES, and WinStartC is clear because the Run value is "".
        Assert.Equal({True, False, False}, {f.logCheck.Checked, f.OpenMinC.Checked, f.WinStartC.Checked})
        Assert.True(Pumped(Function() f.SyncTxt.Text.StartsWith("Synchronized with 127.0.0.1" & vbCrLf & "Time received: ")))
        Assert.StartsWith("Synchronized with 127.0.0.1", f.sysTray.Text)
        ' Sync now uses the host typed in the box, not the one loaded from the settings.
        f.hostAddr.Text = "localhost"
        f.SyncButton.PerformClick()
        Assert.True(Pumped(Function() f.SyncTxt.Text.StartsWith("Synchronized with localhost")))
    End Sub

    <Fact>
    Public Sub TheIntervalBoxAndUnitListSetTheIntervalAndClosingSavesTheBoxes()
        SetValue(SoftKey, "ATZClientLOG", "NO")
        SetValue(RunKey, RunName, "")
        Dim f As ATZSN_SC.ATZSN_SC = Opened("127.0.0.1:2:Hour/s:NO:" & AtzServer())
        f.SyncV.Text = "3"
        ' OnKeyPress is protected, so it is invoked by reflection with Enter (char 13). With "3"
        ' and the Hour/s unit the interval becomes 3 × 3600 = 10800 s.
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.SyncV, {New KeyPressEventArgs(ChrW(13))})
        Assert.Equal(10800, Client.SecstoWait)
        ' Index 0 is the minute unit: 3 × 60 = 180 s.
        f.SyncFreC.SelectedIndex = 0
        Assert.Equal(180, Client.SecstoWait)
        f.logCheck.Checked = True
        Assert.True(Client.ClientLOGS)
        f.OpenMinC.Checked = True
        f.WinStartC.Checked = True
        f.ATZSHost2.Text = "a;b"
        f.Close()
        ' The saved string reflects the box (3), the list (Minute/s) and OpenMinC (YES).
        Assert.Equal("127.0.0.1:3:Minute/s:YES:" & AtzServer(), GetValue(SoftKey, "ATZClient"))
        Assert.Equal("a;b", GetValue(SoftKey, "ATZSCSecondary"))
        Assert.Equal("YES", GetValue(SoftKey, "ATZClientLOG"))
        Assert.EndsWith("\ATZSN_SC.exe", GetValue(RunKey, RunName))
    End Sub

    <Fact>
    Public Sub ClosingWithTheSecondaryBoxClearedClearsTheSavedSecondaries()
        SetValue(SoftKey, "ATZSCSecondary", "a;b")
        Dim f As ATZSN_SC.ATZSN_SC = Opened("127.0.0.1:2:Hour/s:NO:" & AtzServer())
        Assert.Equal("a;b", f.ATZSHost2.Text)
        f.ATZSHost2.Text = ""
        f.Close()
        ' A cleared box saves "" rather than leaving the old "a;b".
        Assert.Equal("", GetValue(SoftKey, "ATZSCSecondary"))
    End Sub

    <Fact>
    Public Sub OpensMinimisedToTheTrayWhoseMenuShowsSynchronisesAndExits()
        ' A non-empty Run value makes WinStartC show as checked.
        SetValue(RunKey, RunName, "C:\ATZ\ATZSN_SC.exe")
        Dim f As ATZSN_SC.ATZSN_SC = Opened("127.0.0.1:2:Hour/s:YES:" & AtzServer())
        Assert.True(f.WinStartC.Checked)
        ' Minimised in Load, it hides and leaves the tray icon. (Under Xvfb, with no window manager,
        ' a window once shown cannot be minimised or restored, so this is the way to try it here.)
        Assert.True(Pumped(Function() f.WindowState = FormWindowState.Minimized And Not f.Visible And f.sysTray.Visible))
        Assert.True(Pumped(Function() f.SyncTxt.Text.StartsWith("Synchronized")))
        ' MenuItem1 shows the window again, MenuItem3 synchronises, and MenuItem5 exits.
        f.MenuItem1.PerformClick()
        Assert.True(f.Visible And f.WindowState = FormWindowState.Normal)
        Dim sShown As String = f.SyncTxt.Text
        f.MenuItem3.PerformClick()
        Assert.True(Pumped(Function() f.SyncTxt.Text <> sShown And f.SyncTxt.Text.StartsWith("Synchronized")))
        ' Cleared before the exit so that closing writes "" to the Run value.
        f.WinStartC.Checked = False
        f.MenuItem5.PerformClick()
        Assert.True(f.IsDisposed)
        Assert.Equal("", GetValue(RunKey, RunName))
    End Sub

    <Fact>
    Public Sub AnUnknownHostIsShownAndLoggedAndTheNextSyncStillWorks()
        ' Events are counted first so that only the error from this window is compared.
        Dim iErrors As Integer = EventCount("ATZ Server: nohost.invalid")
        Dim f As ATZSN_SC.ATZSN_SC = Opened("nohost.invalid:5:Minute/s:NO:" & AtzServer())
        Assert.True(Pumped(Function() f.SyncTxt.Text.Contains("nohost.invalid")))
        Assert.StartsWith("Error", f.SyncTxt.Text)
        Assert.StartsWith("Error", f.sysTray.Text)
        Assert.Equal(iErrors + 1, EventCount("ATZ Server: nohost.invalid"))
        ' After the error, a sync to a reachable host must still succeed.
        f.hostAddr.Text = "127.0.0.1"
        f.SyncButton.PerformClick()
        Assert.True(Pumped(Function() f.SyncTxt.Text.StartsWith("Synchronized with 127.0.0.1")))
    End Sub
End Class
