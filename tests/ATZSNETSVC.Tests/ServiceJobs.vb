''' <summary>
''' The service's jobs as a user runs them: installutil, then NET START / NET STOP (the stand-in
''' runs bin/ATZS_NET_SVC.exe with mono-service), against chrony on 127.0.0.2 and the PRITEVIK
''' server stand-in on this machine.
''' </summary>
Public Class ServiceJobs
    Implements IDisposable

    ''' <summary>
    ''' Stops any service left running and wipes the stored settings, trial file, IP rules and logs.
    ''' xUnit builds a new instance for each test, so every test starts with no service and no
    ''' settings.
    ''' </summary>
    Public Sub New()
        Net("STOP")
        FreshInstall()
    End Sub

    ''' <summary>
    ''' Does the same after each test, so a service the test started does not keep ports 37, 519 or
    ''' 3777 open, or leave settings behind, for the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Net("STOP")
        FreshInstall()
    End Sub

    ''' <summary>
    ''' Returns how many clock sets were logged before START, which is also the index of the first
    ''' set this start makes. For example, with three lines already logged it returns 3, and
    ''' ClockSets()(3) is the new set.
    ''' </summary>
    Private Function SyncedStart() As Integer
        UseLocalUpstream()
        ' Counted before START so that a set made while the service is starting is not counted
        ' among the old ones.
        Dim iSets As Integer = ClockSets().Length
        Assert.Contains("started successfully", Net("START"))
        Assert.True(WaitFor(Function() ClockSets().Length > iSets), "no synchronisation")
        Return iSets
    End Function

    <Fact>
    Public Sub InstallWritesTheDescriptionAndUninstallRemovesIt()
        Const ServiceKey As String = "SYSTEM\CurrentControlSet\Services\ATZ Server.NET Service"
        Dim installUtil As String = "/usr/lib/mono/4.5/installutil.exe"
        ' BinDir is the working directory so installutil finds ATZS_NET_SVC.exe by its bare name.
        Run("mono", installUtil & " ATZS_NET_SVC.exe", BinDir)
        Assert.Equal("Atomic Time Zone Server.NET Services for Atomic Time.", StoredValue(ServiceKey, "Description"))
        ' Takes the newest Application entry as the install message, so nothing else may log
        ' between the install and this line.
        Dim installed As EventLogEntry = New EventLog("Application").Entries.Cast(Of EventLogEntry)().Last()
        Assert.StartsWith("ATZ Server.NET was successfully installed on", installed.Message)
        Run("mono", installUtil & " /u ATZS_NET_SVC.exe", BinDir)
        ' StoredValue gives Nothing both when values.xml is gone and when the name is missing from
        ' it.
        Assert.Null(StoredValue(ServiceKey, "Description"))
    End Sub

    <Fact>
    Public Sub FirstStartWritesDefaultsAndRefusesClientsUntilSynchronised()
        ' UseLocalUpstream is not called, so the store is empty and the service must write its own
        ' defaults.
        Net("START")
        ' Waits for ATZSNClients before reading the other defaults; StoredValue returns Nothing
        ' while the file is half written.
        Assert.True(WaitFor(Function() StoredValue(SoftKey, "ATZSNClients") IsNot Nothing))
        Assert.Equal("YES:59:Minutes/s:NA:36", StoredValue(SoftKey, "Settings"))
        Assert.Equal("YES:YES:NO:3777", StoredValue(SoftKey, "ATZ3777"))
        ' The listeners start once the defaults are written. The default list is random and names
        ' no reachable host, so no synchronisation comes.
        Assert.True(WaitFor(Function() NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.GetActiveTcpListeners.Count(Function(l) l.Address.Equals(IPAddress.Any) And (l.Port = 37 Or l.Port = 3777)) = 2))
        ' The connection is accepted but closed or timed out with no data. AskTcp then gives an
        ' empty array; a refused connection would throw instead.
        Assert.Empty(AskTcp(37))
        Assert.Empty(AskTcp(3777, ATZRequest()))
    End Sub

    <Fact>
    Public Sub StartSynchronisesWithTheUpstreamAndLogsIt()
        ' SyncedStart asserts that one set came, so indexing ClockSets at iSets cannot run past
        ' its end.
        Dim iSets As Integer = SyncedStart()
        Dim setTo As Date = Date.Parse(ClockSets()(iSets))
        ' The time set must be within 5 s before or 1 s after the moment it is checked.
        Assert.InRange((setTo - Date.UtcNow).TotalSeconds, -5, 1)
        Assert.True(WaitFor(Function() TodaysLog("ATZSNSync").Contains("127.0.0.2 NTP/UDP")))
    End Sub

    <Fact>
    Public Sub ServesEveryEnabledTransportAndLogsTheRequests()
        ' Every transport is written before START, so the service reads them all as it starts.
        SetSetting("DTS13", "YES:YES:YES:13")
        SetSetting("NTP37", "YES:YES:YES:37")
        SetSetting("SNTP123", "YES:NO:YES:123")
        SetSetting("UNIX519", "YES:YES:YES:519")
        SetSetting("ATZ3777", "YES:YES:YES:3777")
        SetSetting("UseJulian", "YES")
        SetSetting("EnableLogging", "YES")
        SyncedStart()
        Dim julian As String = Text.Encoding.ASCII.GetString(AskTcp(13))
        ' The daytime answer sits between newlines: a five-digit day number, date and time, the
        ' UTC(ATZS) marker and a closing asterisk.
        Assert.Matches("^\n\d{5} \d\d-\d\d-\d\d \d\d:\d\d:\d\d \d\d 0 0 +\d+\.0 UTC\(ATZS\) \*\n$", julian)
        Assert.NotNull(AskUdp(13, {0}))
        ' Seconds from 1900 to now in UTC, the count the time protocol on port 37 sends as four
        ' big-endian bytes.
        Dim since1900 As Long = DateDiff("s", #1/1/1900#, Date.UtcNow)
        Assert.InRange(BigEndian(AskTcp(37)) - since1900, -2, 2)
        Assert.InRange(BigEndian(AskUdp(37, {0})) - since1900, -2, 2)
        ' Port 519 counts from 1970, so the 2208988800 seconds from 1900 to 1970 are subtracted
        ' before comparing within ±2 s.
        Assert.InRange(BigEndian(AskTcp(519)) - (since1900 - 2208988800L), -2, 2)
        Assert.InRange(BigEndian(AskUdp(519, {0})) - (since1900 - 2208988800L), -2, 2)
        ' A 48-byte NTP packet. First byte 27 (0x1B) is leap indicator 0, version 3, mode 3
        ' (client); the reply's 28 is the same with mode 4 (server).
        Dim ntpRequest(47) As Byte
        ntpRequest(0) = 27
        Dim ntpReply() As Byte = AskUdp(123, ntpRequest)
        Assert.Equal(48, ntpReply.Length)
        Assert.Equal(28, ntpReply(0))
        ' Bytes 40–43 are the whole seconds of the NTP transmit timestamp, counted from 1900.
        Assert.InRange(BigEndian(ntpReply.Skip(40).Take(4).ToArray()) - since1900, -2, 2)
        ' Each ATZ reply, over TCP and over UDP, is 24 bytes long, starts with "ATZS" and echoes
        ' bytes 8–15 of the request (the client's time).
        For Each atzReply As Byte() In {AskTcp(3777, ATZRequest()), AskUdp(3777, ATZRequest())}
            Assert.Equal(24, atzReply.Length)
            Assert.Equal("ATZS", Text.Encoding.ASCII.GetString(atzReply, 0, 4))
            Assert.Equal(ATZRequest().Skip(8).Take(8), atzReply.Skip(8).Take(8))
        Next
        ' The ATZ requests are logged before they are answered.
        Assert.True(WaitFor(Function() TodaysLog("ATZSN").Contains(" 3777 ATZ Server Client UDP")))
        Assert.Contains(" 3777 ATZ Server Client TCP", TodaysLog("ATZSN"))
    End Sub

    <Fact>
    Public Sub ClientsThatResetBeforeTheirRequestLeaveTheServiceServing()
        SetSetting("NTP37", "YES:YES:NO:37")
        SetSetting("ATZ3777", "YES:YES:NO:3777")
        SyncedStart()
        ' At once, before the service reads the client's address, then while it waits for the request.
        For Each iWait As Integer In {0, 500}
            For Each iPort As Integer In {37, 3777}
                Dim tClient As New TcpClient("localhost", iPort)
                Threading.Thread.Sleep(iWait)
                ' Linger on with a zero timeout makes Close send a reset instead of an orderly
                ' close.
                tClient.Client.LingerState = New LingerOption(True, 0)
                tClient.Client.Close()
            Next
        Next
        Threading.Thread.Sleep(500)
        ' One full 24-byte ATZ exchange after the four resets shows the listener is still serving.
        Assert.Equal(24, AskTcp(3777, ATZRequest()).Length)
    End Sub

    <Fact>
    Public Sub PauseRefusesContinueReloadsTheRulesAndStopClosesTheListeners()
        SetSetting("NTP37", "YES:YES:NO:37")
        SyncedStart()
        ' The lock file holds the service's process id, the target of the signals below.
        Dim pid As String = File.ReadAllText(LockFile).Trim
        Assert.True(WaitFor(Function() AskTcp(37).Length = 4))
        ' USR1 pauses the service: port 37 still connects but answers nothing.
        Run("kill", "-USR1 " & pid)
        Assert.True(WaitFor(Function() AskTcp(37).Length = 0))
        ' A rule for "10.9." does not match loopback, so after USR2 continues and rereads the
        ' rules, port 37 answers again with 4 bytes.
        File.WriteAllText(Path.Combine(BinDir, "ATZSNIPrules.ATZ"), "10.9.")
        Run("kill", "-USR2 " & pid)
        Assert.True(WaitFor(Function() AskTcp(37).Length = 4))
        ' With "127." the rule matches loopback. USR1 then USR2 makes the service reread the
        ' rules, and the test expects port 37 to stay silent.
        File.WriteAllText(Path.Combine(BinDir, "ATZSNIPrules.ATZ"), "127.")
        Run("kill", "-USR1 " & pid)
        Run("kill", "-USR2 " & pid)
        Assert.True(WaitFor(Function() AskTcp(37).Length = 0))
        Net("STOP")
        For Each iPort As Integer In {37, 519, 3777}
            ' After STOP nothing listens on these ports, so constructing the client throws.
            Assert.Throws(Of SocketException)(Function() New TcpClient("localhost", iPort))
        Next
    End Sub

    <Fact>
    Public Sub SignsInWithThePritevikServerOnceAfterTheFirstSynchronisation()
        Dim sLog As String = Environment.GetEnvironmentVariable("ATZ_PRITEVIK_LOG")
        ' Lines already in the login log are counted first so that only lines from this start are
        ' judged.
        Dim iBefore As Integer = If(File.Exists(sLog), File.ReadAllLines(sLog).Length, 0)
        SyncedStart()
        Assert.True(WaitFor(Function() File.Exists(sLog) AndAlso File.ReadAllLines(sLog).Length > iBefore))
        ' Three seconds give a second sign-in time to appear, which Assert.Single would then
        ' catch.
        Threading.Thread.Sleep(3000)
        Dim logins() As String = File.ReadAllLines(sLog).Skip(iBefore).ToArray()
        Assert.Single(logins)
        Assert.StartsWith("LOGIN " & Dns.GetHostName & " ", logins(0))
    End Sub

    <Fact>
    Public Sub TheTrialsEndStopsTheService()
        ' A first line dated 15 days back puts today at the end of the trial, so the service stops
        ' itself after START.
        File.WriteAllLines(Path.Combine(BinDir, "PRITEVIK_ATZSN.REG"), {Format(Now.AddDays(-15), "yyyy-MM-dd"), "SOME-CODE"})
        UseLocalUpstream()
        Net("START")
        Assert.True(WaitFor(Function() Not ServiceRunning()))
    End Sub

    <Fact>
    Public Sub StopsItselfWhileGalravoRuns()
        Dim galravo As String = Path.Combine(Path.GetTempPath(), "GALRAVO")
        ' A copy of sleep named GALRAVO gives a running process with that name for 30 seconds.
        File.Copy("/bin/sleep", galravo, True)
        Using fakeGui As Process = Process.Start(galravo, "30")
            UseLocalUpstream()
            Net("START")
            Assert.True(WaitFor(Function() Not ServiceRunning()))
            ' Killed inside the Using block so the process does not outlive the test.
            fakeGui.Kill()
        End Using
    End Sub

    Private Function BigEndian(ByVal bFour() As Byte) As Long
        ' CLng comes first so that byte 0 × 256³ is done in Long and cannot overflow Integer. For
        ' example, {0, 0, 1, 2} gives 258.
        Return ((CLng(bFour(0)) * 256 + bFour(1)) * 256 + bFour(2)) * 256 + bFour(3)
    End Function
End Class
