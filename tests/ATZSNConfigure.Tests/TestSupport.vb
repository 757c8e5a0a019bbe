Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ATZSN_Configure

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests of 004 share. Each test starts from the service installed and stopped, every
''' server off and the upstream on this machine, with a lock folder of its own and stubs/ on PATH
''' for the NET stand-in; at its end the service is stopped and the registry put back.
''' </summary>
Public MustInherit Class WindowTest
    Implements IDisposable

    Public Const ServiceName As String = "ATZ Server.NET Service"
    Public Const SoftKey As String = "Software\Atomic Time Zone Server"
    Public Const ServiceKey As String = "SYSTEM\CurrentControlSet\Services\ATZ Server.NET Service"
    Public Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    Private ReadOnly saved As New Dictionary(Of String, Dictionary(Of String, Object))
    ' The trial files and the logs that the window and the service write.
    Private ReadOnly made As String() = {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PRITEVIK_ATZSN.REG"),
        Path.Combine(RepoRoot, "bin", "PRITEVIK_ATZSN.REG"), Path.Combine(RepoRoot, "bin", "Logs")}

    Public Sub New()
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Path.Combine(RepoRoot, "stubs")) Then
            Environment.SetEnvironmentVariable("PATH", Path.Combine(RepoRoot, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))
            Environment.SetEnvironmentVariable("ATZ_LOCKDIR", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "atz004-tests")).FullName)
        End If
        made = made.Where(Function(sMade) Not File.Exists(sMade) AndAlso Not Directory.Exists(sMade)).ToArray
        ' xunit runs a shadow copy: the program's folder is where the tests were built.
        PRITEVIK_Reg.appPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        For Each sKey As String In {SoftKey, ServiceKey}
            saved(sKey) = New Dictionary(Of String, Object)
            Using rKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
                For Each sName As String In rKey.GetValueNames
                    saved(sKey)(sName) = rKey.GetValue(sName)
                Next
            End Using
        Next
        SetValues(ServiceKey, "Description", "Atomic Time Zone Server.NET Services for Atomic Time.")
        SetValues(SoftKey, "Settings", "NO:59:Minute/s:NA:36", "ATZDSyncH", "127.0.0.2", "ATZServer", "127.0.0.1",
                  "EnableLogging", "NO", "DTS13", "NO:NO:NO:13", "NTP37", "NO:NO:NO:37", "SNTP123", "NO:NO:NO:123",
                  "UNIX519", "NO:NO:NO:519", "ATZ3777", "NO:NO:NO:3777")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Net("STOP")
        For Each sMade As String In made
            If Directory.Exists(sMade) Then Directory.Delete(sMade, True) Else File.Delete(sMade)
        Next
        For Each sKey As String In saved.Keys
            Using rKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
                For Each sName As String In rKey.GetValueNames
                    If Not saved(sKey).ContainsKey(sName) Then rKey.DeleteValue(sName)
                Next
                For Each kv As KeyValuePair(Of String, Object) In saved(sKey)
                    rKey.SetValue(kv.Key, kv.Value)
                Next
            End Using
        Next
    End Sub

    Public Shared Sub SetValues(ByVal sKey As String, ByVal ParamArray nameValue() As String)
        Using rKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
            For ix As Integer = 0 To UBound(nameValue) Step 2
                If nameValue(ix + 1) Is Nothing Then rKey.DeleteValue(nameValue(ix), False) Else rKey.SetValue(nameValue(ix), nameValue(ix + 1))
            Next
        End Using
    End Sub

    Public Shared Function Soft(ByVal sName As String) As String
        Return PRITEVIK_Reg.bGetRegValue(SoftKey, sName)
    End Function

    ''' <summary>
    ''' NET START waits on until the service has counted its start in the registry: Mono writes a
    ''' key's whole file at each change, and a process that reads it meanwhile finds it empty.
    ''' </summary>
    Public Shared Function Net(ByVal sVerb As String) As String
        Dim sUses As String = Soft("ATZSVRUses")
        Dim sOut As String = Run("NET", sVerb & " """ & ServiceName & """")
        If sVerb = "START" Then WaitFor(Function() Not {"", sUses}.Contains(Soft("ATZSVRUses")))
        Return sOut
    End Function

    Public Shared Function ServiceRunning() As Boolean
        Try
            Process.GetProcessById(CInt(File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("ATZ_LOCKDIR"), ServiceName.Replace(" ", "_") & ".lock")).Trim))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function WaitFor(ByVal bCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Dim tEnd As Date = Date.UtcNow.AddSeconds(iSeconds)
        Do Until bCheck() OrElse Date.UtcNow > tEnd
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
        Return bCheck()
    End Function

    ''' <summary>
    ''' What a key or a click on a link raises, as the window gets it from the user.
    ''' </summary>
    Public Shared Sub Raise(ByVal ctl As Control, ByVal sOn As String, ByVal e As EventArgs)
        ctl.GetType.GetMethod(sOn, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ctl, {e})
    End Sub

    ''' <summary>
    ''' The answer of a TCP server on this machine; "" when it refuses or closes at once.
    ''' </summary>
    Public Shared Function TcpAnswer(ByVal iPort As Integer) As String
        Try
            Using tClient As New TcpClient("127.0.0.1", iPort)
                tClient.ReceiveTimeout = 3000
                Return New StreamReader(tClient.GetStream).ReadToEnd
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Opens the window on a thread of its own, as the program does, and runs the job on it. Each
    ''' message box is answered with the next of the answers (then No, or OK where that is all it
    ''' offers) and its text is returned. The window is closed at the end.
    ''' </summary>
    Public Shared Function WithWindow(ByVal job As Action(Of ATZ_SVR_NET_Config), ByVal ParamArray answers() As DialogResult) As List(Of String)
        Dim asked As New List(Of String)
        Dim failure As Exception = Nothing
        Dim uiThread As New Threading.Thread(
            Sub()
                Dim queue As New Queue(Of DialogResult)(answers)
                Dim answerer As New Timer With {.Interval = 200}
                AddHandler answerer.Tick,
                    Sub()
                        For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToArray
                            asked.Add(CStr(box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                            box.DialogResult = If(queue.Count > 0, queue.Dequeue, DialogResult.No)
                        Next
                    End Sub
                answerer.Start()
                Try
                    Using frm As New ATZ_SVR_NET_Config
                        frm.Show()
                        ' Xvfb has no window manager to activate the window once it is up.
                        Raise(frm, "OnActivated", EventArgs.Empty)
                        WaitFor(Function() False, 1)
                        job(frm)
                        If Not frm.IsDisposed Then frm.Close()
                    End Using
                Catch ex As Exception
                    failure = ex
                End Try
                answerer.Dispose()
            End Sub)
        uiThread.SetApartmentState(Threading.ApartmentState.STA)
        uiThread.Start()
        uiThread.Join()
        If failure IsNot Nothing Then Throw New Exception("in the window: " & failure.ToString)
        Return asked
    End Function

    ''' <summary>
    ''' WithWindow while NET finds no service program, so that a start fails. A window still
    ''' waiting after 90 seconds fails the test, once a start that works has let it go on.
    ''' </summary>
    Public Shared Function WithFailingStarts(ByVal job As Action(Of ATZ_SVR_NET_Config), ByVal ParamArray answers() As DialogResult) As List(Of String)
        Environment.SetEnvironmentVariable("ATZ_BIN", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "atz004-nobin")).FullName)
        Dim tWindow As Task(Of List(Of String)) = Task.Run(Function() WithWindow(job, answers))
        Dim bDone As Boolean = tWindow.Wait(90000)
        Environment.SetEnvironmentVariable("ATZ_BIN", Nothing)
        If Not bDone Then Net("START") : tWindow.Wait(30000)
        Assert.True(bDone, "the window was still waiting for the service")
        Return tWindow.Result
    End Function
End Class
