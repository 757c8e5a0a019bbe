<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests of 003 share: the service's registry key, the NET and
''' installutil commands, and what the stand-ins record.
''' </summary>
Module TestSupport
    Public Const ServiceName As String = "ATZ Server.NET Service"
    Public Const SoftKey As String = "Software\Atomic Time Zone Server"

    ''' <summary>
    ''' Removes every setting, the trial file, the IP rules and the logs, as before a first run.
    ''' </summary>
    Public Sub FreshInstall()
        If Directory.Exists(StoreDir(SoftKey)) Then Directory.Delete(StoreDir(SoftKey), True)
        For Each sFile As String In {"PRITEVIK_ATZSN.REG", "ATZSNIPrules.ATZ"}
            File.Delete(Path.Combine(BinDir, sFile))
        Next
        If Directory.Exists(Path.Combine(BinDir, "Logs")) Then Directory.Delete(Path.Combine(BinDir, "Logs"), True)
    End Sub

    ''' <summary>
    ''' Settings that point the server at the local upstream on 127.0.0.2 and the PRITEVIK server
    ''' stand-in on this machine.
    ''' </summary>
    Public Sub UseLocalUpstream()
        SetSetting("Settings", "NO:59:Minute/s:NA:36")
        SetSetting("ATZDSyncH", "127.0.0.2")
        SetSetting("ATZServer", "127.0.0.1")
    End Sub

    ''' <summary>
    ''' Mono's registry reads each key once per process and writes the whole key back later, so
    ''' the tests read and write the settings in its store under /etc/mono/registry, where the
    ''' service, another process, finds them.
    ''' </summary>
    Private Function StoreDir(ByVal sKey As String) As String
        Return Path.Combine(If(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "/etc/mono/registry"), "LocalMachine", sKey.ToLowerInvariant.Replace("\", "/"))
    End Function

    Public Function StoredValue(ByVal sKey As String, ByVal sName As String) As String
        Dim sFile As String = Path.Combine(StoreDir(sKey), "values.xml")
        If Not File.Exists(sFile) Then Return Nothing
        Try
            Dim xValue As XElement = XDocument.Load(sFile).Root.Elements("value").FirstOrDefault(Function(x) x.Attribute("name").Value = sName)
            Return If(xValue Is Nothing, Nothing, xValue.Value)
        Catch ex As Xml.XmlException
            ' Read while the service was writing it: not there yet.
            Return Nothing
        End Try
    End Function

    Public Sub SetSetting(ByVal sName As String, ByVal sValue As String)
        Dim sFile As String = Path.Combine(StoreDir(SoftKey), "values.xml")
        Directory.CreateDirectory(StoreDir(SoftKey))
        Dim xStore As XDocument = If(File.Exists(sFile), XDocument.Load(sFile), New XDocument(New XElement("values")))
        xStore.Root.Elements("value").Where(Function(x) x.Attribute("name").Value = sName).Remove()
        xStore.Root.Add(New XElement("value", New XAttribute("name", sName), New XAttribute("type", "string"), sValue))
        xStore.Save(sFile)
    End Sub

    Public Function Net(ByVal sVerb As String) As String
        Return Run(Path.Combine(RepoRoot, "stubs", "NET"), sVerb & " """ & ServiceName & """")
    End Function

    Public Function LockFile() As String
        Return Path.Combine(If(Environment.GetEnvironmentVariable("ATZ_LOCKDIR"), "/tmp"), ServiceName.Replace(" ", "_") & ".lock")
    End Function

    Public Function ServiceRunning() As Boolean
        If Not File.Exists(LockFile) Then Return False
        Try
            Return Not Process.GetProcessById(CInt(File.ReadAllText(LockFile).Trim)).HasExited
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    Public Function TodaysLog(ByVal sPrefix As String) As String
        Dim sLog As String = Path.Combine(BinDir, "Logs", sPrefix & Format(Now, "ddMMyy") & ".LOG")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>
    ''' Sends one TCP request and returns every byte of the answer; no bytes when refused.
    ''' </summary>
    Public Function AskTcp(ByVal iPort As Integer, Optional ByVal bRequest() As Byte = Nothing) As Byte()
        Using tClient As New TcpClient("localhost", iPort)
            tClient.ReceiveTimeout = 3000
            Dim tStream As NetworkStream = tClient.GetStream()
            If bRequest IsNot Nothing Then tStream.Write(bRequest, 0, bRequest.Length)
            Dim mAnswer As New MemoryStream
            Try
                tStream.CopyTo(mAnswer)
            Catch ex As IOException
            End Try
            Return mAnswer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Sends one datagram to the address the UDP listeners bind (the first of this host's name)
    ''' and returns the answer, or Nothing when none comes.
    ''' </summary>
    Public Function AskUdp(ByVal iPort As Integer, ByVal bRequest() As Byte) As Byte()
        Using uClient As New UdpClient(AddressFamily.InterNetwork)
            uClient.Client.ReceiveTimeout = 2000
            uClient.Send(bRequest, bRequest.Length, New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), iPort))
            Dim remoteEP As New IPEndPoint(IPAddress.Any, 0)
            Try
                Return uClient.Receive(remoteEP)
            Catch ex As SocketException
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' A 24-byte ATZ client request: "ATZC", version 5, "UTC", then the client's time.
    ''' </summary>
    Public Function ATZRequest() As Byte()
        Dim bReq(23) As Byte
        Text.Encoding.ASCII.GetBytes("ATZC5UTC").CopyTo(bReq, 0)
        bReq(4) = 5
        For ix As Integer = 8 To 15
            bReq(ix) = CByte(ix)
        Next
        Return bReq
    End Function
End Module
