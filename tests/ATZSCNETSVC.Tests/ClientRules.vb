Imports ATZ_SC_NET_SVC

''' <summary>
''' The service's code run in this process: its start, its settings, the host swap and the reply
''' arithmetic of PRITEVIK_SVR_Client.
''' </summary>
Public Class ClientRules
    Inherits ClientSettingsKept

    ''' <summary>
    ''' A service whose timer is held, so that only the test starts synchronisations.
    ''' </summary>
    Private Function NewService() As ATZ_SC_NET_Service
        Dim svc As New ATZ_SC_NET_Service
        svc.SVR_Timer.Enabled = False
        Return svc
    End Function

    <Fact>
    Public Sub AnUnreachablePrimaryIsLoggedAndASecondaryTakesOver()
        ' The primary, nohost.invalid, cannot be resolved, and the fifth field points the client
        ' at the in-process server from AtzServer. The secondaries are separated by a semicolon.
        SetValue(SoftKey, "ATZClient", "nohost.invalid:5:Minute/s:YES:" & AtzServer())
        SetValue(SoftKey, "ATZSCSecondary", "localhost;127.0.0.1")
        ' Counted before the start, so the check below asks for exactly one new error entry,
        ' whatever the shared event log already holds.
        Dim iErrors As Integer = EventCount("while attempting to connect to ATZ Server: nohost.invalid")
        Dim svc As ATZ_SC_NET_Service = NewService()
        ' OnStart is not public, so it is called through reflection with an empty argument array.
        svc.GetType().GetMethod("OnStart", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(svc, {New String() {}})
        Assert.Equal(iErrors + 1, EventCount("while attempting to connect to ATZ Server: nohost.invalid"))
        Assert.Contains(PRITEVIK_SVR_Client.CurrentATZHost, {"localhost", "127.0.0.1"})
        PRITEVIK_SVR_Client.InitSync()
        ' The result reaches txt3777 later, so it is polled with WaitFor rather than read at once.
        Assert.True(WaitFor(Function() PRITEVIK_SVR_Client.txt3777.StartsWith("Synchronized with " & PRITEVIK_SVR_Client.CurrentATZHost)))
    End Sub

    <Theory>
    <InlineData("2:Minute/s", 120)>
    <InlineData("3:Hour/s", 10800)>
    <InlineData("1:Day/s", 86400)>
    <InlineData("45:Second/s", 45)>
    Public Sub SecChangeTurnsTheIntervalIntoSeconds(ByVal sInterval As String, ByVal iSeconds As Integer)
        ' Only the interval and its unit vary: 2 minutes gives 2 × 60 = 120, 3 hours gives 3 ×
        ' 3600 = 10800, and 45 seconds stays 45.
        SetValue(SoftKey, "ATZClient", "h:" & sInterval & ":YES:3777")
        NewService().ReadATZInit()
        Assert.Equal(iSeconds, PRITEVIK_SVR_Client.SecstoWait)
    End Sub

    <Fact>
    Public Sub AFourFieldSettingIsWrittenBackWithPort3777AndTheLogFlagIgnoresCase()
        ' Four fields and no port, so the read must fall back to 3777 and write the value back
        ' with that fifth field.
        SetValue(SoftKey, "ATZClient", "myhost:2:Hour/s:NO")
        ' A lower-case no turns logging off here, and a mixed-case Yes below turns it on.
        SetValue(SoftKey, "ATZClientLOG", "no")
        NewService().ReadATZInit()
        Assert.Equal("myhost", PRITEVIK_SVR_Client.ATZSHost)
        Assert.Equal(3777S, PRITEVIK_SVR_Client.svrPort)
        Assert.False(PRITEVIK_SVR_Client.ClientLOGS)
        Assert.Equal("myhost:2:Hour/s:NO:3777", GetValue(SoftKey, "ATZClient"))
        SetValue(SoftKey, "ATZClient", "myhost:2:Hour/s:NO:4000")
        SetValue(SoftKey, "ATZClientLOG", "Yes")
        NewService().ReadATZInit()
        Assert.Equal(4000S, PRITEVIK_SVR_Client.svrPort)
        Assert.True(PRITEVIK_SVR_Client.ClientLOGS)
    End Sub

    <Fact>
    Public Sub ReadingTheSettingsAgainDropsSecondariesClearedSince()
        SetValue(SoftKey, "ATZClient", "h:5:Minute/s:YES:3777")
        SetValue(SoftKey, "ATZSCSecondary", "a;b")
        NewService().ReadATZInit()
        ' An empty value deletes ATZSCSecondary, and the second read must clear what the first
        ' left in the shared module.
        SetValue(SoftKey, "ATZSCSecondary", "")
        NewService().ReadATZInit()
        Assert.Equal("", PRITEVIK_SVR_Client.ATZSSecondary)
    End Sub

    <Fact>
    Public Sub SwapsAlternateBetweenTheSecondariesAndTheFifthReturnsToThePrimary()
        ' With no secondaries the swap stays on the primary and sets SecsWaited to 290, ten below
        ' SecstoWait.
        PRITEVIK_SVR_Client.ATZSHost = "primary"
        PRITEVIK_SVR_Client.SecstoWait = 300
        PRITEVIK_SVR_Client.ATZSSecondary = ""
        PRITEVIK_SVR_Client.ATZSwapHosts()
        Assert.Equal("primary", PRITEVIK_SVR_Client.CurrentATZHost)
        Assert.Equal(290, PRITEVIK_SVR_Client.SecsWaited)
        PRITEVIK_SVR_Client.ATZSSecondary = "solo"
        PRITEVIK_SVR_Client.ATZSwapHosts()
        Assert.Equal("solo", PRITEVIK_SVR_Client.CurrentATZHost)

        ' The counters are reset so that the order below does not depend on earlier tests.
        PRITEVIK_SVR_Client.ATZSSwap = 0
        PRITEVIK_SVR_Client.lstRnd = 0
        ' The space after the semicolon must not reach the host names. Four swaps alternate b, a,
        ' b, a, the fifth returns to the primary, and the counter is back at 0.
        PRITEVIK_SVR_Client.ATZSSecondary = "a; b"
        Dim hosts As New List(Of String)
        For ix As Integer = 1 To 5
            PRITEVIK_SVR_Client.ATZSwapHosts()
            hosts.Add(PRITEVIK_SVR_Client.CurrentATZHost)
        Next
        Assert.Equal({"b", "a", "b", "a", "primary"}, hosts)
        Assert.Equal(0, PRITEVIK_SVR_Client.ATZSSwap)
    End Sub

    <Fact>
    Public Sub AServerThatRefusesIsShownAndNoClockIsSet()
        PRITEVIK_SVR_Client.svrPort = AtzServer()
        PRITEVIK_SVR_Client.CurrentATZHost = "127.0.0.1"
        PRITEVIK_SVR_Client.txt3777 = ""
        Dim iSets As Integer = ClockSets().Length
        ' Part 003 refuses every client until its own first synchronisation.
        ATZS_NET_SVC.ATZ_SVR_NET.ATZSNSVRUp = False
        ' Finally restores the flag, because later tests share the in-process server.
        Try
            PRITEVIK_SVR_Client.InitSync()
            Assert.True(WaitFor(Function() PRITEVIK_SVR_Client.txt3777 <> ""))
        Finally
            ATZS_NET_SVC.ATZ_SVR_NET.ATZSNSVRUp = True
        End Try
        ' A closed connection reads nothing or fails, as the close reaches this side.
        Assert.Matches("^(No time received|Error receiving) from 127\.0\.0\.1", PRITEVIK_SVR_Client.txt3777)
        ' The clock log holds as many entries as before, so the refusal set no time.
        Assert.Equal(iSets, ClockSets().Length)
    End Sub

    ''' <summary>
    ''' Synchronises once with a server on loopback that answers after iDelay ms with the time
    ''' bTime (Nothing: the client's own time back), and waits for the client to take the reply.
    ''' </summary>
    Private Sub SyncWith(ByVal bTime() As Byte, ByVal iDelay As Integer)
        ' The search starts at 23777 and stays below 32768, which is as far as the client's Short
        ' port reaches.
        Dim iPort As Integer = FreePort(23777)
        Dim tFake As New TcpListener(IPAddress.Loopback, iPort)
        tFake.Start()
        Dim tAnswer As Task = Task.Run(Sub()
                                           Using sClient As Socket = tFake.AcceptSocket()
                                               Dim bReply(23) As Byte
                                               sClient.Receive(bReply)
                                               Threading.Thread.Sleep(iDelay)
                                               ' Bytes 16 to 23 of the 24-byte request get bTime,
                                               ' or the request's own bytes 8 to 15 when bTime is
                                               ' Nothing.
                                               Array.Copy(If(bTime, bReply.Skip(8).ToArray()), 0, bReply, 16, 8)
                                               sClient.Send(bReply)
                                           End Using
                                       End Sub)
        PRITEVIK_SVR_Client.CurrentATZHost = "127.0.0.1"
        PRITEVIK_SVR_Client.svrPort = iPort
        PRITEVIK_SVR_Client.txt3777 = ""
        PRITEVIK_SVR_Client.InitSync()
        ' The fake must have answered within five seconds, and stopping it frees the port.
        Assert.True(tAnswer.Wait(5000))
        tFake.Stop()
        Assert.True(WaitFor(Function() PRITEVIK_SVR_Client.txt3777 <> ""))
    End Sub

    <Fact>
    Public Sub TheTimeSetIsTheServersPlusHalfTheRoundTripAndAnEqualTimeSetsNothing()
        Dim tServer As Date = #6/15/2010 12:34:56 PM#.AddMilliseconds(990)
        ' Seconds from 1/1/2002: with a fraction of .99, subtracting 0.5 leaves .49, which CLng
        ' rounds down to the whole seconds.
        Dim lSecs As Long = CLng((tServer - #1/1/2002#).TotalSeconds - 0.5)
        ' The .99 second as a 32-bit binary fraction, 0.99 × 2^32.
        Dim lFrac As Long = CLng(0.99 * 4294967296.0)
        ' Big-endian: four bytes of seconds, then four of fraction, each cut to its low byte.
        Dim bTime() As Byte = {lSecs >> 24, lSecs >> 16, lSecs >> 8, lSecs, lFrac >> 24, lFrac >> 16, lFrac >> 8, lFrac}.Select(Function(l) CByte(l And 255)).ToArray()
        Dim iSets As Integer = ClockSets().Length
        ' A 1100 ms delay makes half the round trip about 550 ms, so the time set must lie 550 to
        ' 750 ms after the server's.
        SyncWith(bTime, 1100)
        Assert.Equal(iSets + 1, ClockSets().Length)
        Assert.InRange((Date.Parse(ClockSets().Last()) - tServer).TotalMilliseconds, 550, 750)
        ' Echoing the client's own time gives no offset, so no further clock set is recorded.
        SyncWith(Nothing, 0)
        Assert.Equal(iSets + 1, ClockSets().Length)
    End Sub
End Class
