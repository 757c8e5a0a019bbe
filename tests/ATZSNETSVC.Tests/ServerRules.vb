Imports System.Threading

''' <summary>
''' 003's own code run in this process: the access rules, the settings reader, the protocol
''' replies, the synchronisation with an upstream and the trial.
''' </summary>
Public Class ServerRules
    Implements IDisposable
    ''' <summary>
    ''' One folder in the system temp path serves as the program folder for every test in this
    ''' class.
    ''' </summary>
    Private Shared ReadOnly TempApp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "atz003-app")).FullName

    ''' <summary>
    ''' The ATZ_SVR_NET fields are shared, so each test starts from the same values: not paused,
    ''' synced, ATZSCUsers empty, a client limit of 32767, tolerance on at 5 seconds, ATZstries at 0
    ''' and local logging off.
    ''' </summary>
    Public Sub New()
        PRITEVIK_Connect.AppPath = TempApp
        ATZ_SVR_NET.GlobalPause = False
        ATZ_SVR_NET.ATZSNSVRUp = True
        ATZ_SVR_NET.ATZSCUsers = ""
        ATZ_SVR_NET.ATZ_MClients = 32767
        ATZ_SVR_NET.SSysTime = True
        ATZ_SVR_NET.SSysTimeT = 5
        ATZ_SVR_NET.ATZstries = 0
        ATZ_SVR_NET.LocLogs = False
    End Sub

    ''' <summary>
    ''' Writes this process's settings out now, before a service started by another test reads them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' OpenSubKey gives Nothing while the key does not exist, and then there is nothing to
        ' flush.
        Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(ATZ_SVR_NET.ATZ_Soft)
        If rKey IsNot Nothing Then rKey.Flush()
    End Sub

    ''' <summary>
    ''' OnStart is protected; this subclass exposes it so a test can start the service in this
    ''' process.
    ''' </summary>
    Private Class StartableService
        Inherits ATZS_Net_Service
        Public Sub Start()
            OnStart(Nothing)
        End Sub
    End Class

    Private Sub NoListeners()
        ' Every server is stored as disabled with TCP and UDP off, so reading the settings or
        ' starting the service opens no listener.
        For Each sServer As String In {"DTS13", "NTP37", "SNTP123", "UNIX519", "ATZ3777"}
            PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, sServer, "NO:NO:NO:1")
        Next
    End Sub

    <Fact>
    Public Sub AClockJumpBeyondTheToleranceForcesANewSynchronisation()
        NoListeners()
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "Settings", "NO:59:Minute/s:NA:36")
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZDSyncH", "127.0.0.2")
        ' Tolerance on, at 5 seconds.
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "SystemTimeSecure", "1:5")
        ATZ_SVR_NET.AboutLoad = False
        ' Marked unsynchronised so that the first wait sees the start's own sync.
        ATZ_SVR_NET.ATZSNSVRUp = False
        Dim iBefore As Integer = ClockSets().Length
        Dim service As New StartableService
        service.Start()
        Try
            ' The first sync is done once the service is marked up and a new clock set is
            ' recorded.
            Assert.True(WaitFor(Function() ATZ_SVR_NET.ATZSNSVRUp AndAlso ClockSets().Length > iBefore))
            Dim iSynced As Integer = ClockSets().Length
            ' Moving followSyncD back an hour makes the service's next check see a jump far beyond
            ' the 5-second tolerance.
            ATZ_SVR_NET.followSyncD = ATZ_SVR_NET.followSyncD.AddHours(-1)
            Assert.True(WaitFor(Function() ClockSets().Length > iSynced, 5))
            ' The forced sync then finishes, leaving the service up with forcedSync cleared.
            Assert.True(WaitFor(Function() ATZ_SVR_NET.ATZSNSVRUp And Not ATZ_SVR_NET.forcedSync, 5))
        Finally
            ' The service's timer is stopped even when an assertion fails, so it does not keep
            ' syncing into later tests.
            service.SVR_TMR.Enabled = False
        End Try
    End Sub

    Private Sub UseRules(ByVal sRules As String, ByVal bBlock As Boolean)
        ' The rules are colon-separated address prefixes, read from the program folder.
        File.WriteAllText(Path.Combine(TempApp, "ATZSNIPrules.ATZ"), sRules)
        ATZ_SVR_NET.CheckB_A_IPS()
        ' True makes the list a block list and False an allow list.
        ATZ_SVR_NET.ATZSBlock = bBlock
    End Sub

    <Fact>
    Public Sub BlockListRefusesMatchingPrefixesAndEveryClientWhilePausedOrUnsynchronised()
        UseRules("10.1.:172.16.0.7", True)
        Assert.True(ATZ_SVR_NET.ATZUserDenied("10.1.2.3"))
        Assert.True(ATZ_SVR_NET.ATZUserDenied("172.16.0.7"))
        Assert.False(ATZ_SVR_NET.ATZUserDenied("10.2.1.1"))
        ATZ_SVR_NET.GlobalPause = True
        ' While paused, every client is refused, even one that is not on the block list.
        Assert.True(ATZ_SVR_NET.ATZUserDenied("10.2.1.1"))
        ATZ_SVR_NET.GlobalPause = False
        ATZ_SVR_NET.ATZSNSVRUp = False
        ' Clients are likewise refused while the server is not synchronised.
        Assert.True(ATZ_SVR_NET.ATZUserDenied("10.2.1.1"))
    End Sub

    <Fact>
    Public Sub AllowListAdmitsOnlyMatchesAndNobodyWhenEmpty()
        UseRules("10.1.", False)
        Assert.False(ATZ_SVR_NET.ATZUserDenied("10.1.2.3"))
        Assert.True(ATZ_SVR_NET.ATZUserDenied("10.2.1.1"))
        ' With no rules file, the allow list is empty and admits nobody.
        File.Delete(Path.Combine(TempApp, "ATZSNIPrules.ATZ"))
        ATZ_SVR_NET.CheckB_A_IPS()
        Assert.True(ATZ_SVR_NET.ATZUserDenied("10.1.2.3"))
    End Sub

    <Fact>
    Public Sub ARulesFileEndingInItsColonMatchesOnlyItsRules()
        UseRules("10.1.:", True)
        Assert.False(ATZ_SVR_NET.ATZUserDenied("10.2.1.1"))
        ATZ_SVR_NET.ATZSBlock = False
        Assert.True(ATZ_SVR_NET.ATZUserDenied("10.2.1.1"))
    End Sub

    <Fact>
    Public Sub ClientLimitRefusesNewAddressesButNotKnownOnes()
        ' An empty block list, so only the client limit can refuse.
        UseRules("", True)
        ATZ_SVR_NET.ATZ_MClients = 2
        Assert.False(ATZ_SVR_NET.ATZUserDenied("10.0.0.1"))
        Assert.False(ATZ_SVR_NET.ATZUserDenied("10.0.0.2"))
        ' A third new address is over the limit of 2.
        Assert.True(ATZ_SVR_NET.ATZUserDenied("10.0.0.3"))
        ' An address already admitted is let in again at the limit.
        Assert.False(ATZ_SVR_NET.ATZUserDenied("10.0.0.1"))
    End Sub

    <Fact>
    Public Sub SettingsReaderFallsBackOnBadValuesAndPicksTheRegionsServers()
        NoListeners()
        ' Random on, interval 0, the unit Hours, the zone EU and no version field.
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "Settings", "YES:0:Hours:EU")
        ' Tolerance off, with a tolerance that is not a number.
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "SystemTimeSecure", "0:x")
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZSNClients", "many")
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZDSyncH", " ptbtime1.ptb.de ")
        ' The server list file is copied into the program folder, where the reader looks for it.
        File.Copy(Path.Combine(BinDir, "PRITEVIK_ATZS5.ATZ"), Path.Combine(TempApp, "PRITEVIK_ATZS5.ATZ"), True)
        ATZ_SVR_NET.TotalTimeS = 0
        ATZ_SVR_NET.ReadATZFile()
        Assert.True(ATZ_SVR_NET.RandomSync)
        ' Interval 0 falls back to 59, and Hours counts as hours: 59 × 3600 = 212400 seconds.
        Assert.Equal(59 * 3600, ATZ_SVR_NET.SecsToWait)
        ' The missing version falls back to 36.
        Assert.Equal(36, ATZ_SVR_NET.NTPVer)
        Assert.False(ATZ_SVR_NET.SSysTime)
        ' The unreadable tolerance falls back to 5.
        Assert.Equal(5, ATZ_SVR_NET.SSysTimeT)
        Assert.Equal(100, ATZ_SVR_NET.ATZ_MClients)
        ' The unreadable client limit becomes 100 and is written back to the registry.
        Assert.Equal("100", PRITEVIK_Reg.bGetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZSNClients"))
        Assert.Equal("ptbtime1.ptb.de", ATZ_SVR_NET.TSRemoteHost)
        ' The list holds three servers for EU, and the random pick is one of them.
        Assert.Equal(3, ATZ_SVR_NET.ATZ_Count)
        ATZ_SVR_NET.GrabRandom()
        Assert.EndsWith(" EU", ATZ_SVR_NET.TSRemoteName)
    End Sub

    <Fact>
    Public Sub NtpRepliesFollowTheRequestsVersion()
        ' Bound to a free loopback port, where SendNTP123 is told to send.
        Using udpClient As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            udpClient.Client.ReceiveTimeout = 2000
            ' A fresh, unbound socket is all SendNTP123 needs to send from.
            ATZ_SVR_NET.udp123S = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ATZ_SVR_NET.ATZSvrSync = {127, 0, 0, 2}
            ATZ_SVR_NET.ATZStratum = 3
            Dim request(47) As Byte
            ' The reply's first byte follows the request's: 27 gives 28, and below 35 gives 36.
            request(0) = 27
            For ix As Integer = 40 To 47
                ' Bytes 40 to 47 are the request's transmit timestamp, filled with 40 to 47 so
                ' that the echo can be recognised.
                request(ix) = CByte(ix)
            Next
            Dim remoteEP As New IPEndPoint(IPAddress.Any, 0)
            ATZ_SVR_NET.SendNTP123(request, ATZ_SVR_NET.GrabTime(), udpClient.Client.LocalEndPoint)
            Dim reply() As Byte = udpClient.Receive(remoteEP)
            Assert.Equal(28, reply(0))
            ' For this request, reply bytes 12 to 15 hold ATZSvrSync.
            Assert.Equal(New Byte() {127, 0, 0, 2}, reply.Skip(12).Take(4))
            ' The reply echoes the request's transmit timestamp in bytes 24 to 31, the NTP
            ' originate field.
            Assert.Equal(request.Skip(40), reply.Skip(24).Take(8))
            request(0) = 35
            ' With this first byte and byte 24 set, bytes 12 to 15 hold the letters ATZS instead.
            request(24) = 9
            ATZ_SVR_NET.SendNTP123(request, ATZ_SVR_NET.GrabTime(), udpClient.Client.LocalEndPoint)
            reply = udpClient.Receive(remoteEP)
            Assert.Equal(36, reply(0))
            Assert.Equal("ATZS", Text.Encoding.ASCII.GetString(reply, 12, 4))
            Assert.Equal(request.Skip(40), reply.Skip(24).Take(8))
            ATZ_SVR_NET.udp123S.Close()
        End Using
    End Sub

    <Fact>
    Public Sub NtpRequestsArrivingTogetherEachGetTheirOwnReply()
        ' An empty block list, so every sender is admitted.
        UseRules("", True)
        ATZ_SVR_NET.ATZLogs = True
        ATZ_SVR_NET.prt123 = 21123
        ' Opens the listener on port 21123, set just above.
        ATZ_SVR_NET.udp123Start()
        Using udpClient As New UdpClient(AddressFamily.InterNetwork)
            udpClient.Client.ReceiveTimeout = 2000
            Dim request(47) As Byte
            For ix As Integer = 1 To 20
                ' The last transmit-timestamp byte numbers each request from 1 to 20, and the
                ' reply echoes it at byte 31.
                request(47) = CByte(ix)
                udpClient.Send(request, 48, New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), 21123))
            Next
            Dim echoed As New HashSet(Of Byte)
            For ix As Integer = 1 To 20
                echoed.Add(udpClient.Receive(New IPEndPoint(IPAddress.Any, 0))(31))
            Next
            ATZ_SVR_NET.UDP123Stop()
            ATZ_SVR_NET.ATZLogs = False
            ' Twenty different echoed numbers: every request got a reply of its own.
            Assert.Equal(20, echoed.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AtzRequestsWithoutTheHeaderGetNoReply()
        Using udpClient As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            udpClient.Client.ReceiveTimeout = 1000
            ATZ_SVR_NET.udp3777s = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim request() As Byte = ATZRequest()
            ' Overwrites a header byte, so the request no longer carries the header.
            request(3) = 88
            ATZ_SVR_NET.sendATZRequest(request, ATZ_SVR_NET.udp3777s, False, udpClient.Client.LocalEndPoint)
            ' No reply arrives, so the receive times out after 1000 ms with a SocketException.
            Assert.Throws(Of SocketException)(Function() udpClient.Receive(New IPEndPoint(IPAddress.Any, 0)))
            ATZ_SVR_NET.udp3777s.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TimestampsHoldEveryMillisecondOfASecond()
        Dim tEnd As Date = Date.UtcNow.AddMilliseconds(1100)
        ' Seconds since 1900 before the loop; over the 1.1-second loop the stamps' seconds may run
        ' up to 2 past it.
        Dim since1900 As Long = DateDiff("s", #1/1/1900#, Date.UtcNow)
        Do
            Dim stamp() As Byte = ATZ_SVR_NET.GrabTime()
            ATZ_SVR_NET.GrabATZST()
            ' Bytes 4 to 7 are the fraction of a second in units of 1/2^32, and times 1000 over
            ' 2^32 gives milliseconds: 2147483648 gives 500.
            Dim fraction As Double = ((CDbl(stamp(4)) * 256 + stamp(5)) * 256 + stamp(6)) * 256 + stamp(7)
            ' ATZ_SentS from GrabATZST must match those milliseconds within 1, checked across more
            ' than a full second of samples.
            Assert.InRange(CInt(ATZ_SVR_NET.ATZ_SentS), Int(fraction * 1000 / 4294967296.0) - 1, Int(fraction * 1000 / 4294967296.0) + 1)
            Assert.InRange(((CLng(stamp(0)) * 256 + stamp(1)) * 256 + stamp(2)) * 256 + stamp(3) - since1900, 0, 2)
        Loop While Date.UtcNow < tEnd
    End Sub

    ''' <summary>
    ''' Runs one synchronisation on its own thread, as SyncATZNow does, and returns the times the
    ''' SetSystemTime stand-in was asked to set during it.
    ''' </summary>
    Private Function SyncOnce(ByVal sProtocol As String, ByVal sHost As String) As String()
        Dim iBefore As Integer = ClockSets().Length
        ' The protocol is chosen by its port number, 123 or 37 in these tests.
        ATZ_SVR_NET.ATZDSP = sProtocol
        ATZ_SVR_NET.TSRemoteHost = sHost
        ATZ_SVR_NET.RandomSync = False
        ' Started and then joined at once: the sync runs on a thread of its own while the test
        ' waits for it.
        ATZ_SVR_NET.ATZ_SyncThread = New Thread(AddressOf ATZ_SVR_NET.SyncATZSVR)
        ATZ_SVR_NET.ATZ_SyncThread.Start()
        ATZ_SVR_NET.ATZ_SyncThread.Join()
        ' Only the sets recorded during this sync.
        Return ClockSets().Skip(iBefore).ToArray()
    End Function

    ''' <summary>
    ''' An NTP server on 127.0.0.3 whose clock runs iAhead seconds ahead of this machine's.
    ''' </summary>
    Private Function NtpServerAhead(ByVal iAhead As Integer, ByVal iReplies As Integer) As Thread
        Return NtpServer(Function()
                             ' Adds iAhead to the big-endian seconds in bytes 0 to 3 and writes
                             ' them back, leaving the fraction bytes as they were; seconds ending
                             ' in byte 255 plus 3 carry into byte 2.
                             Dim stamp() As Byte = ATZ_SVR_NET.GrabTime()
                             Dim seconds As Long = ((CLng(stamp(0)) * 256 + stamp(1)) * 256 + stamp(2)) * 256 + stamp(3) + iAhead
                             For iByte As Integer = 0 To 3
                                 stamp(iByte) = CByte((seconds >> (8 * (3 - iByte))) And 255)
                             Next
                             Return stamp
                         End Function, iReplies)
    End Function

    ''' <summary>
    ''' An NTP server on 127.0.0.3 that answers iReplies requests with the timestamp stamp gives,
    ''' each iDelay milliseconds after it came.
    ''' </summary>
    Private Function NtpServer(ByVal stamp As Func(Of Byte()), ByVal iReplies As Integer, Optional ByVal iDelay As Integer = 0) As Thread
        ' Bound before the thread starts, so a request sent straight away is not lost.
        Dim server As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.3"), 123))
        Dim serve As New Thread(Sub()
                                    For ix As Integer = 1 To iReplies
                                        Dim clientEP As New IPEndPoint(IPAddress.Any, 0)
                                        Dim request() As Byte = server.Receive(clientEP)
                                        Dim reply(47) As Byte
                                        reply(0) = 28
                                        ' The first byte is the reply to a 27 request, and byte 1,
                                        ' the stratum field, is 2.
                                        reply(1) = 2
                                        Array.Copy(request, 40, reply, 24, 8)
                                        Dim stampNow() As Byte = stamp()
                                        ' The same stamp fills the receive and transmit
                                        ' timestamps, so the upstream shows no processing time.
                                        Array.Copy(stampNow, 0, reply, 32, 8)
                                        Array.Copy(stampNow, 0, reply, 40, 8)
                                        ' The delay lengthens the round trip that the client
                                        ' measures.
                                        Thread.Sleep(iDelay)
                                        server.Send(reply, 48, clientEP)
                                    Next
                                    ' Closed after the set number of replies, which frees port 123
                                    ' for the next test.
                                    server.Close()
                                End Sub)
        serve.Start()
        Return serve
    End Function

    <Fact>
    Public Sub NtpSyncSetsTheClockToTheUpstreamsTime()
        Dim serve As Thread = NtpServerAhead(3, 1)
        Dim sets() As String = SyncOnce("123", "127.0.0.3")
        serve.Join()
        Assert.Single(sets)
        ' 3 seconds ahead is within the 5-second tolerance, so the single set lands 1 to 3.5
        ' seconds ahead of now.
        Assert.InRange((Date.Parse(sets(0)) - Date.UtcNow).TotalSeconds, 1, 3.5)
        Assert.True(ATZ_SVR_NET.ATZSNSVRUp)
    End Sub

    <Fact>
    Public Sub NtpSyncAddsHalfTheRoundTripToTheUpstreamsTransmitTime()
        ' Tolerance off, because the upstream below runs 5 to 15 seconds ahead, beyond the 5
        ' seconds set in New.
        ATZ_SVR_NET.SSysTime = False
        ' The upstream answers 600 ms after the request came, with a transmit time 100.1 ms past
        ' a second ending in 5.
        Dim seconds As Long = (DateDiff("s", #1/1/1900#, Date.UtcNow) \ 10) * 10 + 15
        Dim serve As Thread = NtpServer(Function() New Byte() {CByte(seconds >> 24 And 255), CByte(seconds >> 16 And 255), CByte(seconds >> 8 And 255), CByte(seconds And 255), &H19, &HA0, &H27, &HBD}, 1, 600)
        Dim sets() As String = SyncOnce("123", "127.0.0.3")
        serve.Join()
        Assert.Single(sets)
        Dim setTo As Date = Date.ParseExact(sets(0), "yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        ' About 100 ms plus half of the round trip of at least 600 ms is expected, near 400 ms;
        ' the range 350 to 850 allows for scheduling.
        Assert.InRange((setTo - #1/1/1900#).TotalMilliseconds - seconds * 1000, 100 + 250, 100 + 750)
    End Sub

    <Fact>
    Public Sub AnUpstreamBeyondTheToleranceSetsTheClockOnlyWhenASecondSampleAgrees()
        Dim serve As Thread = NtpServerAhead(60, 2)
        ' The first sample, 60 seconds ahead, is over the tolerance: nothing is set, and
        ' forcedSync is raised.
        Assert.Empty(SyncOnce("123", "127.0.0.3"))
        Assert.True(ATZ_SVR_NET.forcedSync)
        ' A second sample that agrees with the first is set.
        Dim sets() As String = SyncOnce("123", "127.0.0.3")
        serve.Join()
        Assert.Single(sets)
        Assert.InRange((Date.Parse(sets(0)) - Date.UtcNow).TotalSeconds, 58, 61)
    End Sub

    <Fact>
    Public Sub TimeProtocolSyncSetsTheClockAndLogsIt()
        ' Local logging on, so the sync is written to today's ATZSNSync log in the program folder.
        ATZ_SVR_NET.LocLogs = True
        Dim timeServer As New TcpListener(IPAddress.Parse("127.0.0.2"), 37)
        timeServer.Start()
        Dim serve As New Thread(Sub()
                                    Using client As Socket = timeServer.AcceptSocket()
                                        ' Four big-endian bytes of seconds since 1900, 2 seconds
                                        ' ahead.
                                        Dim seconds As Long = DateDiff("s", #1/1/1900#, Date.UtcNow) + 2
                                        client.Send({CByte(seconds >> 24 And 255), CByte(seconds >> 16 And 255), CByte(seconds >> 8 And 255), CByte(seconds And 255)})
                                    End Using
                                End Sub)
        serve.Start()
        Dim sets() As String = SyncOnce("37", "127.0.0.2")
        serve.Join()
        timeServer.Stop()
        Assert.Single(sets)
        ' The Time protocol gives whole seconds only, so the set lands 0 to 2.5 seconds ahead.
        Assert.InRange((Date.Parse(sets(0)) - Date.UtcNow).TotalSeconds, 0, 2.5)
        Assert.Contains("127.0.0.2 Time/37", File.ReadAllText(Path.Combine(TempApp, "Logs", "ATZSNSync" & Format(Now, "ddMMyy") & ".LOG")))
    End Sub

    <Fact>
    Public Sub TheLicenceServerRefusesCodesSoTheTrialRunsOut()
        ' The licence server is looked for on loopback, where codes are refused.
        PRITEVIK_Reg.bSetRegValue(ATZ_SVR_NET.ATZ_Soft, "ATZServer", "127.0.0.1")
        ' A trial file begun 16 days ago, holding a stored code.
        File.WriteAllLines(Path.Combine(TempApp, "PRITEVIK_ATZSN.REG"), {Format(Now.AddDays(-16), "yyyy-MM-dd"), "STORED-CODE"})
        ATZ_SVR_NET.AboutLoad = False
        PRITEVIK_Register.AppFileRW()
        ' The stored code is dropped, and the trial counts 16 days, past the 15 a new trial gets,
        ' which sets AboutLoad.
        Assert.Equal("", PRITEVIK_Register.Reg_CodeK)
        Assert.Equal(16, PRITEVIK_Register.DEMODays)
        Assert.True(ATZ_SVR_NET.AboutLoad)
        ' A refused code leaves nothing stored and the day count as it was.
        Assert.Equal("DENIED", PRITEVIK_Register.RegisterCode("ABCD-1234"))
        Assert.Equal("", PRITEVIK_Register.Reg_CodeK)
        Assert.Equal(16, PRITEVIK_Register.DEMODays)
        ' Without the file, a new trial starts today: 0 days used, ending 15 days on.
        File.Delete(Path.Combine(TempApp, "PRITEVIK_ATZSN.REG"))
        PRITEVIK_Register.AppFileRW()
        Assert.Equal(0, PRITEVIK_Register.DEMODays)
        Assert.Equal(Today.AddDays(15), PRITEVIK_Register.DEMOFin)
    End Sub
End Class
