Imports System.Windows.Forms
Imports ATZSN_Configure
Imports ATZSN_Configure.PRITEVIK_Reg

''' <summary>
''' The settings reader the window loads from, what Apply writes, and the frame's rules.
''' </summary>
Public Class SettingsTests
    Inherits WindowTest

    <Fact>
    Public Sub ReadsTheServerListAndTheSettingsAsTheServiceDoes()
        SetValues(SoftKey, "Settings", "NO:0:Hour/s::4", "ATZDSyncH", " 127.0.0.9 ", "EnableLogging", "YES",
                  "DTS13", "NO:YES:YES:99", "NTP37", "YES:NO:YES:1037")
        ' Reads the server list file from appPath, which the base class points at the test build
        ' folder, and then the registry values just set.
        ReadATZFile()
        Assert.Equal(10, TotalTimeS)
        Assert.Equal("time.nrc.ca", ATZ_Svrs(3).Host)
        Assert.Equal(4, ATZ_Svrs(3).Flag)
        Assert.Equal("NMI Lindfield, Australia AP", ATZ_Svrs(10).Name)
        ' An interval of 0 falls back to 59 and an empty zone to NA, whose servers are counted.
        Assert.Equal({59, 59 * 3600, 4, 4}, {SyncV, SecsToWait, NTPVer, ATZ_Count})
        ' ATZDSyncH loses its surrounding spaces and also becomes TSRemoteHost.
        Assert.Equal({"Hour/s", "NA", "127.0.0.9", "127.0.0.9"}, {SecStr, GlobalTZCode, ATZDSyncH, TSRemoteHost})
        Assert.Equal({False, True}, {RandomSync, ATZLogs})
        ' TCP and UDP count only while the server is enabled.
        Assert.Equal({False, False, False, True, False, True}, {s13e, s13t, s13u, s37e, s37t, s37u})
        ' The port is the last field of each server's value: 99 and 1037.
        Assert.Equal({99, 1037}, {CInt(prt13), CInt(prt37)})
    End Sub

    <Fact>
    Public Sub WithNoSettingsItShowsWhatTheServiceWritesOnItsFirstRun()
        ' Deleting only Settings is enough: the reader gives the service's first-run values,
        ' server flags and ports included, even though the base class stored every server as off.
        SetValues(SoftKey, "Settings", Nothing)
        ReadATZFile()
        ' A missing Settings value gives the unit Minute/s and the zone NA.
        Assert.Equal({"Minute/s", "NA"}, {SecStr, GlobalTZCode})
        Assert.Equal({59, 36}, {SyncV, CInt(NTPVer)})
        Assert.Equal({True, True}, {RandomSync, ATZLogs})
        Assert.Equal({False, True, True, True, True, True, False, True, True, False},
                     {s13e, s37e, s37t, s37u, s123e, s123u, s519u, s3777e, s3777t, s3777u})
        Assert.Equal({13, 37, 123, 519, 3777}, {CInt(prt13), CInt(prt37), CInt(prt123), CInt(prt519), CInt(prt3777)})
    End Sub

    <Fact>
    Public Sub ApplyWritesEachServerAsEnabledTcpUdpPortAndTheSettings()
        ' WithWindow runs the job on the window's thread; the fields are set directly, and
        ' ApplyCNow writes them without a click.
        Dim asked As List(Of String) = WithWindow(
            Sub(frm)
                s13e = True : s13t = False : s13u = True : prt13 = 1013
                s37e = False : s37t = True : s37u = True : prt37 = 1037
                s123e = True : s123u = False : prt123 = 1123
                s519e = True : s519t = True : s519u = False : prt519 = 1519
                s3777e = True : s3777t = True : s3777u = True : prt3777 = 13777
                RandomSync = False : SyncV = 7 : SecStr = "Day/s" : GlobalTZCode = "AP" : NTPVer = 3
                ATZDSyncH = "127.0.0.3" : ATZLogs = False
                frm.ApplyCNow()
            End Sub)
        ' No message box came up while applying.
        Assert.Empty(asked)
        ' Each server is written as enabled:TCP:UDP:port, and SNTP123's TCP field stays NO;
        ' Settings is random:interval:unit:zone:version, so "NO:7:Day/s:AP:3".
        Assert.Equal({"YES:NO:YES:1013", "NO:YES:YES:1037", "YES:NO:NO:1123", "YES:YES:NO:1519", "YES:YES:YES:13777", "NO:7:Day/s:AP:3", "127.0.0.3", "NO"},
                     {"DTS13", "NTP37", "SNTP123", "UNIX519", "ATZ3777", "Settings", "ATZDSyncH", "EnableLogging"}.Select(AddressOf Soft))
    End Sub

    <Fact>
    Public Sub TheFrameStoresTcpAndUdpOnlyForAnEnabledServerAndSntpHasNoTcp()
        WithWindow(
            Sub(frm)
                ' Node 1 under the first group is the Time Service server.
                frm.ATZ_TV.SelectedNode = frm.ATZ_TV.Nodes(0).Nodes(1)
                Assert.Equal("Time Service Server", frm.SVR_Frame.Text)
                frm.eUDPc.Checked = True
                ' Ticking UDP while the server is disabled stores nothing.
                Assert.False(s37u)
                frm.eSVRc.Checked = True
                ' Enabling the server clears the UDP box, so UDP must be ticked again before it is
                ' stored.
                Assert.False(frm.eUDPc.Checked)
                frm.eUDPc.Checked = True
                Assert.True(s37u)
                frm.ATZ_TV.SelectedNode = frm.ATZ_TV.Nodes(0).Nodes(2)
                ' Node 2 is SNTP, whose TCP box is disabled.
                Assert.False(frm.eTCPc.Enabled)
                ' Enter commits the port as Val reads it.
                frm.prtTxt.Text = "80x"
                Raise(frm.prtTxt, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
                ' Val reads the leading digits of "80x" and stops at the letter, which gives 80.
                Assert.Equal(80, prt123)
            End Sub)
    End Sub

    <Fact>
    Public Sub WithoutTheServerListItSaysSoAndEnds()
        ' A temp folder that holds no server list file.
        appPath = Path.GetTempPath.TrimEnd("/"c)
        Dim bOpen As Boolean = True
        ' WithWindow still runs the job, so bOpen records whether the window was still up by then.
        Dim asked As List(Of String) = WithWindow(Sub(frm) bOpen = Not frm.IsDisposed AndAlso frm.Visible)
        Assert.StartsWith("The File: ", asked.First)
        Assert.Contains("Could not be found!", asked.First)
        ' The window was already closed or hidden when the job ran.
        Assert.False(bOpen)
    End Sub
End Class
