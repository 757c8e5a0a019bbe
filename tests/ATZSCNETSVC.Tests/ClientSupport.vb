Imports Reg = ATZS_NET_SVC.PRITEVIK_Reg

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests of the client (002, and 005 which links this file) share: part 003's ATZ server
''' run in this process on loopback, the client's registry settings, and what the stand-ins record.
''' </summary>
Module ClientSupport
    Public Const SoftKey As String = "Software\Atomic Time Zone"
    Public Const RunKey As String = "SOFTWARE\MICROSOFT\WINDOWS\CURRENTVERSION\RUN"
    Private iServerPort As Integer

    ''' <summary>
    ''' Port of 003's ATZ TCP server, started once in this process on a free port as a synchronised
    ''' server with no rules and no client limit serves.
    ''' </summary>
    Public Function AtzServer() As Integer
        If iServerPort = 0 Then
            iServerPort = FreePort(13777)
            ATZS_NET_SVC.ATZ_SVR_NET.prt3777 = iServerPort
            ATZS_NET_SVC.ATZ_SVR_NET.ATZSNSVRUp = True
            ATZS_NET_SVC.ATZ_SVR_NET.ATZSBlock = True
            ATZS_NET_SVC.ATZ_SVR_NET.ATZ_MClients = 32767
            ATZS_NET_SVC.ATZ_SVR_NET.LoadATZServers("ATZ", True)
            WaitFor(Function()
                        Try
                            Using New TcpClient("127.0.0.1", iServerPort)
                            End Using
                            Return True
                        Catch ex As SocketException
                            Return False
                        End Try
                    End Function)
        End If
        Return iServerPort
    End Function

    ''' <summary>
    ''' The first free port from iFrom on, below 32768 since the client keeps its port in a Short.
    ''' </summary>
    Public Function FreePort(ByVal iFrom As Integer) As Integer
        While Not PortFree(iFrom)
            iFrom += 1
        End While
        Return iFrom
    End Function

    Public Function PortFree(ByVal iPort As Integer) As Boolean
        Try
            Dim tProbe As New TcpListener(IPAddress.Any, iPort)
            tProbe.Start()
            tProbe.Stop()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Function EventCount(ByVal sText As String) As Integer
        If Not EventLog.Exists("Application") Then Return 0
        Do
            Try
                Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().Count(Function(e) e.Message.Contains(sText))
            Catch ex As NullReferenceException
                ' Mono's file event log fails on an entry the service is still writing: read again.
                Threading.Thread.Sleep(50)
            End Try
        Loop
    End Function

End Module

''' <summary>
''' Keeps the registry values the client reads and writes as they were before each test. When
''' none are set, it keeps the event log in a folder of its own (Mono's default log keeps nothing)
''' and the clock settings in a file of its own, which this process and the services it starts share.
''' The registry goes through PRITEVIK_Reg, which closes each key: Mono's Registry.GetValue and
''' SetValue leave keys open, so other processes' writes go unseen and their own go out late.
''' </summary>
Public MustInherit Class ClientSettingsKept
    Implements IDisposable
    Private ReadOnly kept As New Dictionary(Of String, String)

    Protected Sub New()
        If Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE") Is Nothing Then
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), "atz-eventlog"))
        End If
        If Environment.GetEnvironmentVariable("ATZ_SETTIME_LOG") Is Nothing Then
            Environment.SetEnvironmentVariable("ATZ_SETTIME_LOG", Path.Combine(Path.GetTempPath(), "ATZ_SetSystemTime_client.log"))
        End If
        For Each sName As String In {"ATZClient", "ATZClientLOG", "ATZSCSecondary"}
            kept(SoftKey & "|" & sName) = Reg.bGetRegValue(SoftKey, sName)
        Next
        kept(RunKey & "|Atomic Time Zone Server - Client.NET") = Reg.bGetRegValue(RunKey, "Atomic Time Zone Server - Client.NET")
    End Sub

    ''' <summary>
    ''' Writes sData, or deletes the value when sData is "".
    ''' </summary>
    Public Shared Sub SetValue(ByVal sKey As String, ByVal sName As String, ByVal sData As String)
        If sData = "" Then Reg.DeleteValue(sKey, sName) Else Reg.bSetRegValue(sKey, sName, sData)
    End Sub

    Public Shared Function GetValue(ByVal sKey As String, ByVal sName As String) As String
        Return Reg.bGetRegValue(sKey, sName)
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each kv As KeyValuePair(Of String, String) In kept
            SetValue(kv.Key.Split("|"c)(0), kv.Key.Split("|"c)(1), kv.Value)
        Next
    End Sub
End Class
