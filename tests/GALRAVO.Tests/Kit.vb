Imports GALRAVO
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' What the tests share: settings for a run on test ports (21013, 21037, 21123, 21519, 23777)
''' with an upstream chrony of their own on 127.0.0.12, the registry put back afterwards, a message
''' loop pump, clicks on controls and an answerer that presses the first button of every message box
''' and keeps its text.
''' </summary>
Friend Module Kit
    ''' <summary>
    ''' The directory of the assembly that holds the main window; the log, the chrony files, the
    ''' trial file and the rules file all go here, next to the program under test.
    ''' </summary>
    Friend ReadOnly Bin As String = IO.Path.GetDirectoryName(GetType(ATZ_Server_Netf).Assembly.Location)
    ''' <summary>
    ''' Begin hands this path to the program through ATZ_SETTIME_LOG, and SetTimeCount counts its
    ''' lines. Synced therefore treats a growth of exactly one line as one sync.
    ''' </summary>
    Friend ReadOnly SetTimeLog As String = IO.Path.Combine(Bin, "settime.log")
    ''' <summary>
    ''' The first address that the machine's own name resolves to. AskUdp sends to this address and
    ''' not to loopback.
    ''' </summary>
    Friend ReadOnly Host As IPAddress = Dns.Resolve(Dns.GetHostName()).AddressList(0)
    ''' <summary>
    ''' The texts of the answered message boxes, in the order they appeared. Begin clears the list,
    ''' and the tests read its last or single entry.
    ''' </summary>
    Friend Boxes As New List(Of String)
    ''' <summary>
    ''' Every value under ATZ_Soft as it was found by Begin. Finish deletes the test's values and
    ''' writes these back.
    ''' </summary>
    Private Saved As Dictionary(Of String, Object)
    ''' <summary>
    ''' The Run value as it was before the test. When it was absent, this is Nothing and Finish
    ''' deletes the value instead of restoring it.
    ''' </summary>
    Private SavedRun As Object
    ''' <summary>
    ''' Finish removes the empty keys above the Run value only when this was False at Begin.
    ''' </summary>
    Private RunKeyExisted As Boolean
    ''' <summary>A message box is answered only by a timer of the thread that shows it.</summary>
    <ThreadStatic> Private Answerer As Timer
    ''' <summary>
    ''' The chronyd process started by Begin. Finish kills it, and a Nothing here makes Finish
    ''' return before any restoring.
    ''' </summary>
    Private Upstream As Process

    ''' <summary>
    ''' Must run before StartWindow. It points the program at the log, starts the upstream, swaps
    ''' the registry values for a fixed test set, writes the trial start and drops the rules file.
    ''' Passing Nothing or Date.MinValue gives today as the trial start.
    ''' </summary>
    Friend Sub Begin(Optional ByVal trialStart As Date = Nothing)
        Environment.SetEnvironmentVariable("ATZ_SETTIME_LOG", SetTimeLog)
        ' Because the field is ThreadStatic, the timer is made once per thread. Later calls on the
        ' same thread reuse it and add no second handler.
        If Answerer Is Nothing Then
            Answerer = New Timer With {.Interval = 50}
            AddHandler Answerer.Tick, AddressOf Answer
            Answerer.Start()
        End If
        ' A chrony of the tests' own on 127.0.0.12, so other users of the machine's upstream can't
        ' make it drop requests.
        Dim dir As String = IO.Path.Combine(Bin, "chrony")
        IO.Directory.CreateDirectory(dir)
        File.WriteAllLines(IO.Path.Combine(dir, "chrony.conf"), New String() {"bindaddress 127.0.0.12", "port 123",
            "local stratum 8", "allow 127.0.0.0/8", "cmdport 0", "driftfile " & dir & "/drift", "pidfile " & dir & "/chronyd.pid"})
        ' The stale pid file is deleted so that the wait below can only see the file of the new
        ' daemon.
        File.Delete(IO.Path.Combine(dir, "chronyd.pid"))
        ' With -d the daemon stays in the foreground, so this handle is the daemon itself and Kill
        ' stops it. With -x it leaves the system clock alone.
        Upstream = Process.Start(New ProcessStartInfo("chronyd", "-d -x -f " & dir & "/chrony.conf") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Waits at most 2 s for the pid file. The result is ignored, so a slow start does not fail
        ' here.
        Pump(Function() File.Exists(IO.Path.Combine(dir, "chronyd.pid")), 2000)
        Boxes.Clear()
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(ATZ_SVR_NET.ATZ_Soft)
            ' ToDictionary copies the values before the loop below deletes them, so the deletion
            ' does not disturb the enumeration of Saved.
            Saved = k.GetValueNames().ToDictionary(Function(n) n, Function(n) k.GetValue(n))
            For Each n As String In Saved.Keys : k.DeleteValue(n) : Next
            ' The ports match the test ports: NTP37 ends in 21037, which RuleTests asks over TCP.
            ' The tests trace two values: "NO:59:Minute/s:NA:36" becomes "…:EU:36" after a region
            ' change, and "1:5" becomes "0:9" once the system-time box is cleared and 9 is
            ' entered.
            For Each v As String() In New String()() {
                    New String() {"Settings", "NO:59:Minute/s:NA:36"}, New String() {"ATZDSyncH", "127.0.0.12"},
                    New String() {"ATZServer", "127.0.0.3"}, New String() {"SystemTimeSecure", "1:5"},
                    New String() {"DTS13", "YES:YES:YES:21013"}, New String() {"NTP37", "YES:YES:YES:21037"},
                    New String() {"SNTP123", "YES:NO:YES:21123"}, New String() {"UNIX519", "YES:YES:NO:21519"},
                    New String() {"ATZ3777", "YES:YES:NO:23777"}, New String() {"ATZSNColor", "Blue"},
                    New String() {"EnableLogging", "YES"}, New String() {"EnableLocLogs", "YES"},
                    New String() {"ATZFWRules", "Block"}, New String() {"UseJulian", "YES"}}
                k.SetValue(v(0), v(1))
            Next
        End Using
        ' Read before the program runs, so that Finish can tell whether the Run key was made
        ' during the test.
        RunKeyExisted = Registry.LocalMachine.OpenSubKey(ATZ_SVR_NET.SURegistry) IsNot Nothing
        SavedRun = Registry.LocalMachine.OpenSubKey(ATZ_SVR_NET.SURegistry)?.GetValue(ATZ_SVR_NET.ATZ_Root)
        If trialStart = Nothing Then trialStart = Today
        ' The trial file holds the start date as yyyy-MM-dd, followed by an empty line. A
        ' RuleTests test counts its non-blank lines.
        File.WriteAllLines(IO.Path.Combine(Bin, "PRITEVIK_ATZSN.REG"), New String() {Format(trialStart, "yyyy-MM-dd"), ""})
        File.Delete(IO.Path.Combine(Bin, "ATZSNIPrules.ATZ"))
        Fresh()
    End Sub

    ''' <summary>The module as at a new start of the program: ReadATZFile only ever sets these.</summary>
    Friend Sub Fresh()
        ATZ_SVR_NET.TotalTimeS = 0 : ATZ_SVR_NET.ATZSvrInfo = "" : ATZ_SVR_NET.ATZSNSVRUp = False
        ATZ_SVR_NET.forcedSync = False : ATZ_SVR_NET.ATZstries = 0 : ATZ_SVR_NET.AboutLoad = False
        ATZ_SVR_NET.lABT = Nothing : ATZ_SVR_NET.LastSyncM = "" : ATZ_SVR_NET.ATZSNColor = ""
        For Each f As String In {"s13e", "s13t", "s13u", "s37e", "s37t", "s37u", "s123e", "s123u", "s519e", "s519t",
                                 "s519u", "s3777e", "s3777t", "s3777u", "RunStartup", "RunatStart", "OpenMinned", "ATZSBlock"}
            ' These are shared fields, so the target is Nothing. GetField finds only public
            ' fields, and a name that is not found makes this call throw.
            GetType(ATZ_SVR_NET).GetField(f).SetValue(Nothing, False)
        Next
        For Each f As String In {"Total13T", "Total13U", "Total37T", "Total37U", "Total123U", "Total519T", "Total519U", "Total3777T", "Total3777U"}
            GetType(ATZ_SVR_NET).GetField(f).SetValue(Nothing, 0)
        Next
    End Sub

    ''' <summary>Opens the main window as the program does and waits for its first synchronisation.</summary>
    Friend Function StartWindow() As ATZ_Server_Netf
        Dim f As New ATZ_Server_Netf
        f.Show()
        ' Show runs the window's startup. The wait lasts up to 3 s for ATZSNSVRUp, and then for
        ' the first sync thread to end.
        Pump(Function() ATZ_SVR_NET.ATZSNSVRUp, 3000)
        SyncDone()
        Return f
    End Function

    ''' <summary>
    ''' Counts the log lines before act and after its sync has ended. The result is True only for
    ''' exactly one new line: 4 before and 5 after gives True, while 4 and 4, or 4 and 6, give
    ''' False.
    ''' </summary>
    Friend Function Synced(ByVal act As Action) As Boolean
        Dim n As Integer = SetTimeCount()
        act()
        SyncDone()
        Return SetTimeCount() = n + 1
    End Function

    Friend Sub Finish(ByVal f As ATZ_Server_Netf)
        ' Stopping the servers before Close frees the test ports for the next test.
        If f IsNot Nothing AndAlso Not f.IsDisposed Then f.StopAllATZServers() : f.Close()
        ' ToList takes a copy, because closing a form changes OpenForms during the loop.
        For Each o As Form In Application.OpenForms.Cast(Of Form).ToList : o.Close() : Next
        SyncDone()
        If Upstream Is Nothing Then Exit Sub
        Upstream.Kill()
        Upstream.WaitForExit()
        Upstream = Nothing
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(ATZ_SVR_NET.ATZ_Soft)
            ' Deleting every value first also removes values the test or the program added that
            ' were not in Saved.
            For Each n As String In k.GetValueNames() : k.DeleteValue(n) : Next
            For Each p As KeyValuePair(Of String, Object) In Saved : k.SetValue(p.Key, p.Value) : Next
        End Using
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(ATZ_SVR_NET.SURegistry, True)
            If k Is Nothing Then Exit Sub
            ' DeleteValue with False does not throw when the value is already gone.
            If SavedRun Is Nothing Then k.DeleteValue(ATZ_SVR_NET.ATZ_Root, False) Else k.SetValue(ATZ_SVR_NET.ATZ_Root, SavedRun)
        End Using
        ' The keys that the program made on its way to the Run value go again, when they hold nothing.
        For Each p As String In {ATZ_SVR_NET.SURegistry, "SOFTWARE\MICROSOFT\WINDOWS\CURRENTVERSION", "SOFTWARE\MICROSOFT\WINDOWS", "SOFTWARE\MICROSOFT"}
            ' When the Run key already existed, none of these keys was made by the test, so
            ' nothing is removed.
            If RunKeyExisted Then Exit For
            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(p)
                ' Walks upward from the Run key and stops at the first key that holds anything, so
                ' DeleteSubKey only meets empty keys.
                If k.ValueCount > 0 OrElse k.SubKeyCount > 0 Then Exit For
            End Using
            Registry.LocalMachine.DeleteSubKey(p)
        Next
    End Sub

    ''' <summary>
    ''' Checks done first and then every 10 ms or so, processing window messages in between, so that
    ''' forms and the Answerer timer run on this thread. It returns True as soon as done holds, and
    ''' False once ms have passed.
    ''' </summary>
    Friend Function Pump(ByVal done As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim until As Date = Now.AddMilliseconds(ms)
        Do
            If done() Then Return True
            Application.DoEvents() : Threading.Thread.Sleep(10)
        Loop Until Now > until
        Return False
    End Function

    ''' <summary>A new sync must wait for the last one: its thread closes the shared socket at its end.</summary>
    Friend Sub SyncDone()
        ' A Nothing thread counts as finished, which covers the case where no sync has started
        ' yet.
        Pump(Function() ATZ_SVR_NET.ATZ_SyncThread Is Nothing OrElse Not ATZ_SVR_NET.ATZ_SyncThread.IsAlive, 3000)
    End Sub

    Friend Function SetTimeCount() As Integer
        ' A missing log means no time has been set yet.
        If Not File.Exists(SetTimeLog) Then Return 0
        Return File.ReadAllLines(SetTimeLog).Length
    End Function

    Friend Sub Raise(ByVal c As Object, ByVal name As String, ByVal e As EventArgs)
        ' Calls a protected On… method by reflection, picking the overload by the exact type of e.
        ' A MouseEventArgs therefore selects OnMouseDown(MouseEventArgs). The message loop is then
        ' run once so that follow-up work happens.
        c.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance, Nothing, New Type() {e.GetType()}, Nothing).Invoke(c, New Object() {e})
        Application.DoEvents()
    End Sub

    Friend Sub Click(ByVal c As Control)
        Raise(c, "OnClick", EventArgs.Empty)
    End Sub

    Friend Sub Enter(ByVal c As Control)
        ' Chr(13) is the Enter key.
        Raise(c, "OnKeyPress", New KeyPressEventArgs(Chr(13)))
    End Sub

    Friend Function OpenForm(Of T As Form)() As T
        ' Waits up to 2 s. The result is Nothing when no form of type T appeared.
        Pump(Function() Application.OpenForms.OfType(Of T).Any, 2000)
        Return Application.OpenForms.OfType(Of T).FirstOrDefault
    End Function

    ''' <summary>The answer of a TCP server, or Nothing when the port refuses or closes.</summary>
    Friend Function AskTcp(ByVal port As Integer) As Byte()
        Try
            Using c As New TcpClient("127.0.0.1", port)
                c.ReceiveTimeout = 2000
                Dim b(63) As Byte
                ' Sends nothing and reads up to 64 bytes, so only a server that speaks first gives
                ' an answer.
                Dim n As Integer = c.GetStream.Read(b, 0, 64)
                If n = 0 Then Return Nothing
                ' Trims the buffer to the bytes read: a 4-byte answer gives an array of length 4.
                ReDim Preserve b(n - 1)
                Return b
            End Using
        Catch ex As Exception
            ' A refused connection, a read timeout after 2 s, or any other failure all give
            ' Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>The answer of a TCP server that may still be starting.</summary>
    Friend Function Serving(ByVal port As Integer) As Byte()
        Dim r As Byte() = Nothing
        ' Keeps asking for up to 1.5 s. r holds the last try, so it is Nothing when every try
        ' failed.
        Pump(Function()
                 r = AskTcp(port)
                 Return r IsNot Nothing
             End Function, 1500)
        Return r
    End Function

    Friend Function AskUdp(ByVal port As Integer, ByVal req() As Byte) As Byte()
        Using u As New UdpClient()
            u.Client.ReceiveTimeout = 1500
            u.Send(req, req.Length, New IPEndPoint(Host, port))
            Dim r As Byte() = Nothing
            ' The blocking Receive runs on its own thread so that this thread can keep processing
            ' window messages while it waits. The 1.5 s timeout ends that thread before the 2 s
            ' pump gives up.
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  ' A timeout or any other error is swallowed, which
                                                  ' leaves r as Nothing.
                                                  r = u.Receive(New IPEndPoint(IPAddress.Any, 0))
                                              Catch ex As Exception
                                              End Try
                                          End Sub)
            t.Start()
            Pump(Function() Not t.IsAlive, 2000)
            Return r
        End Using
    End Function

    ''' <summary>
    ''' On each 50 ms tick, finds message boxes by type name, records their text and presses their
    ''' first button, reading both through private fields of that form.
    ''' </summary>
    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "MessageBoxForm" Then
                Dim fl As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                Boxes.Add(CStr(f.GetType.GetField("msgbox_text", fl).GetValue(f)))
                CType(f.GetType.GetField("buttons", fl).GetValue(f), Button())(0).PerformClick()
            End If
        Next
    End Sub
End Module
