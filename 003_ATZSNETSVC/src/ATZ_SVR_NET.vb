' Serves the current time over several small protocols and keeps the local clock set from an
' upstream server, sharing state through module fields. LoadATZServers starts each listener: TCP
' ones run an accept loop on a dedicated thread and hand each connection to the thread pool, while
' UDP ones chain asynchronous receives. Every request passes ATZUserDenied before a reply is
' built. SyncATZSVR queries one upstream host by SNTP or the Time protocol, and its callbacks
' apply the answer with SetSystemTime only within the drift rules, then set ATZSNSVRUp, which
' serving requires. ReadATZFile loads the servers, rules, ports and interval that these paths
' read.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Permissions
Imports System.Text
Imports Microsoft.Win32
Imports System.IO
Imports System.Configuration.Install
Imports System.Runtime.InteropServices

Module ATZ_SVR_NET
    'All Main Registry Keys
    Public Const ATZ_Root As String = "Atomic Time Zone Server.NET"
    ''' <summary>
    ''' Registry path under which ReadATZFile reads every settings value and writes defaults for any
    ''' that are missing.
    ''' </summary>
    Public Const ATZ_Soft As String = "Software" & "\" & "Atomic Time Zone Server"
    ''' <summary>
    ''' The per-machine Run key. ReadATZFile deletes the ATZ_Root value from it whenever that value
    ''' is present.
    ''' </summary>
    Public Const SURegistry As String = "SOFTWARE\MICROSOFT\WINDOWS\CURRENTVERSION\RUN"
    'GlobalPause = ATZ Pauses all Service Traffic if this is true.

    Public Stopping As Boolean
    ''' <summary>
    ''' While True, ATZUserDenied refuses every request on every protocol before any address rule is
    ''' looked at.
    ''' </summary>
    Public GlobalPause As Boolean
    ''' <summary>
    ''' Upstream servers read from the data file, filled from index 0 in file order. TotalTimeS
    ''' holds the last used index, not the count.
    ''' </summary>
    Public ATZ_Svrs() As ATZ_Servers = New ATZ_Servers(149) {}
    ''' <summary>
    ''' Indices into ATZ_Svrs of the servers whose name ends in GlobalTZCode. CalcRandR fills it
    ''' from slot 1 upward, so slot 0 is never written by it.
    ''' </summary>
    Private ATZ_Regions() As Short = New Short(149) {}
    ''' <summary>
    ''' Chooses the protocol SyncATZSVR uses: "123" for SNTP over UDP, "37" for the Time protocol
    ''' over TCP. Any other value is reset to "123" by the next sync attempt.
    ''' </summary>
    Public ATZDSP As String = "123"
    Public TotalTimeS As Short
    Public ATZ_Count As Short
    Public PRITEVIKSyncC As Integer
    ''' <summary>
    ''' Set True only after a sync is accepted, and set False when two out-of-tolerance samples
    ''' disagree. While it is False, ATZUserDenied refuses all clients.
    ''' </summary>
    Public ATZSNSVRUp As Boolean
    Public forcedSync As Boolean
    Public ATZSBlock As Boolean
    Public LocLogs As Boolean
    Public ATZFWRules As String
    ''' <summary>
    ''' Upper bound of ATZFWSpl as set by CheckB_A_IPS, so the filter loop visits every entry,
    ''' including the empty one after a trailing colon.
    ''' </summary>
    Public ATZFIPNum As Short
    Public ATZFWSpl() As String
    Public ATZSVRUpTime As String
    'Counts Number of System Synchronizations since last reboot.
    Public ATZstries As Short
    Public ATZSync1D As DateTime
    Public ATZSync2D As DateTime
    ''' <summary>
    ''' Colon-terminated list of the distinct client addresses seen. Two clients give "x:y:", whose
    ''' Split has a trailing empty entry, so its UBound equals the number of stored addresses.
    ''' </summary>
    Public ATZSCUsers As String
    Public ATZSvrInfo As String
    Public AboutLoad As Boolean
    Public ATZLogs As Boolean
    Public RunatStart As Boolean
    Public RunStartup As Boolean
    Public OpenMinned As Boolean
    Public SSysTime As Boolean
    ''' <summary>
    ''' Drift tolerance in seconds. A server time further than this from the local clock, in either
    ''' direction, is not applied until two samples agree within it.
    ''' </summary>
    Public SSysTimeT As Integer
    Public gcSVR As Short
    'Server Section to Remote Time Server
    Public TSRemoteHost As String
    Public TSRemoteName As String
    Public ATZHostName As String
    Dim TimeStat As Short
    Public followSyncD As DateTime

    Public ATZ_SyncThread As Thread
    Public ATZ_MClients As Integer
    Public ATZ_TimeS As DateTime
    Public ATZ_SentD As Double
    Public ATZ_SentS As String
    Public ATZ_Uses As Integer
    'sATZ is the Socket used to Send/Receive Date from Remote Server.
    Public sATZcs As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
    ''' <summary>
    ''' Outgoing 48-byte SNTP request. newNTP below receives the 48-byte reply at the same offsets.
    ''' </summary>
    Private NTPData(47) As Byte
    Private newNTP(47) As Byte
    ''' <summary>
    ''' Passed ByRef to EndReceiveFrom by the sync callbacks, so after a reply it holds the sender's
    ''' endpoint. IsNTPReplyFrom compares it with the server that was queried.
    ''' </summary>
    Private RemIPE As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
    Private INByte37(3) As Byte
    Public svrStamp As String
    ''' <summary>
    ''' The four sync timestamps in milliseconds since the 1900 epoch, set by GoMilli in the order
    ''' OnUDPReceive calls it. RootDelay and RootOffset are derived from them.
    ''' </summary>
    Private SvrRecv As Double
    Private SvrTran As Double
    Private LocRecv As Double
    Private LocTran As Double
    Private RootDelay As Double
    Private RootOffset As Double
    Public ATZDSyncH As String
    '================================
    Public SyncV As Integer
    ''' <summary>
    ''' Sync interval in seconds from CalcIntC. After a rejected or failed sync the code places
    ''' SecsWaited 3 or 10 below this, and an accepted two-sample check sets SecsWaited back to 0.
    ''' </summary>
    Public SecsToWait As Integer
    Public SecsWaited As Integer
    Public SecStr As String
    Public GlobalTZCode As String
    Public UseJulian As Boolean
    Public ATZStratum As Short
    Public RandomSync As Boolean
    Public LastSyncM As String
    '*****************************************************************
    Public prt123 As Short
    ''' <summary>
    ''' Listening ports, taken from the fourth field of each protocol's registry value. On first run
    ''' they are set to 123, 13, 37, 3777 and 519.
    ''' </summary>
    Public prt13 As Short
    Public prt37 As Short
    Public prt3777 As Short
    Public prt519 As Short
    '*****************************************************************
    Public Total13T As Integer
    Public Total13U As Integer
    Public Total37T As Integer
    Public Total37U As Integer
    Public Total123U As Integer
    Public Total519T As Integer
    Public Total519U As Integer
    Public Total3777T As Integer
    Public Total3777U As Integer
    Public l13IP As String
    Public l37IP As String
    Public l123IP As String
    Public l519IP As String
    Public l3777IP As String
    ''' <summary>
    ''' The e, t and u suffixes follow the first three fields of each protocol's registry value:
    ''' enabled, TCP and UDP.
    ''' </summary>
    Public s123u As Boolean
    Public s37t As Boolean
    Public s37u As Boolean
    Public s13u As Boolean
    Public s13t As Boolean
    Public s3777t As Boolean
    Public s3777u As Boolean
    Public s519t As Boolean
    Public s519u As Boolean
    Public s123e As Boolean
    Public s37e As Boolean
    Public s13e As Boolean
    Public s3777e As Boolean
    Public s519e As Boolean
    Public udp123S As Socket
    ''' <summary>
    ''' GrabTime stamp taken right after the last clock update. SendNTP123 serves it as the
    ''' reference timestamp in bytes 16-23.
    ''' </summary>
    Public LastNTP(7) As Byte
    ''' <summary>
    ''' Transmit stamp of the last SNTP request. It must match the reply's originate field and is
    ''' used as the local send time.
    ''' </summary>
    Public TransMTS(7) As Byte
    Public RecSNTP(7) As Byte
    ''' <summary>
    ''' Overwritten by every GoMilli call with bytes 4-7, the fraction, of the timestamp it parsed.
    ''' </summary>
    Public LastFra(3) As Byte
    ''' <summary>
    ''' Octets of the upstream server's IPv4 address from the last SNTP reply. SendNTP123 serves
    ''' them as the reference ID to version-3 clients.
    ''' </summary>
    Public ATZSvrSync(3) As Byte
    Public NTPVer As Short
    Public tmrNow As Integer
    ''' <summary>
    ''' Each listener buffer holds 4097 bytes. Every UDP listener reposts its receive into a buffer
    ''' right after a datagram arrives, so handlers copy a request out before reposting.
    ''' </summary>
    Dim udp123b(4096) As Byte
    Public tcp3777s As TcpListener
    Public tcp3777c As Socket
    Public tcp3777T As Thread
    Public udp3777s As Socket
    Public udp3777c As Socket
    Dim udp3777b(4096) As Byte
    Public tcp13s As TcpListener
    Public tcp13c As Socket
    Public tcp13T As Thread
    Public udp13s As Socket
    Public udp13c As Socket
    Dim udp13b(4096) As Byte
    Public tcp37s As TcpListener
    Public tcp37c As Socket
    Public tcp37T As Thread
    Public udp37s As Socket
    Public udp37c As Socket
    Dim udp37b(4096) As Byte
    Public tcp519s As TcpListener
    Public tcp519c As Socket
    Public tcp519T As Thread
    Public udp519s As Socket
    Public udp519c As Socket
    Dim udp519b(4096) As Byte

    ''' <summary>
    ''' The structure is passed ByRef, so its fields are read in their declared order. The values
    ''' given are UTC.
    ''' </summary>
    Public Declare Function SetSystemTime Lib "KERNEL32.DLL" (ByRef lpSystemTime As SYSTEMTIME) As Integer

    ''' <summary>
    ''' Returns True to refuse. Order: a global pause, then a server not yet synced, then address
    ''' rules, then the client limit. Each rule entry is a prefix compared character by character,
    ''' so an entry without a trailing dot also matches longer octets that start the same way.
    ''' </summary>
    Public Function ATZUserDenied(ByVal thisIP As String) As Boolean
        'If thisIP is in our Blocked Array then deny access or just return false.
        If GlobalPause Then Return True
        If ATZSNSVRUp = False Then Return True
        Dim ixB As Short
        Dim bAllowed As Boolean
        Try
            If ATZFWRules <> "" Then
                For ixB = 0 To ATZFIPNum
                    ' The empty entry after a closing colon matches no address.
                    If ATZFWSpl(ixB) <> "" And Left(ATZFWSpl(ixB), Len(ATZFWSpl(ixB))) = Left(thisIP, Len(ATZFWSpl(ixB))) Then
                        ' With ATZSBlock True the rules are a block list and the first match
                        ' refuses. Otherwise they are an allow list, and a match only records
                        ' permission.
                        If ATZSBlock Then
                            Return True
                        Else
                            bAllowed = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while reading the rules refuses the request.
            Return True
        End Try
        ' In allow-list mode an address that matched no entry is refused. This also holds when the
        ' rule file is empty, because then the loop never runs.
        If ATZSBlock = False And bAllowed = False Then Return True
        ' 32767 turns the client limit off. With a limit of 100, once ATZSCUsers holds 100
        ' addresses its UBound is 100, so a new address is refused and is not added.
        If ATZ_MClients <> 32767 Then
            'Server is protected against over use.
            If ATZSCUsers = "" Then ATZSCUsers = thisIP & ":"
            Dim sinx() As String = Split(ATZSCUsers, ":")
            If InStr(1, ATZSCUsers, thisIP) = 0 Then
                If UBound(sinx) >= ATZ_MClients Then
                    Return True
                Else
                    ATZSCUsers = ATZSCUsers & thisIP & ":"
                End If
            ElseIf UBound(sinx) >= ATZ_MClients + 1 Then
                Return True
            End If
        End If
        Return False
    End Function
#Region "UNIX_Protocol_TCP_UDP_Ports"
    ''' <summary>
    ''' Runs on its own thread from LoadATZServers. The loop ends only when AcceptSocket throws,
    ''' which happens when StopATZServers stops the listener.
    ''' </summary>
    Public Sub Unix_TCP_Start()
        '' Requires System.Net.Sockets
        tcp519s = New TcpListener(prt519)
        Try
            tcp519s.Start()
            While 1
                tcp519c = tcp519s.AcceptSocket()
                '' A TCPRequest thread will handle the request, while main thread goes
                '' back to accept other requests.
                ThreadPool.QueueUserWorkItem(AddressOf Unix_TCPRequest, tcp519c)
            End While
        Catch ex As Exception
            ' A stop sets Stopping, so the exception from the stopped listener is not logged as a
            ' start failure.
            If ATZ_SVR_NET.Stopping = False Then
                PRITEVIK_Reg.WriteToEventLog("Unable to Start TCP Unix Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Nothing is read from the connection: an allowed client is sent the time as soon as it is
    ''' accepted.
    ''' </summary>
    Private Sub Unix_TCPRequest(ByVal client As Object)
        Dim sClient As Socket = CType(client, Socket)
        Try
            Dim sUIP As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString()
            l519IP = sUIP

            If ATZUserDenied(sUIP) Then
                sClient.Close()
                Exit Sub
            End If
            If ATZLogs = True Then
                ATZWLOG("Unix", sUIP, prt519, 4, "UnixTime", "TCP")
            End If
            SendUnixRequest(sClient, True, sClient.RemoteEndPoint)
        Catch ex As Exception
            ' The client reset the connection before it was answered.
            sClient.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Replies with the seconds since 1970 as four big-endian bytes, closing a TCP socket
    ''' afterwards or sending one datagram from udp519s. Example: 1000000000 is 3B9ACA00 in hex, so
    ''' the bytes sent are 3B 9A CA 00.
    ''' </summary>
    Public Sub SendUnixRequest(ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint)
        ''Force Time from Computer No Synchronized Time.
        Dim tNow As Long = DateDiff("s", #1/1/1970#, DateTime.UtcNow)
        Dim Bits As Byte() = System.BitConverter.GetBytes(tNow)
        Dim bTime(3) As Byte
        ' On a little-endian machine BitConverter puts the low byte first, so the four low bytes
        ' are reversed into network order. Bytes above the fourth are dropped.
        bTime(0) = Bits(3)
        bTime(1) = Bits(2)
        bTime(2) = Bits(1)
        bTime(3) = Bits(0)

        If tcpB Then
            Try
                sClient.Send(bTime)
            Catch ex As Exception

            Finally
                ' Closing in Finally ends the TCP exchange even if the send failed.
                sClient.Close()
            End Try
        Else
            Try
                Total519U += 1
                udp519s.SendTo(bTime, 0, bTime.Length, SocketFlags.None, tEnd)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Ends a receive on a UDP listener and returns its byte count. An error such as a reset
    ''' reported for an earlier reply ends only this receive: the next one is posted and -1 returned.
    ''' </summary>
    Private Function EndUDPReceive(ByVal sUDP As Socket, ByVal bBuf() As Byte, ByVal ar As IAsyncResult, ByRef remEP As EndPoint, ByVal onReceive As AsyncCallback) As Integer
        Try
            Return sUDP.EndReceiveFrom(ar, remEP)
        Catch ex As SocketException
            sUDP.BeginReceiveFrom(bBuf, 0, 4096, SocketFlags.None, remEP, onReceive, Nothing)
            Return -1
        End Try
    End Function
    Public Sub udp519Stop()
        udp519s.Close()
    End Sub
    Public Sub udp519Start()
        ' Binds to the first address the host name resolves to, not to every interface, so
        ' requests are received only on that address.
        Dim udp519lip As IPEndPoint = New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), prt519)
        udp519s = New Socket(udp519lip.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
        udp519s.Bind(udp519lip)
        Dim udp519p As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        udp519s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, udp519p, AddressOf udp519RCV, Nothing)
    End Sub
    ''' <summary>
    ''' Each datagram ends its receive, reposts the next one, and only then filters and answers, so
    ''' a refused or failing request still leaves the port listening.
    ''' </summary>
    Public Sub udp519RCV(ByVal ar As IAsyncResult)
        Try
            Dim Length As Integer
            Dim remIP As New IPEndPoint(IPAddress.Any, 0)
            Dim remIPB As EndPoint = remIP
            ' remIPB is passed ByRef and comes back as the sender's endpoint. The reply goes
            ' there, while remIP, still the Any endpoint, is used for the next receive.
            Length = EndUDPReceive(udp519s, udp519b, ar, remIPB, AddressOf udp519RCV)
            If Length < 0 Then Exit Sub
            Dim sUIP As String = CType(remIPB, System.Net.IPEndPoint).Address.ToString()
            l519IP = sUIP
            Dim remIPC As EndPoint = remIP
            udp519s.BeginReceiveFrom(udp519b, 0, 4096, SocketFlags.None, remIPC, AddressOf udp519RCV, Nothing)
            If ATZUserDenied(sUIP) Then Exit Sub
            ' A zero-length datagram gets no reply, but it still counts toward the client limit
            ' through ATZUserDenied.
            If Length > 0 Then
                SendUnixRequest(udp519s, False, remIPB)
                If ATZLogs = True Then
                    ATZWLOG("Unix", sUIP, prt519, 4, "UnixTime", "UDP", Length)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "TIME_Protocol_TCP_UDP_Ports"
    ''' <summary>
    ''' Same accept-loop design as Unix_TCP_Start, for the Time protocol port.
    ''' </summary>
    Public Sub Time_TCP_Start()
        '' Requires System.Net.Sockets
        tcp37s = New TcpListener(prt37)
        Try
            tcp37s.Start()
            While 1
                tcp37c = tcp37s.AcceptSocket()
                '' A TCPRequest thread will handle the request, while main thread goes
                '' back to accept other requests.
                ThreadPool.QueueUserWorkItem(AddressOf Time_TCPRequest, tcp37c)
            End While
        Catch ex As Exception
            If ATZ_SVR_NET.Stopping = False Then
                PRITEVIK_Reg.WriteToEventLog("Unable to Start TCP Time/ToD Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            End If
        End Try
    End Sub
    Private Sub Time_TCPRequest(ByVal client As Object)
        Dim sClient As Socket = CType(client, Socket)
        Try
            Dim sUIP As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString()
            l37IP = sUIP

            If ATZUserDenied(sUIP) Then
                sClient.Close()
                Exit Sub
            End If

            ''Force Time from Computer No Synchronized Time.
            Send37Request(sClient, True, sClient.RemoteEndPoint)
            If ATZLogs = True Then
                ATZWLOG("Time", sUIP, prt37, 4, "Time Service (868)", "TCP")
            End If
        Catch ex As Exception
            ' The client reset the connection before it was answered.
            sClient.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Identical to SendUnixRequest except for the 1900 epoch. For the same moment the value is
    ''' larger by 2208988800, which is 25567 days of 86400 seconds. The UDP counter is incremented
    ''' only after a successful send.
    ''' </summary>
    Public Sub Send37Request(ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint)
        ''Force Time from Computer No Synchronized Time.
        Dim tNow As Long = DateDiff("s", #1/1/1900#, DateTime.UtcNow())
        Dim Bits As Byte() = System.BitConverter.GetBytes(tNow)
        Dim bTime(3) As Byte
        bTime(0) = Bits(3)
        bTime(1) = Bits(2)
        bTime(2) = Bits(1)
        bTime(3) = Bits(0)

        If tcpB Then
            Try
                sClient.Send(bTime)
            Catch ex As Exception

            Finally
                sClient.Close()
            End Try
        Else
            Try
                udp37s.SendTo(bTime, 0, bTime.Length, SocketFlags.None, tEnd)
                Total37U += 1
            Catch ex As Exception
            End Try
        End If
    End Sub
    Public Sub udp37Stop()
        udp37s.Close()
    End Sub
    Public Sub udp37Start()
        Dim udp37lip As IPEndPoint = New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), prt37)
        udp37s = New Socket(udp37lip.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
        udp37s.Bind(udp37lip)
        Dim udp37p As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        udp37s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, udp37p, AddressOf udp37RCV, Nothing)
    End Sub
    Public Sub udp37RCV(ByVal ar As IAsyncResult)
        Try
            Dim Length As Integer
            Dim remIP As New IPEndPoint(IPAddress.Any, 0)
            Dim remIPB As EndPoint = remIP
            Length = EndUDPReceive(udp37s, udp13b, ar, remIPB, AddressOf udp37RCV)
            If Length < 0 Then Exit Sub
            Dim sUIP As String = CType(remIPB, System.Net.IPEndPoint).Address.ToString()
            l37IP = sUIP
            Dim remIPC As EndPoint = remIP
            udp37s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, remIPC, AddressOf udp37RCV, Nothing)
            If ATZUserDenied(sUIP) Then Exit Sub
            If Length > 0 Then
                Send37Request(udp37s, False, remIPB)
                If ATZLogs = True Then
                    ATZWLOG("Time", sUIP, prt37, 4, "Time Service (868)", "UDP", Length)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "DTS/DayTime_Protocol_TCP_UDP_Ports"
    ''' <summary>
    ''' Same accept-loop design for the DayTime port.
    ''' </summary>
    Public Sub DTS_TCP_Start()
        '' Requires System.Net.Sockets
        tcp13s = New TcpListener(prt13)
        Try
            tcp13s.Start()
            While 1
                tcp13c = tcp13s.AcceptSocket()
                '' A TCPRequest thread will handle the request, while main thread goes
                '' back to accept other requests.
                ThreadPool.QueueUserWorkItem(AddressOf DTS_TCPRequest, tcp13c)
            End While
        Catch ex As Exception
            If ATZ_SVR_NET.Stopping = False Then
                PRITEVIK_Reg.WriteToEventLog("Unable to Start TCP DayTime Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            End If
        End Try
    End Sub
    Private Sub DTS_TCPRequest(ByVal client As Object)
        Dim sClient As Socket = CType(client, Socket)
        Try
            Dim sUIP As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString()
            l13IP = sUIP

            If ATZUserDenied(sUIP) Then
                sClient.Close()
                Exit Sub
            End If
            Dim InByte1 As Integer
            ' InByte1 is never assigned, so TCP requests are logged with 0 bytes received.
            SendDTSRequest(sClient, True, sClient.RemoteEndPoint, InByte1)
        Catch ex As Exception
            ' The client reset the connection before it was answered.
            sClient.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sends one ASCII line, GrabMJulian's text when UseJulian is set or the long date and time in
    ''' UTC. Logging happens here for both transports, with the string length as bytes sent and
    ''' InByt as bytes received.
    ''' </summary>
    Public Sub SendDTSRequest(ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint, ByVal InByt As Integer)
        Dim Now13s As String
        Dim sbuff() As Byte
        If UseJulian = True Then
            Now13s = GrabMJulian()
        Else
            ' The day and month names come from Format and so follow the current culture. The
            ' value is read twice, so a second boundary can fall between the date and the time
            ' parts.
            Now13s = Format(DateTime.UtcNow, "dddd, MMMM dd, yyyy") & " " & Format(DateTime.UtcNow, "HH:mm:ss") & "-UTC"

        End If

        sbuff = Encoding.ASCII.GetBytes(Now13s)
        Dim sUIP As String = CType(tEnd, System.Net.IPEndPoint).Address.ToString()

        If tcpB Then
            Try
                sClient.Send(sbuff)
                Total13T += 1
                If ATZLogs = True Then
                    ATZWLOG("DTS", sUIP, prt13, Now13s.Length, "DayTime Service", "TCP", InByt)
                End If
            Catch ex As Exception

            Finally
                sClient.Close()
            End Try
        Else
            Try
                udp13s.SendTo(sbuff, 0, sbuff.Length, SocketFlags.None, tEnd)
                Total13U += 1
                If ATZLogs = True Then
                    ATZWLOG("DTS", sUIP, prt13, Now13s.Length, "DayTime Service", "UDP", InByt)
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub
    Public Sub udp13Stop()
        udp13s.Close()
    End Sub
    Public Sub udp13Start()
        Dim udp13lip As IPEndPoint = New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), prt13)
        udp13s = New Socket(udp13lip.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
        udp13s.Bind(udp13lip)
        Dim udp13p As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        udp13s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, udp13p, AddressOf udp13RCV, Nothing)
    End Sub
    Public Sub udp13RCV(ByVal ar As IAsyncResult)
        Try
            Dim Length As Integer
            Dim remIP As New IPEndPoint(IPAddress.Any, 0)
            Dim remIPB As EndPoint = remIP
            Length = EndUDPReceive(udp13s, udp13b, ar, remIPB, AddressOf udp13RCV)
            If Length < 0 Then Exit Sub
            Dim sUIP As String = CType(remIPB, System.Net.IPEndPoint).Address.ToString()
            l13IP = sUIP
            Dim remIPC As EndPoint = remIP
            udp13s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, remIPC, AddressOf udp13RCV, Nothing)
            If ATZUserDenied(sUIP) Then Exit Sub
            If Length > 0 Then
                SendDTSRequest(udp13s, False, remIPB, Length)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "ATZ_Time_Protocol_TCP_UDP_Ports"
    ''' <summary>
    ''' Same accept-loop design for the 24-byte protocol, on a highest-priority thread.
    ''' </summary>
    Public Sub ATZ_SVR_Start()
        tcp3777s = New TcpListener(prt3777)
        Try
            tcp3777s.Start()
            While 1
                tcp3777c = tcp3777s.AcceptSocket()
                '' A TCPRequest thread will handle the request, while main thread goes
                '' back to accept other requests.
                ThreadPool.QueueUserWorkItem(AddressOf ProcessATZRequest, tcp3777c)
            End While
        Catch ex As Exception
            If ATZ_SVR_NET.Stopping = False Then
                PRITEVIK_Reg.WriteToEventLog("Unable to Start ATZ TCP Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            End If
        End Try
    End Sub
    Private Sub ProcessATZRequest(ByVal client As Object)
        Dim sClient As Socket = CType(client, Socket)
        Try
            Dim sUIP As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString()
            l3777IP = sUIP

            If ATZUserDenied(sUIP) Then
                sClient.Close()
                Exit Sub
            End If

            ' Now read the Bytes from the Request step through the Request datagram.
            Dim ByteBuf(1024) As Byte
            Dim InByte2 As Integer
            ' A single Receive is used. A request split across TCP segments arrives short and is
            ' dropped by the size test below.
            InByte2 = sClient.Receive(ByteBuf, 1024, SocketFlags.None)
            If ATZLogs = True Then
                ' The log line is written before the size test, so rejected requests are logged
                ' too, always with 24 as bytes sent.
                ATZWLOG("ATZSP", l3777IP, prt3777, 24, "ATZ Server Client", "TCP", InByte2)
            End If
            If InByte2 = 24 Then
                Dim ATZSPByte(23) As Byte
                Buffer.BlockCopy(ByteBuf, 0, ATZSPByte, 0, 24)
                sendATZRequest(ATZSPByte, sClient, True, sClient.RemoteEndPoint)
            Else
                sClient.Close()
            End If
        Catch ex As Exception
            ' The client reset or dropped the connection before its request was read.
            sClient.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the 24-byte reply: bytes 0-7 are a fixed header with version 5, 8-15 echo the
    ''' client's bytes 8-15, and 16-23 hold GrabATZST's timestamp. A request whose bytes 0, 1 and 3
    ''' are not 65, 84 and 67 gets no reply, and on TCP the socket is closed.
    ''' </summary>
    Public Sub sendATZRequest(ByVal ATZSP() As Byte, ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint)
        Dim ATZSPByte() As Byte
        Dim ATZSPServ() As Byte
        Dim ATZSPZone As String
        ReDim ATZSPByte(23)
        ' The timestamp is taken before the header check, so ATZ_TimeS and ATZ_SentD are updated
        ' even by requests that are rejected.
        ATZSPServ = GrabATZST()

        If (ATZSP(0) = 65 And ATZSP(1) = 84 And ATZSP(3) = 67) = False Then
            If tcpB Then
                sClient.Close()
            End If
            Exit Sub
        Else
            ATZSPZone = Chr(ATZSP(4))
            ATZSPByte(0) = 65    'A
            ATZSPByte(1) = 84    'T
            ATZSPByte(2) = 90    'Z
            ATZSPByte(3) = 83    'S
            'Byte 8-15 echo the Client Request, Byte 16-23 Server Time.
            ATZSPByte(4) = 5    'Version
            ATZSPByte(5) = 85    'U
            ATZSPByte(6) = 84    'T
            ATZSPByte(7) = 67    'C

            ATZSPByte(8) = ATZSP(8)
            ATZSPByte(9) = ATZSP(9)
            ATZSPByte(10) = ATZSP(10)
            ATZSPByte(11) = ATZSP(11)
            ATZSPByte(12) = ATZSP(12)
            ATZSPByte(13) = ATZSP(13)
            ATZSPByte(14) = ATZSP(14)
            ATZSPByte(15) = ATZSP(15)
            ATZSPByte(16) = ATZSPServ(0)
            ATZSPByte(17) = ATZSPServ(1)
            ATZSPByte(18) = ATZSPServ(2)
            ATZSPByte(19) = ATZSPServ(3)
            ATZSPByte(20) = ATZSPServ(4)
            ATZSPByte(21) = ATZSPServ(5)
            ATZSPByte(22) = ATZSPServ(6)
            ATZSPByte(23) = ATZSPServ(7)
            If tcpB Then
                Try
                    sClient.Send(ATZSPByte, 24, SocketFlags.None)
                Catch ex As Exception

                Finally
                    sClient.Close()
                End Try
            Else
                Try
                    udp3777s.SendTo(ATZSPByte, 0, 24, SocketFlags.None, tEnd)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works like GrabTime but counts from the start of 2002 and records the moment in ATZ_TimeS
    ''' and ATZ_SentD. The result is four big-endian whole seconds followed by the millisecond
    ''' fraction scaled to 2^32.
    ''' </summary>
    Public Function GrabATZST() As Byte()
        Dim Boffset As Integer
        Dim TopD As Double    ' Whole seconds.
        Dim BotD As Double   ' Bottom Divisor.
        Dim FixB1 As Double
        Dim FixB2 As Double
        Dim b(7) As Byte

        FixB1 = DateDiff(DateInterval.Second, DateSerial(2002, 1, 1), DateTime.UtcNow)
        ATZ_TimeS = DateTime.UtcNow
        FixB1 = (FixB1 * 1000) + Date.Now.Millisecond
        ATZ_SentD = FixB1
        TopD = FixB1 / 1000
        ' Milliseconds are scaled to 32-bit fraction units: 500 ms gives 500 * 4294967296 / 1000 =
        ' 2147483648.
        FixB2 = mdiv(FixB1, 1000) * 4294967296 / 1000
        Dim v As Double = TopD
        ' Peels bytes off the whole seconds from the highest (256^3) down. Int drops the
        ' fractional seconds that remain in TopD.
        For Boffset = 3 To 0 Step -1
            BotD = 256 ^ Boffset
            b(Boffset) = Int(v / BotD)
            v = v - (b(Boffset) * BotD)
        Next Boffset
        v = FixB2
        For Boffset = 7 To 4 Step -1
            b(Boffset) = Int(mdiv(v, 256))
            v = v / 256
        Next Boffset
        Dim bch(7) As Byte

        ' b holds the seconds low byte first, so it is reversed. The fraction bytes were already
        ' built high byte first.
        bch(0) = b(3)
        bch(1) = b(2)
        bch(2) = b(1)
        bch(3) = b(0)
        bch(4) = b(4)
        bch(5) = b(5)
        bch(6) = b(6)
        bch(7) = b(7)
        Return bch

    End Function
    Public Sub UDP3777Stop()
        udp3777s.Close()
    End Sub
    Public Sub udp3777Start()
        Dim udp3777lip As IPEndPoint = New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), prt3777)
        udp3777s = New Socket(udp3777lip.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
        udp3777s.Bind(udp3777lip)
        Dim udp3777p As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        udp3777s.BeginReceiveFrom(udp3777b, 0, 4096, SocketFlags.None, udp3777p, AddressOf udp3777RCV, Nothing)
    End Sub
    ''' <summary>
    ''' Copies exactly 24 bytes out of the buffer before reposting. Any other length is logged but
    ''' gets no reply.
    ''' </summary>
    Public Sub udp3777RCV(ByVal ar As IAsyncResult)
        Try
            Dim Length As Integer
            Dim remIP As New IPEndPoint(IPAddress.Any, 0)
            Dim remIPB As EndPoint = remIP
            Length = EndUDPReceive(udp3777s, udp3777b, ar, remIPB, AddressOf udp3777RCV)
            If Length < 0 Then Exit Sub
            ' The request is copied before the next receive can write over the buffer.
            Dim ATZSPByte(23) As Byte
            Buffer.BlockCopy(udp3777b, 0, ATZSPByte, 0, 24)
            Dim sUIP As String = CType(remIPB, System.Net.IPEndPoint).Address.ToString()
            l3777IP = sUIP
            Dim remIPC As EndPoint = remIP
            udp3777s.BeginReceiveFrom(udp3777b, 0, 4096, SocketFlags.None, remIPC, AddressOf udp3777RCV, Nothing)
            If ATZUserDenied(sUIP) Then Exit Sub
            If ATZLogs = True Then
                ATZWLOG("ATZSP", l3777IP, prt3777, 24, "ATZ Server Client", "UDP", Length)
            End If
            If Length > 0 Then
                If Length = 24 Then
                    sendATZRequest(ATZSPByte, udp3777s, False, remIPB)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "NTP_Protocol_UDP_Port_123"
    Public Sub UDP123Stop()
        udp123S.Close()
    End Sub
    ''' <summary>
    ''' Binds the SNTP socket the same way as the other UDP listeners, so it listens only on the
    ''' first resolved address.
    ''' </summary>
    Public Sub udp123Start()
        'GetHostName is for Changing from External Addresses.
        Dim udp123lip As IPEndPoint = New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), prt123)
        udp123S = New Socket(udp123lip.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
        udp123S.Bind(udp123lip)
        Dim udp123p As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        udp123S.BeginReceiveFrom(udp123b, 0, 4096, SocketFlags.None, udp123p, AddressOf udp123RCV, Nothing)
    End Sub
    ''' <summary>
    ''' Datagrams of exactly 48 bytes are answered. The receive stamp is taken here, before
    ''' SendNTP123 builds the reply, so bytes 32-39 and 40-47 bracket the server's own handling
    ''' time.
    ''' </summary>
    Public Sub udp123RCV(ByVal ar As IAsyncResult)
        Try
            Dim Length As Integer
            Dim remIP As New IPEndPoint(IPAddress.Any, 0)
            Dim remIPB As EndPoint = remIP
            Length = EndUDPReceive(udp123S, udp123b, ar, remIPB, AddressOf udp123RCV)
            If Length < 0 Then Exit Sub
            ' The request is copied before the next receive can write over the buffer.
            Dim SNTPB(47) As Byte
            Buffer.BlockCopy(udp123b, 0, SNTPB, 0, 48)
            Dim sUIP As String = CType(remIPB, System.Net.IPEndPoint).Address.ToString()
            l123IP = sUIP
            Dim remIPC As EndPoint = remIP
            udp123S.BeginReceiveFrom(udp123b, 0, 4096, SocketFlags.None, remIPC, AddressOf udp123RCV, Nothing)
            If ATZUserDenied(sUIP) Then Exit Sub
            If ATZLogs = True Then
                ATZWLOG("SNTP", l123IP, prt123, 48, "SNTP v4", "UDP", Length)
            End If
            If Length > 0 Then
                If Length = 48 Then
                    Dim TOR_NTP() As Byte
                    TOR_NTP = GrabTime()
                    SendNTP123(SNTPB, TOR_NTP, remIPB)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fills the 48-byte reply in header, reference, originate, receive and transmit order, and
    ''' takes the transmit stamp last so it is as close to the send as possible.
    ''' </summary>
    Public Sub SendNTP123(ByVal DataStruc() As Byte, ByVal TOR_NTP() As Byte, ByVal ipeSend As EndPoint)
        Dim ixB As Short

        Dim BtoS As String, NTPD(47) As Byte, T4NTP() As Byte

        'Get Time Field Data from Struc.

        BtoS = ToBits(DataStruc(0))
        ' ToBits gives the byte high bit first, so characters 3 to 5 are the version field. 28 and
        ' 36 differ only in those bits, 011 and 100, so a version-3 request gets a version-3
        ' reply.
        If Mid(BtoS, 3, 3) = "011" Then
            NTPD(0) = 28
            '___Stratum From Local Server REF ID [Last 4 Bytes]
            NTPD(12) = ATZSvrSync(0)
            NTPD(13) = ATZSvrSync(1)
            NTPD(14) = ATZSvrSync(2)
            NTPD(15) = ATZSvrSync(3)
        Else
            NTPD(0) = 36
            '___Stratum From Local Server REF ID [Last 4 Bytes]
            If ATZStratum = 2 Then
                NTPD(12) = LastFra(0)
                NTPD(13) = LastFra(1)
                NTPD(14) = LastFra(2)
                NTPD(15) = LastFra(3)
            Else
                NTPD(12) = 65
                NTPD(13) = 84
                NTPD(14) = 90
                NTPD(15) = 83
            End If
        End If
        '___Root Delay 79
        '___Root Disp  0
        NTPD(1) = ATZStratum
        NTPD(2) = 4
        NTPD(3) = 239
        NTPD(4) = 0
        NTPD(5) = 0
        NTPD(6) = 0
        NTPD(7) = 79
        NTPD(8) = 0
        NTPD(9) = 0
        NTPD(10) = 2
        NTPD(11) = 161
        '16 bytes for Reference ID TS sync   [reference][original][receive][transmit]
        For ixB = 16 To 23 Step 1
            NTPD(ixB) = LastNTP(ixB - 16)
        Next
        ' The originate field echoes the client's transmit timestamp (bytes 40-47).
        For ixB = 24 To 31 Step 1
            NTPD(ixB) = DataStruc(ixB + 16)
        Next
        'TOR_NTP/TimeNow Was its own Receive Time Variable.
        For ixB = 32 To 39 Step 1
            NTPD(ixB) = TOR_NTP(ixB - 32)    'Server Receive
        Next
        'set Data with end Time .
        T4NTP = GrabTime()
        For ixB = 40 To 47 Step 1
            NTPD(ixB) = T4NTP(ixB - 40)  ''Transmission Bytes of the Time read on this server.
        Next
        Try
            udp123S.SendTo(NTPD, 0, NTPD.Length, SocketFlags.None, ipeSend)
        Catch ex As Exception

        End Try
    End Sub
    Public LastUpdate As String
    Public LastUpdateD As DateTime
    ''' <summary>
    ''' Returns the current time as an 8-byte timestamp since 1900: four big-endian whole seconds,
    ''' then four bytes of fraction in units of 2^-32 seconds. SyncATZSVR, OnUDPReceive, udp123RCV
    ''' and SendNTP123 all stamp through it.
    ''' </summary>
    Public Function GrabTime() As Byte()

        ' Get the current timestamp and break it down into its seconds and fraction parts
        ' Put the integer part in Big Endian byte form into output array

        Dim Boffset As Integer
        Dim TopD As Double    ' Whole seconds.
        Dim BotD As Double   ' Bottom Divisor.
        Dim FixB1 As Double
        Dim FixB2 As Double
        Dim b(7) As Byte
        ' The whole seconds come from the UTC clock, and the millisecond field comes from
        ' Date.Now.
        FixB1 = DateDiff(DateInterval.Second, #1/1/1900#, DateTime.UtcNow)
        Dim ATZ_TimeMil As Integer
        ATZ_TimeMil = (Date.Now.Millisecond)

        ATZ_SentS = ATZ_TimeMil.ToString
        FixB1 = FixB1 * 1000 + Int(ATZ_SentS)
        TopD = FixB1 / 1000
        ' Example: 500 ms gives 2147483648, which becomes the fraction bytes 80 00 00 00 after the
        ' loop below.
        FixB2 = mdiv(FixB1, 1000) * 4294967296 / 1000 ''last n To Compact
        Dim v As Double = TopD

        For Boffset = 3 To 0 Step -1

            BotD = 256 ^ Boffset

            b(Boffset) = Int(v / BotD)

            v = v - (b(Boffset) * BotD)

        Next Boffset

        v = FixB2
        ' Takes the low byte with mdiv and then divides by 256, filling bytes 7 down to 4. For
        ' 2147483648 the steps give 0, 0, 0 and then 128.
        For Boffset = 7 To 4 Step -1
            b(Boffset) = Int(mdiv(v, 256))
            v = v / 256
        Next Boffset
        Dim bch(7) As Byte

        bch(0) = b(3)
        bch(1) = b(2)
        bch(2) = b(1)
        bch(3) = b(0)
        bch(4) = b(4)
        bch(5) = b(5)
        bch(6) = b(6)
        bch(7) = b(7)

        Return bch

    End Function

#End Region
#Region "SNTP_PRITEVIK_Reference_Time_Server_Functions"
    ''' <summary>
    ''' Converts the 8-byte timestamp at offset into milliseconds since 1900 and stores its fraction
    ''' bytes in LastFra. Only offset 40, the server's transmit time in newNTP, goes on to compute
    ''' delay, check drift and set the clock, and it then returns seconds rather than milliseconds.
    ''' </summary>
    Public Function GoMilli(ByVal offset As Short, ByVal thisNTP() As Byte, ByVal uNow As Boolean) As Double
        Dim uFactor As Double
        Dim uXpart As Double      'bytes 0-3
        Dim uYpart As Double      'bytes 4-7
        Dim SyncOK As Boolean

        'Get the seconds and Calculate them.

        For iloop As Integer = 0 To 3
            ' Builds the unsigned 32-bit seconds and fraction as Doubles, so values above 2^31
            ' stay positive.
            uXpart = (256 * uXpart) + Val(thisNTP(offset + iloop))
        Next iloop
        For iloop As Integer = 4 To 7
            uYpart = (256 * uYpart) + Val(thisNTP(offset + iloop))
            LastFra(iloop - 4) = thisNTP(offset + iloop)
        Next iloop

        ' Example: 10 seconds with fraction 2147483648 gives 10000 + 500 = 10500 ms.
        uFactor = uXpart * 1000 + ((uYpart * 1000) / 4294967296#)

        ' OnUDPReceive has already set LocRecv, LocTran and SvrRecv by this point, and these
        ' formulas depend on that.
        If offset = 40 Then
            SvrTran = uFactor
            ' With T1 = LocTran, T2 = SvrRecv, T3 = SvrTran and T4 = LocRecv, RootDelay is the
            ' round trip less the server's own time, (T4 - T1) - (T3 - T2).
            RootDelay = (LocRecv - LocTran) - (SvrTran - SvrRecv)
            RootOffset = ((SvrRecv - LocTran) + (SvrTran - LocRecv)) / 2
            Dim RTT As Long
            ' The server's time now is T3 plus the reply's transit, half of RootDelay, which is
            ' T4 plus RootOffset. Assigning to a Long rounds it to whole milliseconds before it is
            ' added to SvrTran. Example: 1062 + 4 = 1066 = 1010 + 56.
            RTT = RootDelay / 2
            uFactor = SvrTran + RTT
            Dim SvrTMilli As Short
            ' The millisecond field is the last three digits of the rounded total. For
            ' 3900000000123.7 ms, Int(+0.5) gives 3900000000124, so SvrTMilli is 124.
            If InStr(1, Str(uFactor), ".") <> 0 Then
                SvrTMilli = Val(Right(Str(Int(uFactor + 0.5)), 3))
            Else
                ''MilliS Not Alined
                SvrTMilli = Val(Right(Str(uFactor), 3))
            End If

            uFactor = uFactor / 1000

            Dim Tget3 As Date = DateTime.UtcNow()
            Dim LoadTime As Short = DateTime.UtcNow.Millisecond()
            ' OADate day 2 is the first day of 1900, so adding 2 to the days since the 1900 epoch
            ' gives the date. Example: 86400 seconds becomes OADate 3, the second day of 1900.
            Dim SSNTP As Date = DateTime.FromOADate((uFactor / 86400) + 2)
            followSyncD = SSNTP
            Dim TDiff As Double
            Dim SysTNow As Integer
            ' Only when SSysTime is on is the drift checked. With it off, every reply is applied
            ' directly.
            If SSysTime = True Then
                ATZstries = ATZstries + 1
                Select Case ATZstries
                    Case 1
                        ATZSync1D = SSNTP
                    Case 2
                        ATZSync2D = SSNTP
                    Case Else
                        ATZstries = 0
                End Select
                ' The value is positive when the local clock is ahead of the server.
                TDiff = DateDiff(DateInterval.Second, SSNTP, DateTime.UtcNow)
                ' A tolerance of 5 gives -5, so the accepted drift window is -5 to 5 seconds.
                SysTNow = -SSysTimeT
                ' An out-of-range sample is not applied on its own. The flag and SecsWaited are
                ' set, and with fewer than two samples the method returns without touching the
                ' clock.
                If TDiff > SSysTimeT Or TDiff < SysTNow Then
                    forcedSync = True
                    SecsWaited = SecsToWait - 3
                    ' The second sample is accepted only if the two server readings lie within the
                    ' tolerance of each other. With a tolerance of 5, readings 3 seconds apart
                    ' pass, while readings 30 seconds apart set ATZSNSVRUp False and stop serving.
                    If ATZstries >= 2 Then
                        TDiff = DateDiff(DateInterval.Second, ATZSync1D, ATZSync2D)
                        If TDiff <= SSysTimeT And TDiff >= SysTNow Then
                            SyncOK = True
                            SecsWaited = 0
                            forcedSync = False
                        Else
                            ATZSNSVRUp = False
                        End If
                    End If
                    If SyncOK = False Then Return uFactor
                End If
            End If
            ' LoadTime is the local millisecond at processing time, not the server's.
            LastSyncM = " LS: " & Format(SSNTP, "Short Date") & " " & Format(SSNTP, "hh:mm:ss") & "." & LoadTime & " " & Format(SSNTP, "tt")
            Dim nSystemTime As SYSTEMTIME
            ' SYSTEMTIME is filled from the UTC server time. wDayOfWeek is left at 0.
            nSystemTime.wMilliseconds = SvrTMilli
            nSystemTime.wHour = DateAndTime.Hour(SSNTP)
            nSystemTime.wMinute = DateAndTime.Minute(SSNTP)
            nSystemTime.wSecond = DateAndTime.Second(SSNTP)
            nSystemTime.wDay = DateAndTime.Day(SSNTP)
            nSystemTime.wMonth = DateAndTime.Month(SSNTP)
            nSystemTime.wYear = DateAndTime.Year(SSNTP)

            SetSystemTime(nSystemTime)
            LastUpdate = "ATZ Server.NET is now Synchronized to Atomic Time."
            LastUpdateD = Now
            ' Re-stamped after setting the clock, so served replies carry the moment of this
            ' update as their reference time.
            LastNTP = GrabTime()
            ' A successful update re-enables serving after a refusal caused by disagreeing
            ' samples. The up-time text is recorded only once.
            If ATZSNSVRUp = False Then
                ATZSNSVRUp = True
                If forcedSync = True Then
                    forcedSync = False
                End If
                If ATZSVRUpTime = "" Then ATZSVRUpTime = Now()
            End If
            If LocLogs Then
                ATZSyncLog(TSRemoteHost, SvrTMilli, SSNTP, Tget3, LoadTime)
            End If

        End If

        Return uFactor
    End Function
    ''' <summary>
    ''' PRITEVIKLogin stays True only if the connect call returns without throwing.
    ''' </summary>
    Public Sub PRITEVIKThread()
        Try
            PRITEVIK_Connect.PRITEVIKLogin = True
            Dim PRITEVIKConnectI As New PRITEVIK_Connect.PRITEVIK_ConnectI
            PRITEVIKConnectI.PRITEVIK_Connect()
        Catch ex As Exception
            PRITEVIK_Connect.PRITEVIKLogin = False
        End Try
    End Sub
    ''' <summary>
    ''' Appends one line to a daily sync log named by day, month and two-digit year, creating the
    ''' Logs folder and a header when needed. The protocol label follows ATZDSP at the time of
    ''' writing.
    ''' </summary>
    Public Sub ATZSyncLog(ByVal svrHost As String, ByVal svrMilli As String, ByVal svrDate As DateTime, ByVal oldDate As DateTime, ByVal oMilli As String)

        Dim aFnum As Integer = FreeFile()
        Dim sDay As String
        sDay = Format(Now(), "dd")
        Dim sMonth As String
        sMonth = Format(Now(), "MM")
        Dim sYear As String
        sYear = Format(Now(), "yy")
        If Dir(AppPath & "\" & "Logs", vbDirectory) = "" Then
            MkDir(AppPath & "\" & "Logs")
        End If
        Dim SyncLog As String = AppPath & "\" & "Logs" & "\" & "ATZSNSync" & sDay & sMonth & sYear & ".LOG"
        Dim SearchLogs As String
        SearchLogs = Dir(SyncLog)
        ' Dir returns "" when the file is missing, so a new file is opened for Output and given
        ' its header block.
        If SearchLogs <> "" Then

            FileOpen(aFnum, SyncLog, OpenMode.Append)
        Else
            FileOpen(aFnum, SyncLog, OpenMode.Output)
            PrintLine(aFnum, "#Software Service: " & PRITEVIK_TITLE)
            PrintLine(aFnum, "#Version: " & CurVersion)
            PrintLine(aFnum, "#UPDate: " & ATZSVRUpTime)
            PrintLine(aFnum, "#Date: " & Now)
            PrintLine(aFnum, "#Fields: r-date r-time r-milliseconds s-date s-time s-milliseconds s-ip s-sitename s-username r-svrsynchost r-svrprotocol")
        End If
        Dim stEND As String
        stEND = " NTP/UDP"
        If ATZDSP = "37" Then
            stEND = " Time/37"
        End If

        PrintLine(aFnum, Format(svrDate, "yyyy-MM-dd") & " " & Format(svrDate, "HH:mm:ss") & " " & svrMilli & " " & Format(oldDate, "yyyy-MM-dd") & " " & Format(oldDate, "HH:mm:ss") & " " & oMilli & " " & ATZHostIP & " " & ATZHostN & " " & GetUserN & " " & svrHost & stEND)

        FileClose(aFnum)
    End Sub
    ''' <summary>
    ''' Mod on a Double keeps fractional parts: mdiv(1234567.5, 1000) is 567.5, which is why the
    ''' callers wrap it in Int.
    ''' </summary>
    Public Function mdiv(ByVal dividend As Double, ByVal divisor As Integer) As Double
        ' returns the remainder of DIVIDEND/divisor  where DIVISOR < 65536
        mdiv = dividend Mod divisor
    End Function

#End Region
#Region "ATZ_PRITEVIK_Share_Sync_Protocol_Client_TCP\UDP"
    ''' <summary>
    ''' One line of the server data file: host, name, numeric flag and the service text, split on
    ''' ":::".
    ''' </summary>
    Public Structure ATZ_Servers
        Public Host As String
        Public Name As String
        Public Flag As Short
        Public Serv As String
    End Structure
    ''' <summary>
    ''' Field order and Short widths must stay as they are, because SetSystemTime reads the
    ''' structure in the Win32 SYSTEMTIME layout.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure
#End Region
#Region "ATZ_ITZ_Client_Server_Sync_Protocol_NET.2010RC1"
    ''' <summary>
    ''' Handles the 4-byte Time-protocol reply. It converts the big-endian seconds since 1900 to a
    ''' date, applies the same two-sample drift rule as GoMilli, and sets the clock only when the
    ''' whole-second reading differs from the local one.
    ''' </summary>
    Private Sub OnTCPReceive(ByVal ar As IAsyncResult)
        Try
            Dim Length As Integer
            Length = sATZcs.EndReceiveFrom(ar, RemIPE)
            If Length > 0 Then
                Dim INT32B As Integer
                Dim bConv As Long
                Dim iSecDiff As Integer
                Dim SyncOK As Boolean
                Dim Buf32(3) As Byte
                ' The reply is big-endian, so it is reversed before BitConverter reads it as a
                ' little-endian Int32.
                Buf32(0) = INByte37(3)
                Buf32(1) = INByte37(2)
                Buf32(2) = INByte37(1)
                Buf32(3) = INByte37(0)
                INT32B = BitConverter.ToInt32(Buf32, 0)
                ' Any reading at or above 2^31 comes out negative as Int32, and adding 2^32
                ' restores the unsigned value. Example: -1 becomes 4294967295.
                If INT32B < 0 Then
                    bConv = INT32B + 4294967296.0# 'Maxvalue of UInt32=4294967295
                Else
                    bConv = INT32B
                End If
                ' Server seconds minus local seconds since 1900. Zero means the clocks agree to
                ' the second, and the SetSystemTime below is skipped.
                iSecDiff = bConv - DateDiff("s", DateSerial(1900, 1, 1), DateTime.UtcNow)
                Dim iDiff As Double
                Dim SNTP As Date = DateTime.FromOADate((bConv / 86400) + 2)
                Dim utcStamp As Date = DateTime.UtcNow()
                Dim LoadTime As Short = utcStamp.Millisecond()
                Dim Tget3 As Date = DateTime.UtcNow
                LastNTP = GrabTime()
                followSyncD = SNTP
                If SSysTime = True Then
                    ATZstries = ATZstries + 1
                    Select Case ATZstries
                        Case 1
                            ATZSync1D = SNTP
                        Case 2
                            ATZSync2D = SNTP
                        Case Else
                            ATZstries = 0
                    End Select
                    iDiff = DateDiff(DateInterval.Second, SNTP, DateTime.UtcNow)
                    Dim SysTNow As Integer
                    SysTNow = -SSysTimeT
                    If iDiff > SSysTimeT Or iDiff < SysTNow Then
                        forcedSync = True
                        SecsWaited = SecsToWait - 3
                        If ATZstries >= 2 Then
                            iDiff = DateDiff(DateInterval.Second, ATZSync1D, ATZSync2D)
                            If iDiff <= SSysTimeT And iDiff >= SysTNow Then
                                SyncOK = True
                                SecsWaited = 0
                                forcedSync = False
                            Else
                                ATZSNSVRUp = False
                            End If
                        End If
                        If SyncOK = False Then Exit Sub
                    End If
                End If
                LastSyncM = " LS: " & Format(SNTP, "Short Date") & " " & Format(SNTP, "hh:mm:ss") & "." & LoadTime & " " & Format(SNTP, "tt")
                LastUpdate = "ATZ Server.NET is now Synchronized to Atomic Time."
                LastUpdateD = Now
                If iSecDiff <> 0 Then
                    Dim nSystemTime As SYSTEMTIME
                    ' The protocol carries whole seconds only, so the local millisecond at receipt
                    ' fills the millisecond field.
                    nSystemTime.wMilliseconds = LoadTime
                    nSystemTime.wHour = DateAndTime.Hour(SNTP)
                    nSystemTime.wMinute = DateAndTime.Minute(SNTP)
                    nSystemTime.wSecond = DateAndTime.Second(SNTP)
                    nSystemTime.wDay = DateAndTime.Day(SNTP)
                    nSystemTime.wMonth = DateAndTime.Month(SNTP)
                    nSystemTime.wYear = DateAndTime.Year(SNTP)
                    SetSystemTime(nSystemTime)
                End If
                If ATZSNSVRUp = False Then
                    ATZSNSVRUp = True
                    If forcedSync = True Then
                        forcedSync = False
                    End If
                    If ATZSVRUpTime = "" Then ATZSVRUpTime = Now()
                End If
                If LocLogs Then
                    ATZSyncLog(TSRemoteHost, LoadTime, SNTP, Tget3, LoadTime)
                End If
            End If
        Catch ex As Exception
            ' Any failure in the callback, including one caused when SyncATZSVR closes the socket,
            ' aborts the sync thread.
            ATZ_SyncThread.Abort()
        End Try
    End Sub

    Private Sub OnUDPSend(ByVal ar As IAsyncResult)
        Try
            sATZcs.EndSendTo(ar)

        Catch ex As Exception
            ATZ_SyncThread.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Handles the SNTP reply. A reply of another length or from another source moves SecsWaited 10
    ''' below SecsToWait and is ignored. Otherwise the timestamps are parsed in the order GoMilli
    ''' needs, and offset 40 is parsed last.
    ''' </summary>
    Private Sub OnUDPReceive(ByVal ar As IAsyncResult)
        Try
            Dim Length As Integer
            Length = sATZcs.EndReceiveFrom(ar, RemIPE)
            Dim SentTo As IPEndPoint = CType(ar.AsyncState, IPEndPoint)

            ' tmrNow was the tick count at send time, so this leaves the negated round-trip time
            ' in milliseconds: a start of 10000 and a now of 10040 give -40.
            tmrNow = tmrNow - Environment.TickCount
            If Length = 48 AndAlso IsNTPReplyFrom(SentTo) Then
                ' Stamped first, so the local receive time excludes the parsing below.
                RecSNTP = GrabTime()
                'Calculating offset from Server NTP Bytes.
                LocRecv = GoMilli(0, RecSNTP, False)
                LocTran = GoMilli(0, TransMTS, False)

                SvrRecv = GoMilli(32, newNTP, False)
                'Storing the New Server Reference IP.
                Dim IPsRemote As String = RemIPE.Address.ToString()
                ' The socket is IPv4, so the sender's address splits into four decimal octets.
                Dim SvrIP() As String = Split(IPsRemote, ".")
                ATZSvrSync(0) = Val(SvrIP(0))
                ATZSvrSync(1) = Val(SvrIP(1))
                ATZSvrSync(2) = Val(SvrIP(2))
                ATZSvrSync(3) = Val(SvrIP(3))

                ' The first two bits are the leap indicator. 11 marks an unsynchronized server, so
                ' no time is taken from it.
                If Mid(ATZ_SVR_NET.ToBits(newNTP(0)), 1, 2) <> "11" Then
                    GoMilli(40, newNTP, True)
                Else
                    SecsWaited = SecsToWait - 10
                End If
            Else
                SecsWaited = SecsToWait - 10
                Exit Sub
            End If
        Catch ex As Exception

            ATZ_SyncThread.Abort()
        End Try
    End Sub
    Private Function IsNTPReplyFrom(ByVal sentTo As IPEndPoint) As Boolean
        'The reply must come from the queried server and echo our transmit time as its origin time.
        If sentTo Is Nothing OrElse RemIPE Is Nothing Then Return False
        If Not RemIPE.Address.Equals(sentTo.Address) OrElse RemIPE.Port <> sentTo.Port Then Return False
        For ix As Integer = 0 To 7
            If newNTP(24 + ix) <> TransMTS(ix) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Performs one sync against TSRemoteHost, picking a random regional server first when
    ''' RandomSync is on. The replies are handled by the callbacks. Each branch ends by calling
    ''' ATZ_SyncThread.Abort, and failures move SecsWaited 10 below SecsToWait.
    ''' </summary>
    Public Sub SyncATZSVR()
        If RandomSync = True Then
            GrabRandom()
        End If
        Dim i As Integer
        Select Case ATZDSP
            Case "123"
                sATZcs = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                Try
                    Dim EndpointIP As IPHostEntry
                    EndpointIP = Dns.Resolve(TSRemoteHost)         ' target the remote server
                    Dim TimeRemote As New IPEndPoint(EndpointIP.AddressList(0), 123)   ' the time port

                    ' Byte 0 is set after the stamp below, so clearing starts at 1.
                    For i = 1 To 47
                        NTPData(i) = 0
                    Next
                    ' Stamped right before sending. OnUDPReceive uses it as the send time and
                    ' checks that the reply echoes it.
                    TransMTS = GrabTime()

                    NTPData(40) = TransMTS(0)
                    NTPData(41) = TransMTS(1)
                    NTPData(42) = TransMTS(2)
                    NTPData(43) = TransMTS(3)
                    NTPData(44) = TransMTS(4)
                    NTPData(45) = TransMTS(5)
                    NTPData(46) = TransMTS(6)
                    NTPData(47) = TransMTS(7)

                    ' 27 has the same version bits, 011, that SendNTP123 tests for.
                    NTPData(0) = 27
                    tmrNow = Environment.TickCount
                    ' The queried endpoint is the receive state, so OnUDPReceive can check that
                    ' the reply came from it.
                    sATZcs.BeginSendTo(NTPData, 0, 48, SocketFlags.None, TimeRemote, New AsyncCallback(AddressOf OnUDPSend), sATZcs)
                    sATZcs.BeginReceiveFrom(newNTP, 0, 48, SocketFlags.None, RemIPE, New AsyncCallback(AddressOf OnUDPReceive), TimeRemote)
                    ' The callbacks have 1500 ms to run. Shutting down and closing afterwards ends
                    ' any receive still pending.
                    Thread.Sleep(1500)

                    sATZcs.Shutdown(SocketShutdown.Both)
                    sATZcs.Close()
                Catch ex As Exception
                    SecsWaited = SecsToWait - 10
                    sATZcs.Close()

                Finally
                    ATZ_SyncThread.Abort()
                End Try
            Case "37"
                Try
                    ' Connects to port 37 and reads four bytes into INByte37. OnTCPReceive applies
                    ' them.
                    sATZcs = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                    Dim EndpointIP As IPHostEntry
                    EndpointIP = Dns.Resolve(TSRemoteHost)         ' target the remote server
                    Dim TimeRemote As New IPEndPoint(EndpointIP.AddressList(0), 37)   ' the time port
                    sATZcs.Connect(TimeRemote)
                    sATZcs.BeginReceiveFrom(INByte37, 0, 4, SocketFlags.None, RemIPE, New AsyncCallback(AddressOf OnTCPReceive), sATZcs)
                    Thread.Sleep(1500)
                    sATZcs.Shutdown(SocketShutdown.Both)
                    sATZcs.Close()
                Catch ex As Exception
                    SecsWaited = SecsToWait - 10
                    sATZcs.Close()
                Finally
                    ATZ_SyncThread.Abort()
                End Try
            ' An unknown ATZDSP is replaced with "123" for the next attempt, and no query is sent.
            Case Else
                SecsWaited = SecsToWait - 10
                ATZDSP = "123"
                ATZ_SyncThread.Abort()
        End Select
    End Sub
    ''' <summary>
    ''' Returns the 8-character binary form, high bit first. Example: 27 gives "00011011", whose
    ''' characters 3 to 5 are "011".
    ''' </summary>
    Public Function ToBits(ByVal bNum As Byte) As String

        ' Converts a (byte) number to its binary representation

        Dim tNum As Integer = bNum

        ' convert _Num to its binary string representation

        ToBits = ""
        Do
            ToBits = (tNum And 1) & ToBits ' bitwise check
            tNum = tNum \ 2 ' divide by two
        Loop While tNum

        ' add any leading zeros

        Do While Len(ToBits) <> 8
            ToBits = 0 & ToBits
        Loop

    End Function
    ''' <summary>
    ''' Builds one line with LF on both ends: five day-number digits, a two-digit-year date and time
    ''' one second ahead, a daylight code, two zero fields, milliseconds to the next second and the
    ''' "UTC(ATZS) *" marker.
    ''' </summary>
    Public Function GrabMJulian() As String
        Dim msToNextSecond As Long
        Dim cintSpringForward As Long
        Dim cintFallBack As Long
        Dim springChk As Date
        Dim fallChk As Date
        Dim springDif As Long
        Dim fallDif As Long
        Dim utcTime As DateTime = DateTime.UtcNow()
        Dim dstCode As Short
        Const DaysPerCentury As Double = 36525
        ' Adds the days elapsed since the start of year 100 to fixed offsets. Only the last five
        ' digits of the rounded sum are kept below.
        Dim Dtime As Double = 1721058 + DateDiff("d", DateSerial(100, 1, 1), utcTime) + DaysPerCentury + 1
        Dim JulianD As String
        Dim msText As String
        JulianD = Right(Str(Math.Round(Dtime, 0)), 5)
        ' Example: at 250 ms this is 750, written "750.0". At 995 ms it is 5, written "5.0" and
        ' then left-padded to "  5.0".
        msToNextSecond = 1000 - Date.Now.Millisecond
        ' The printed time is one second ahead, matching the milliseconds-to-next-second field.
        utcTime = DateAdd(DateInterval.Second, 1, utcTime)
        JulianD = JulianD & " " & Format(utcTime, "yy-MM-dd") & " " & Format(utcTime, "HH:mm:ss")
        msText = Format(msToNextSecond, "##0.0")
        If Len(msText) < 5 Then
            msText = Space(5 - Len(msText)) & msText
        End If

        'Daylight Savings Time in United States.
        cintSpringForward = (2 + 6 * Year(Now()) - Math.Round(Year(Now()) / 4)) Mod 7 + 1
        cintFallBack = 31 - (Math.Round(Year(Now()) * 5 / 4) + 1) Mod 7 + 1
        springChk = DateAdd(DateInterval.Day, -7, utcTime)
        springDif = cintSpringForward - DateAndTime.Day(springChk) 'Spring
        fallChk = DateAdd(DateInterval.Day, -6, utcTime)
        fallDif = cintFallBack - DateAndTime.Day(fallChk)  'Fall
        '' Checking against Timezone of Server
        Dim TimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
        Dim DST_Test As Boolean = TimeZone.IsDaylightSavingTime(Date.Now())

        ' Two-digit daylight saving code: 50 while in effect and 00 while not. In the spring
        ' window it is springDif + 51; in the fall window it is fallDif + 1, zero-padded. Outside
        ' both windows, April through October counts as 50.
        If (springDif + 51) <= 81 And springDif >= 0 Then
            If DST_Test = True And DateAndTime.Day(springChk) = cintSpringForward And DateAndTime.Month(springChk) = 4 Then
                dstCode = 50
            Else
                dstCode = springDif + 51
            End If
            JulianD = JulianD & " " & dstCode
        ElseIf fallDif <= 31 And fallDif >= 0 Then

            If DST_Test = False And DateAndTime.Day(fallChk) = cintFallBack And DateAndTime.Month(fallChk) = 10 Then
                dstCode = 0
            Else
                dstCode = fallDif + 1
            End If
            ' Example: fallDif 4 gives code 5, written as "05".
            If dstCode < 10 Then
                JulianD = JulianD & " 0" & dstCode
            Else
                JulianD = JulianD & " " & dstCode
            End If
        Else
            If Month(Now()) <= 10 And Month(Now()) >= 4 Then
                JulianD = JulianD & " 50"
            Else
                JulianD = JulianD & " 00"
            End If
        End If

        ' LF on both ends frames the line, and the two fixed zero fields sit between the daylight
        ' code and the milliseconds.
        Return vbLf & JulianD & " 0 0 " & msText & " UTC(ATZS) *" & vbLf

    End Function
#End Region
#Region "Loading_Settings_Data_Processing"

    ''' <summary>
    ''' Loads the address rules used by ATZUserDenied. Lines of the rule file are joined without
    ''' separators, so only colons divide entries. A missing file leaves ATZFWRules empty, which
    ''' disables the rule loop.
    ''' </summary>
    Public Sub CheckB_A_IPS()
        'Check Blacklist or White list Text File Exceptions
        Dim Ifnum As Short
        Dim llzByte As String
        Ifnum = FreeFile()
        Dim llLog As String = AppPath & "\" & "ATZSNIPrules.ATZ"
        Dim sL1 As String = Dir(llLog)
        ATZFWRules = ""
        If sL1 <> "" Then
            FileOpen(Ifnum, llLog, OpenMode.Input, OpenAccess.Read)
            Do While EOF(Ifnum) = False
                llzByte = LineInput(Ifnum)
                ATZFWRules = ATZFWRules & llzByte
            Loop
            FileClose(Ifnum)
        End If
        ' Example: "a:b:" gives {"a", "b", ""} and ATZFIPNum 2.
        ATZFWSpl = Split(ATZFWRules, ":")
        ATZFIPNum = UBound(ATZFWSpl)
    End Sub
    ''' <summary>
    ''' Reads the server file, the rule file and the registry settings, writes defaults where values
    ''' are missing, starts the enabled listeners, and finally derives the sync host, interval and
    ''' regional list. None of this runs if the server file is absent.
    ''' </summary>
    Public Sub ReadATZFile()
        'Read ATZ Data File.
        Dim ifnum As Short

        ifnum = FreeFile()
        Dim fnam As String = AppPath & "\" & "PRITEVIK_ATZS5.ATZ"
        Dim sLog As String = Dir(fnam)
        Dim s1bs() As String
        Dim llbyte As String
        Dim bKeyX As String
        Dim bKeyEX As String
        Dim bKeyZ As String
        Dim gInt As Integer

        If sLog <> "" Then

            FileOpen(ifnum, fnam, OpenMode.Input, OpenAccess.Read)
            Dim PartB As String = ""
            Do While EOF(ifnum) = False
                llbyte = LineInput(ifnum)
                ' The first empty line ends the read, so servers after a blank line are never
                ' loaded.
                If llbyte = "" Then Exit Do
                gInt = gInt + 1
                ' The first five lines are a header, so the first server after them is 0. Fields are
                ' "host:::name:::flag:::serv", and a non-numeric flag becomes 2.
                If gInt > 5 Then
                    ATZSvrInfo = ATZSvrInfo & llbyte & vbCrLf
                    ' The limit of 4 keeps any further ":::" inside the service field. Lines with
                    ' fewer than four fields are ignored, though they are still added to
                    ' ATZSvrInfo.
                    s1bs = Split(llbyte, ":::", 4)
                    If UBound(s1bs) = 3 Then

                        If Not IsNumeric(s1bs(2)) Then
                            s1bs(2) = "2"
                        End If
                        ' Lines starting with ";" are skipped and use up no index, so servers
                        ' fill ATZ_Svrs from 0 in file order. The array holds 150 entries.
                        If Left(s1bs(0), 1) <> ";" Then
                            TotalTimeS += 1
                            ATZ_Svrs(TotalTimeS - 1).Host = s1bs(0)
                            ATZ_Svrs(TotalTimeS - 1).Name = s1bs(1)
                            ATZ_Svrs(TotalTimeS - 1).Flag = Val(s1bs(2))
                            ATZ_Svrs(TotalTimeS - 1).Serv = s1bs(3)
                        End If
                    End If
                End If

            Loop
            FileClose(ifnum)
            ' Turns the count into the last index. With no servers it becomes -1, and CalcRandR's
            ' loop then does nothing.
            TotalTimeS -= 1
            CheckB_A_IPS()
            bKeyEX = PRITEVIK_Reg.bGetRegValue(SURegistry, ATZ_Root)
            If bKeyEX <> "" Then

                PRITEVIK_Reg.DeleteValue(SURegistry, ATZ_Root)
            End If
            ATZDSyncH = "time-b.nist.gov"
            bKeyX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "Settings")
            ' A missing Settings value is treated as a first run. The defaults are written, the
            ' matching fields are set directly, and the Time TCP/UDP, NTP, ATZ TCP and Unix TCP
            ' listeners are started; DayTime is not started on this run.
            If bKeyX = "" Then
                'ATZ Global Registry Settings: Names Minutes:Time Zone Suffix [User/Regional]:Stratum ;
                PRITEVIK_Reg.CreateKey(ATZ_Soft)
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "Settings", "YES:59:Minutes/s:NA:36")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "SystemTimeSecure", "1:5")
                SSysTime = True
                SSysTimeT = 5
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZStratum", "2")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZDSyncH", ATZDSyncH)
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "OpenMinimized", "NO")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "NTP37", "YES:YES:YES:37")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "EnableLogging", "YES")
                bKeyZ = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZDSP")
                If bKeyZ <> "" Then
                    ATZDSP = bKeyZ
                End If
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "EnableLocLogs", "YES")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZFWRules", "Block")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "SNTP123", "YES:NO:YES:123")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "UNIX519", "YES:YES:NO:519")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZ3777", "YES:YES:NO:3777")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "DTS13", "NO:YES:YES:13")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSVRUses", "1")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "UseJulian", "YES")
                bKeyZ = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSNClients", "100")
                ATZSBlock = True
                LocLogs = True
                SecStr = "Minute/s"
                RandomSync = True
                GlobalTZCode = "NA"
                SyncV = 59
                NTPVer = 36
                s13e = False
                s13t = True
                s13u = True
                s37e = True
                s37t = True
                s37u = True
                s123e = True
                s123u = True
                s519e = True
                s519t = True
                s519u = False
                s3777e = True
                s3777t = True
                s3777u = False
                UseJulian = True
                ATZ_MClients = 100
                ATZLogs = True
                prt123 = 123
                prt13 = 13
                prt37 = 37
                prt3777 = 3777
                prt519 = 519
                ATZStratum = 2
                LoadATZServers("Time", True)
                LoadATZServers("Time", False)
                LoadATZServers("NTP", False)
                LoadATZServers("ATZ", True)
                LoadATZServers("UnixTime", True)

            Else
                ' The reads below can only set flags to True. A value that is absent or not
                ' exactly "YES" leaves a flag at whatever it already held.
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZDSP")
                If bKeyEX <> "" Then
                    ATZDSP = bKeyEX
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZFWRules")
                If bKeyEX = "" Then
                    bKeyEX = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZFWRules", "Block")
                    ATZSBlock = True
                ElseIf LCase(bKeyEX) = "block" Then
                    ATZSBlock = True
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "EnableLocLogs")
                If bKeyEX = "" Then
                    bKeyEX = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "EnableLocLogs", "YES")
                    LocLogs = True
                ElseIf LCase(bKeyEX) = "yes" Then
                    LocLogs = True
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "SystemTimeSecure")
                If bKeyEX = "" Then
                    bKeyEX = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "SystemTimeSecure", "1:5")
                    SSysTime = True
                    SSysTimeT = 5
                Else
                    ' "flag:tolerance", e.g. "1:5". A first character of 1 turns the check on, and
                    ' everything from the third character on is the tolerance in seconds.
                    If Mid(bKeyEX, 1, 1) = "1" Then
                        SSysTime = True
                    Else
                        SSysTime = False
                    End If
                    If IsNumeric(Mid(bKeyEX, 3)) Then
                        SSysTimeT = Val(Mid(bKeyEX, 3))
                    Else
                        SSysTimeT = 5
                    End If
                End If
                ' A non-numeric value, including a missing one, resets the limit to 100 in both
                ' the registry and memory.
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZSNClients")
                If IsNumeric(bKeyEX) Then
                    ATZ_MClients = Val(bKeyEX)
                Else
                    bKeyEX = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSNClients", "100")
                    ATZ_MClients = 100
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZServer")
                ATZHostName = bKeyEX
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZStratum")
                If bKeyEX = "" Then
                    bKeyEX = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZStratum", "2")
                    ATZStratum = 2
                Else
                    ATZStratum = Val(bKeyEX)
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZDSyncH")
                If bKeyEX = "" Then
                    bKeyEX = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZDSyncH", ATZDSyncH)
                Else
                    ATZDSyncH = Trim(bKeyEX)
                End If
                ' Incremented on every load. A non-numeric value becomes 5, and a missing one
                ' leaves ATZ_Uses unchanged before it is written back.
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZSVRUses")
                If bKeyEX <> "" Then
                    If IsNumeric(bKeyEX) Then
                        ATZ_Uses = Val(bKeyEX) + 1
                    Else
                        ATZ_Uses = 5
                    End If
                End If
                bKeyEX = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSVRUses", Trim(ATZ_Uses.ToString))


                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "OpenMinimized")
                If bKeyEX = "YES" Then
                    OpenMinned = True
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "UseJulian")
                If bKeyEX = "YES" Then
                    UseJulian = True
                End If

                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "EnableLogging")
                If bKeyEX = "YES" Then
                    ATZLogs = True
                End If
                ' "random:interval:unit:zone[:version]". At least four fields are needed, an
                ' interval of 0 becomes 59, an empty zone becomes "NA", and a missing or
                ' non-numeric fifth field gives 36.
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "Settings")
                s1bs = Split(bKeyEX, ":", 5)
                If UBound(s1bs) > 2 Then
                    If UCase(s1bs(0)) = "YES" Then
                        RandomSync = True
                    End If
                    If IsNumeric(s1bs(1)) Then
                        SyncV = Val(s1bs(1))
                        If SyncV = 0 Then
                            SyncV = 59
                        End If
                    End If
                    SecStr = s1bs(2)
                    GlobalTZCode = Trim(s1bs(3))
                    If GlobalTZCode = "" Then
                        GlobalTZCode = "NA"
                    End If
                    If UBound(s1bs) < 4 Then
                        NTPVer = 36
                    Else
                        If IsNumeric(s1bs(4)) Then
                            NTPVer = Int(Trim(s1bs(4)))
                        Else
                            NTPVer = 36
                        End If
                    End If
                End If
                ' Protocol values are "enabled:tcp:udp:port". The port is taken even when the
                ' protocol is disabled, and each YES in the second or third field starts that
                ' listener at once.
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "NTP37")
                s1bs = Split(bKeyEX, ":", 4)
                If UBound(s1bs) > 2 Then
                    prt37 = (Val(s1bs(3)))
                    If s1bs(0) = "YES" Then
                        s37e = True
                        If s1bs(1) = "YES" Then
                            s37t = True
                            LoadATZServers("Time", True)
                        End If
                        If s1bs(2) = "YES" Then
                            s37u = True
                            LoadATZServers("Time", False)
                        End If
                    End If
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "SNTP123")
                s1bs = Split(bKeyEX, ":", 4)
                If UBound(s1bs) > 2 Then
                    ' SNTP runs over UDP only, so the second field is ignored.
                    prt123 = (Val(s1bs(3)))
                    If s1bs(0) = "YES" Then
                        s123e = True
                        If s1bs(2) = "YES" Then
                            s123u = True
                            LoadATZServers("NTP", False)
                        End If
                    End If
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "UNIX519")
                s1bs = Split(bKeyEX, ":", 4)
                If UBound(s1bs) > 2 Then
                    prt519 = (Val(s1bs(3)))
                    If s1bs(0) = "YES" Then
                        s519e = True
                        If s1bs(1) = "YES" Then
                            s519t = True
                            LoadATZServers("UnixTime", True)
                        End If
                        If s1bs(2) = "YES" Then
                            s519u = True
                            LoadATZServers("UnixTime", False)
                        End If
                    End If
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZ3777")
                s1bs = Split(bKeyEX, ":", 4)
                If UBound(s1bs) > 2 Then
                    prt3777 = (Val(s1bs(3)))
                    If s1bs(0) = "YES" Then
                        s3777e = True
                        If s1bs(1) = "YES" Then
                            s3777t = True
                            LoadATZServers("ATZ", True)
                        End If
                        If s1bs(2) = "YES" Then
                            s3777u = True
                            LoadATZServers("ATZ", False)
                        End If
                    End If
                End If
                bKeyEX = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "DTS13")
                s1bs = Split(bKeyEX, ":", 4)
                If UBound(s1bs) > 2 Then
                    prt13 = (Val(s1bs(3)))
                    If s1bs(0) = "YES" Then
                        s13e = True
                        If s1bs(1) = "YES" Then
                            s13t = True
                            LoadATZServers("DayTime", True)
                        End If
                        If s1bs(2) = "YES" Then
                            s13u = True
                            LoadATZServers("DayTime", False)
                        End If
                    End If
                End If
            End If
            ' Runs after all settings are read, because CalcRandR needs TotalTimeS and
            ' GlobalTZCode, and CalcIntC needs SyncV and SecStr.
            TSRemoteHost = ATZDSyncH
            CalcIntC()
            CalcRandR()
        End If
    End Sub
    ''' <summary>
    ''' Units are chosen by the first three letters of SecStr. "Sec" sets a floor of 30 (10 becomes
    ''' 30, 45 stays 45). "Min" gives 59 * 60 = 3540, "Hou" multiplies by 3600, and anything else is
    ''' read as days.
    ''' </summary>
    Public Sub CalcIntC()
        'Routine for NIST Sync Read now to get the ATZ Interval Sync.
        If Left(SecStr, 3) = "Sec" Then
            If SyncV < 31 Then
                SyncV = 30
            End If
            SecsToWait = SyncV
        Else
            If Left(SecStr, 3) = "Min" Then
                SecsToWait = SyncV * 60
            Else
                If Left(SecStr, 3) = "Hou" Then
                    SecsToWait = SyncV * 3600
                Else
                    SecsToWait = SyncV * 86400
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Example: if the names of servers 0, 4 and 7 end in the zone code, ATZ_Regions(1..3) becomes
    ''' 0, 4, 7 and ATZ_Count is 3. A code longer than two characters never matches.
    ''' </summary>
    Public Sub CalcRandR()
        ATZ_Count = 0
        For EHn As Short = 0 To TotalTimeS
            If Right(ATZ_Svrs(EHn).Name, 2) = GlobalTZCode Then
                ATZ_Count += 1
                ATZ_Regions(ATZ_Count) = EHn
            End If
        Next EHn
    End Sub
    ''' <summary>
    ''' Rnd(-1) resets the generator and Randomize then seeds it from the timer. The Short
    ''' assignment rounds Rnd * (count - 1) + 1, so with 3 regional servers, 0.1 gives slot 1 and
    ''' 0.8 gives 2.6, which rounds to slot 3.
    ''' </summary>
    Public Sub GrabRandom()
        Dim randLimit As Integer = ATZ_Count - 1
        Rnd(-1)
        Randomize()
        TimeStat = ((Rnd() * randLimit) + 1)
        TimeStat = ATZ_Regions(TimeStat)
        TSRemoteHost = ATZ_Svrs(TimeStat).Host
        ATZDSyncH = TSRemoteHost
        TSRemoteName = ATZ_Svrs(TimeStat).Name
    End Sub
    ''' <summary>
    ''' Stopping a TCP listener makes its AcceptSocket throw, which ends the accept loop. The thread
    ''' field is then cleared so LoadATZServers can start a new one. Closing a UDP socket ends its
    ''' receive chain.
    ''' </summary>
    Public Sub StopATZServers(ByVal SVRType As String, ByVal tcpB As Boolean)
        Try
            Select Case SVRType
                Case "ATZ"
                    If tcpB Then
                        tcp3777s.Stop()
                        tcp3777T.Abort()
                        tcp3777T = Nothing
                    Else
                        UDP3777Stop()
                    End If
                Case "NTP"
                    udp123S.Close()
                Case "Time"
                    If tcpB Then
                        tcp37s.Stop()
                        tcp37T.Abort()
                        tcp37T = Nothing
                    Else
                        udp37Stop()
                    End If
                Case "DayTime"
                    If tcpB Then
                        tcp13s.Stop()
                        tcp13T.Abort()
                        tcp13T = Nothing
                    Else
                        udp13Stop()
                    End If
                Case "UnixTime"
                    If tcpB Then
                        tcp519s.Stop()
                        tcp519T.Abort()
                        tcp519T = Nothing
                    Else
                        udp519Stop()
                    End If
            End Select
        Catch ex As Exception
            If tcpB Then
                PRITEVIK_Reg.WriteToEventLog("Unable to Stop TCP " & SVRType & " Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            Else
                PRITEVIK_Reg.WriteToEventLog("Unable to Stop UDP " & SVRType & " Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' A TCP listener thread is created only while its field is Nothing, so repeated calls start at
    ''' most one per protocol. UDP starts have no such check.
    ''' </summary>
    Public Sub LoadATZServers(ByVal SVRType As String, ByVal tcpB As Boolean)
        Try
            Select Case SVRType
                Case "ATZ"
                    If tcpB Then
                        If tcp3777T Is Nothing Then
                            tcp3777T = New System.Threading.Thread(New ThreadStart(AddressOf ATZ_SVR_Start))
                            tcp3777T.Name = "ATZ_SVRThread"
                            tcp3777T.Priority = ThreadPriority.Highest
                            tcp3777T.Start()
                        End If
                    Else
                        udp3777Start()
                    End If
                Case "NTP"
                    udp123Start()
                Case "Time"
                    If tcpB Then
                        If tcp37T Is Nothing Then
                            tcp37T = New System.Threading.Thread(New ThreadStart(AddressOf Time_TCP_Start))
                            tcp37T.Name = "TIME_SVRThread"
                            tcp37T.Priority = ThreadPriority.AboveNormal
                            tcp37T.Start()
                        End If
                    Else
                        udp37Start()
                    End If
                Case "DayTime"
                    If tcpB Then
                        If tcp13T Is Nothing Then
                            tcp13T = New System.Threading.Thread(New ThreadStart(AddressOf DTS_TCP_Start))
                            tcp13T.Name = "DTS_SVRThread"
                            tcp13T.Priority = ThreadPriority.AboveNormal
                            tcp13T.Start()
                        End If
                    Else
                        udp13Start()
                    End If
                Case "UnixTime"
                    If tcpB Then
                        If tcp519T Is Nothing Then
                            tcp519T = New System.Threading.Thread(New ThreadStart(AddressOf Unix_TCP_Start))
                            tcp519T.Name = "UNIX_SVRThread"
                            tcp519T.Start()
                        End If
                    Else
                        udp519Start()
                    End If
            End Select
        Catch ex As Exception
            If tcpB Then
                PRITEVIK_Reg.WriteToEventLog("Unable to Start TCP " & SVRType & " Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            Else
                PRITEVIK_Reg.WriteToEventLog("Unable to Start UDP " & SVRType & " Protocol Service: " & ex.Message, PRITEVIK_TITLE, EventLogEntryType.Error, "Application")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Serializes ATZWLOG: callers on pool threads and receive callbacks would otherwise take the
    ''' same FreeFile number and write into each other's lines.
    ''' </summary>
    Private ATZLogLock As New Object
    Public Sub ATZWLOG(ByVal BytesD As String, ByVal RequestIP As String, ByVal ReqP As Integer, ByVal sentB As Long, ByVal ATZCode As String, ByVal ATZType As String, Optional ByVal iByteTot As Long = 0)
        If ATZLogs = False Then Exit Sub
        ' Errors skip to the next statement, so the FileClose and Monitor.Exit at the end are
        ' still reached when opening or writing fails.
        On Error Resume Next

        ' One request's line at a time: a second caller would get the same file number.
        Monitor.Enter(ATZLogLock)
        Dim aFnum As Integer = FreeFile()
        Dim sDay As String
        sDay = Format(Now(), "dd")
        Dim sMonth As String
        sMonth = Format(Now(), "MM")
        Dim sYear As String
        sYear = Format(Now(), "yy")
        If Dir(AppPath & "\" & "Logs", vbDirectory) = "" Then
            MkDir(AppPath & "\" & "Logs")
        End If
        Dim SyncLog As String = AppPath & "\" & "Logs" & "\" & "ATZSN" & sDay & sMonth & sYear & ".LOG"
        Dim SearchLogs As String
        SearchLogs = Dir(SyncLog)
        On Error Resume Next
        If SearchLogs <> "" Then

            FileOpen(aFnum, SyncLog, OpenMode.Append)
        Else
            FileOpen(aFnum, SyncLog, OpenMode.Output)
            PrintLine(aFnum, "#Software Service: " & PRITEVIK_TITLE)
            PrintLine(aFnum, "#Version: " & CurVersion)
            PrintLine(aFnum, "#UPDate: " & ATZSVRUpTime)
            PrintLine(aFnum, "#Date: " & Now)
            PrintLine(aFnum, "#Fields: date time c-ip cs-username s-sitename s-computername s-ip cs-method cs-uri-stem cs-uri-query sc-status sc-win32-status sc-bytes cs-bytes time-taken s-port cs-version cs(User-Agent) cs(Cookie) cs(Referer)")
        End If
        ' The cs-bytes column is iByteTot, except that for ATZCode "SNTP" a sentB of 48 gives 48.
        Dim BsentA As Long
        If ATZCode = "SNTP" Then
            If sentB = 48 Then
                BsentA = 48
            ElseIf sentB = 0 Then
                BsentA = iByteTot
            End If
        Else
            BsentA = iByteTot
        End If
        Dim BytesB As String
        BytesB = Trim(BytesD)
        BytesB = Replace(BytesB, vbCrLf, "", 1, 20)

        ' Writes one IIS-style line: date, time, client address, fixed site and method fields,
        ' bytes sent and received, the port, the protocol text and the transport.
        PrintLine(aFnum, Format(Now(), "yyyy-MM-dd") & " " & Format(Now(), "HH:mm:ss") & " " & RequestIP & " - ATZSN5 " & ATZHostN & " " & GetUserN & " " & ATZHostIP & " GET TIME - 0 0 " & sentB & " " & BsentA & " 0 " & ReqP & " " & ATZCode & " " & ATZType & " - ")

        FileClose(aFnum)
        Monitor.Exit(ATZLogLock)
    End Sub
#End Region
End Module
