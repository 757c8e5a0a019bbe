Imports GALRAVO
Imports Microsoft.Win32

''' <summary>
''' The window's own rules, beyond those it shares with the service of part 003.
''' </summary>
Public Class RuleTests
    Implements IDisposable

    ''' <summary>
    ''' Dispose hands this window to Finish, so the servers stop and the registry is restored even
    ''' after a failed assertion.
    ''' </summary>
    Private f As ATZ_Server_Netf

    Public Sub Dispose() Implements IDisposable.Dispose
        Finish(f)
    End Sub

    Private Function OpenSetup() As ATZ_SVR_NET_Config
        f.MenuItem3.PerformClick()
        Dim cfg As ATZ_SVR_NET_Config = OpenForm(Of ATZ_SVR_NET_Config)()
        ' Activation is raised directly here and not left to the window system.
        Raise(cfg, "OnActivated", EventArgs.Empty)
        Return cfg
    End Function

    Private Shared Function Reg(ByVal name As String) As String
        Return PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.ATZ_Soft, name)
    End Function

    <Fact>
    Public Sub StartupTabActsAtOnceAndWhatItSavesIsReadAtTheNextStart()
        Begin()
        f = StartWindow()
        Dim cfg As ATZ_SVR_NET_Config = OpenSetup()
        ' Index 2 gives region code "EU" and a count of 3, as the assertions check; the change
        ' takes effect before Close.
        cfg.svrRegion.SelectedIndex = 2
        Assert.Equal("EU", ATZ_SVR_NET.GlobalTZCode)
        Assert.Equal(3, ATZ_SVR_NET.ATZ_Count)
        cfg.eLogc.Checked = False
        Assert.False(ATZ_SVR_NET.ATZLogs)
        Assert.False(cfg.elLogc.Enabled)
        cfg.eSysVal.Text = "9"
        cfg.eSysTime.Checked = False
        cfg.eMinc.Checked = True
        cfg.eRunAtc.Checked = True
        cfg.Close()
        ' Only the fourth field changed, from NA to EU.
        Assert.Equal("NO:59:Minute/s:EU:36", Reg("Settings"))
        Assert.Equal("0:9", Reg("SystemTimeSecure"))
        Assert.Equal("NO", Reg("EnableLogging"))
        Assert.Equal(PRITEVIK_Connect.AppPath & "\GALRAVO.exe", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.SURegistry, ATZ_SVR_NET.ATZ_Root))
        f.StopAllATZServers() : f.Close()
        ' Closing the window and calling Fresh imitate a restart, so StartWindow reads back what
        ' was saved.
        Fresh()
        f = StartWindow()
        Assert.False(ATZ_SVR_NET.SSysTime)
        Assert.Equal(9, ATZ_SVR_NET.SSysTimeT)
        Assert.Equal("EU", ATZ_SVR_NET.GlobalTZCode)
        Assert.True(ATZ_SVR_NET.RunStartup)
        ' Open Minimized: the window goes to the tray as soon as it is shown.
        Raise(f, "OnActivated", EventArgs.Empty)
        Assert.False(f.Visible)
        Assert.True(f.svrTray.Visible)
        cfg = OpenSetup()
        Assert.True(cfg.eRunAtc.Checked)
        cfg.eRunAtc.Checked = False
        cfg.Close()
        ' The helper gives "" here, because clearing the box removed the Run value.
        Assert.Equal("", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.SURegistry, ATZ_SVR_NET.ATZ_Root))
    End Sub

    <Fact>
    Public Sub SecurityTabKeepsTheRulesFileAndSwitchesBlockAndAllow()
        Begin()
        f = StartWindow()
        Dim rules As String = IO.Path.Combine(Bin, "ATZSNIPrules.ATZ")
        Dim cfg As ATZ_SVR_NET_Config = OpenSetup()
        ' Tab 2 is the security tab; a click is raised on the tab control.
        cfg.svrTabs.SelectedIndex = 2 : Click(cfg.svrTabs)
        ' The second "10.1." is refused with a message box. The file keeps two entries, the newest
        ' first: "192.0.2.:10.1.".
        For Each ip As String In {"10.1.", "192.0.2.", "10.1."}
            cfg.ipBAtxt.Text = ip : cfg.addButton.PerformClick()
        Next
        Assert.Equal("192.0.2.:10.1.", File.ReadAllText(rules).Trim)
        Assert.StartsWith("The specified Value already exists in your Block List.", Boxes.Last)
        cfg.svrSecLST.SelectedItem = "10.1." : cfg.RemoveB.PerformClick()
        Assert.Equal("192.0.2.", File.ReadAllText(rules).Trim)
        Assert.Equal({"192.0.2."}, ATZ_SVR_NET.ATZFWSpl)
        ' A confirmed change to allow mode, where only the listed addresses are answered.
        Raise(cfg.optButton0, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.StartsWith("You are changing your IP Rules from Block to Allow.", Boxes.Last)
        Assert.False(ATZ_SVR_NET.ATZSBlock)
        Assert.True(cfg.optButton0.Checked)
        ' In allow mode with only 192.0.2. listed, a loopback client gets no answer on port 21037.
        Assert.Null(AskTcp(21037))
        cfg.ipBAtxt.Text = "192.0.2." : cfg.addButton.PerformClick()
        Assert.StartsWith("The specified Value already exists in your Allow List.", Boxes.Last)
        ' A double-click on the receive LED reads the rules file again.
        File.WriteAllText(rules, "127.0.0.")
        Raise(f.LEDrx, "OnDoubleClick", EventArgs.Empty)
        ' With 127.0.0. listed after the reload, the loopback client is answered again.
        Assert.NotNull(AskTcp(21037))
    End Sub

    <Fact>
    Public Sub TrialEndingWhileRunningStopsTheServers()
        Begin()
        f = StartWindow()
        ' The trial start is moved 16 days back while the window runs; one expiry message is
        ' expected within 1.5 s.
        PRITEVIK_Register.DEMOStart = Today.AddDays(-16)
        Assert.True(Pump(Function() Boxes.Count > 0, 1500))
        Assert.StartsWith("Your trial period has expired", Boxes.Single)
        Assert.Contains("Days left: 0", OpenForm(Of ATZ_Server_About)().TrialLbl.Text)
        Assert.False(f.SyncNow.Enabled)
        Assert.Null(AskTcp(21037))
        Assert.Null(AskTcp(21013))
    End Sub

    <Fact>
    Public Sub AboutWindowNamesTheErrorWhenTheLicenceServerIsUnreachable()
        Begin()
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZServer", "127.0.0.4")
        f = StartWindow()
        ' 40 px in from the window's left edge, the banner opens the About window; at 200 px it
        ' opens nothing, and at 300 px it opens setup.
        Cursor.Position = New Point(f.DesktopLocation.X + 40, f.DesktopLocation.Y + 5)
        Click(f.ATZSVRT1)
        Dim abt As ATZ_Server_About = OpenForm(Of ATZ_Server_About)()
        abt.RegCode.Text = "ATZ-1234"
        abt.RegButton.PerformClick()
        Assert.StartsWith("The licence server answered: ", abt.AnswerLbl.Text)
        Assert.Contains("refused", abt.AnswerLbl.Text)
        ' Still a single non-blank line, so the failed registration added nothing to the trial
        ' file.
        Assert.Equal(1, File.ReadAllLines(IO.Path.Combine(Bin, "PRITEVIK_ATZSN.REG")).Count(Function(l) l.Trim <> ""))
    End Sub

    <Fact>
    Public Sub BannerOpensSetupOnTheRightAndNothingInTheMiddle()
        Begin()
        f = StartWindow()
        Cursor.Position = New Point(f.DesktopLocation.X + 200, f.DesktopLocation.Y + 5)
        Click(f.ATZSVRT1)
        Assert.Empty(Application.OpenForms.OfType(Of ATZ_SVR_NET_Config))
        Assert.Empty(Application.OpenForms.OfType(Of ATZ_Server_About))
        Cursor.Position = New Point(f.DesktopLocation.X + 300, f.DesktopLocation.Y + 5)
        Click(f.ATZSVRT1)
        Assert.NotNull(OpenForm(Of ATZ_SVR_NET_Config)())
    End Sub

    <Fact>
    Public Sub MenuItemsAreDrawnWithIconTextSeparatorAndSelection()
        Using w As New ATZ_Server_Netf, bmp As New Bitmap(200, 24), g As Graphics = Graphics.FromImage(bmp)
            Dim m As New MeasureItemEventArgs(g, 0)
            Raise(w.MenuItem2, "OnMeasureItem", m)
            ' MenuItem2 measures 5 px high, the height expected of a separator.
            Assert.Equal(5, m.ItemHeight)
            m = New MeasureItemEventArgs(g, 0)
            Raise(w.MenuItem4, "OnMeasureItem", m)
            Assert.InRange(m.ItemHeight, 20, 40)
            Assert.InRange(m.ItemWidth, CInt(g.MeasureString(w.MenuItem4.Text, SystemInformation.MenuFont).Width) + 20, 400)
            Dim r As New Rectangle(0, 0, 200, 24)
            Raise(w.MenuItem4, "OnDrawItem", New DrawItemEventArgs(g, SystemInformation.MenuFont, r, 3, DrawItemState.Selected))
            ' A selected item is filled with the highlight colour up to the right edge of the
            ' rectangle.
            Assert.Equal(SystemColors.Highlight.ToArgb, bmp.GetPixel(198, 1).ToArgb)
            Raise(w.MenuItem1, "OnDrawItem", New DrawItemEventArgs(g, SystemInformation.MenuFont, r, 0, DrawItemState.None))
            Assert.Equal(SystemColors.Menu.ToArgb, bmp.GetPixel(198, 1).ToArgb)
            Raise(w.MenuItem5, "OnDrawItem", New DrawItemEventArgs(g, SystemInformation.MenuFont, r, 4, DrawItemState.Selected))
            ' The separator line lies on the middle row (y 12 of 24), and the rows above keep the
            ' menu colour.
            Assert.Equal(SystemColors.ControlDark.ToArgb, bmp.GetPixel(100, 12).ToArgb)
            Assert.Equal(SystemColors.Menu.ToArgb, bmp.GetPixel(100, 2).ToArgb)
        End Using
    End Sub
End Class
