Imports ATZ_SC_NET_SVC

''' <summary>
''' The client service's jobs: installutil and NET START / NET STOP (the stand-in runs
''' bin/ATZSCNETSVC.exe with mono-service) against part 003's ATZ server on loopback.
''' </summary>
Public Class ServiceJobs
    Inherits ClientSettingsKept
    ''' <summary>
    ''' The name given to the NET script; Net quotes it because it contains spaces.
    ''' </summary>
    Private Const ServiceName As String = "ATZ Server Client.NET"
    Private Const InstallUtil As String = "/usr/lib/mono/4.5/installutil.exe"

    ''' <summary>
    ''' Stops the service before the base class's Dispose runs, so a test that fails midway still
    ''' leaves no client service running.
    ''' </summary>
    Public Overrides Sub Dispose()
        Net("STOP")
        MyBase.Dispose()
    End Sub

    Private Function Net(ByVal sVerb As String) As String
        ' Runs the NET script from the repository's stubs folder with the verb and the quoted
        ' name, and returns what it printed; the tests look in that output for "started
        ' successfully".
        Return Run(Path.Combine(RepoRoot, "stubs", "NET"), sVerb & " """ & ServiceName & """")
    End Function

    Private Function ClientLog() As String()
        ' Today's client log in bin/Logs, named ATZSNC followed by the day, the month and the
        ' two-digit year.
        Dim sLog As String = Path.Combine(BinDir, "Logs", "ATZSNC" & Format(Now, "ddMMyy") & ".LOG")
        ' A missing log reads as no lines, so a count taken before the first write is 0 and the
        ' later waits compare against it.
        Return If(File.Exists(sLog), File.ReadAllLines(sLog), New String() {})
    End Function

    <Fact>
    Public Sub InstallWritesTheDescriptionAndAnEventAndUninstallRemovesTheDescription()
        Const ServiceKey As String = "SYSTEM\CurrentControlSet\Services\ATZ Server Client.NET"
        Const Installed As String = "Atomic Time Zone Server - Client.NET was successfully installed on"
        ' Counted before installing, so the assertion below looks for exactly one new event
        ' however many earlier runs left behind.
        Dim iEvents As Integer = EventCount(Installed)
        ' Mono's installutil takes a path that starts with "/" for an option: run it in bin/.
        Run("mono", InstallUtil & " ATZSCNETSVC.exe", BinDir)
        Assert.Equal("Synchronizes Computer Time with the ATZ Server.", GetValue(ServiceKey, "Description"))
        Assert.Equal(iEvents + 1, EventCount(Installed))
        Run("mono", InstallUtil & " /u ATZSCNETSVC.exe", BinDir)
        ' After uninstalling, the description reads as empty.
        Assert.Equal("", GetValue(ServiceKey, "Description"))
    End Sub

    <Fact>
    Public Sub FirstStartWritesTheDefaultsThenItSynchronisesAtStartAndEveryInterval()
        ' Empty settings make the first start write the defaults; the wait on ATZClientLOG shows
        ' they were written before the service is stopped.
        SetValue(SoftKey, "ATZClient", "")
        SetValue(SoftKey, "ATZClientLOG", "")
        Assert.Contains("started successfully", Net("START"))
        Assert.True(WaitFor(Function() GetValue(SoftKey, "ATZClientLOG") <> ""))
        Net("STOP")
        Assert.Equal("hostname:5:Minute/s:YES:3777", GetValue(SoftKey, "ATZClient"))
        Assert.Equal("YES", GetValue(SoftKey, "ATZClientLOG"))

        ' A one-second interval against the loopback ATZ server, so a sync at start and another a
        ' second later give at least two new log lines.
        SetValue(SoftKey, "ATZClient", "127.0.0.1:1:Second/s:YES:" & AtzServer())
        Dim iSets As Integer = ClockSets().Length
        Dim iLines As Integer = ClientLog().Length
        ' One second of slack before the start, so a clock set made in that same second still
        ' falls in range.
        Dim tStart As Date = Date.UtcNow.AddSeconds(-1)
        Net("START")
        Assert.True(WaitFor(Function() ClientLog().Length >= iLines + 2))
        Assert.EndsWith(" 127.0.0.1 ATZSN5", ClientLog().Last())
        Assert.True(WaitFor(Function() ClockSets().Length > iSets))
        ' ClockSets()(iSets) is the first set recorded after this start.
        Assert.InRange(Date.Parse(ClockSets()(iSets)), tStart, Date.UtcNow.AddSeconds(1))
    End Sub

    <Fact>
    Public Sub PauseHoldsTheSynchronisationsAndContinueReadsTheSettingsAgain()
        Const Refused As String = "while attempting to connect to ATZ Server: 127.0.0.1"
        SetValue(SoftKey, "ATZClient", "127.0.0.1:1:Second/s:YES:" & AtzServer())
        SetValue(SoftKey, "ATZClientLOG", "YES")
        Dim iLines As Integer = ClientLog().Length
        Net("START")
        Assert.True(WaitFor(Function() ClientLog().Length > iLines))
        ' The service's process id is read from its lock file in ATZ_LOCKDIR, or /tmp when that is
        ' unset, for the signals below: USR1 pauses and USR2 continues.
        Dim sPid As String = File.ReadAllText(Path.Combine(If(Environment.GetEnvironmentVariable("ATZ_LOCKDIR"), "/tmp"), "ATZ_Server_Client.NET.lock")).Trim
        Run("kill", "-USR1 " & sPid)
        ' Half a second lets a sync already under way write its log line before the count; at a
        ' one-second interval the next two seconds would otherwise add lines.
        Threading.Thread.Sleep(500)
        iLines = ClientLog().Length
        Threading.Thread.Sleep(2000)
        Assert.Equal(iLines, ClientLog().Length)
        ' A port with no server: continuing with it shows the settings were read again.
        SetValue(SoftKey, "ATZClient", "127.0.0.1:1:Second/s:YES:" & FreePort(AtzServer() + 1))
        Dim iErrors As Integer = EventCount(Refused)
        Run("kill", "-USR2 " & sPid)
        ' A new refusal event shows the service went back to syncing, with the port it read again.
        Assert.True(WaitFor(Function() EventCount(Refused) > iErrors))
    End Sub
End Class
