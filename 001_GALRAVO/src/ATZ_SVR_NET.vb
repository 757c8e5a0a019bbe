' Runs a network time server together with the upstream sync that sets its clock. Listener threads
' accept TCP connections and asynchronous UDP receives answer datagrams for five services: the
' Time protocol (seconds since 1900), Unix time (seconds since 1970), Daytime text, a 24-byte
' private protocol and SNTP. Each reply is built from the local clock, and each client is first
' checked by ATZUserDenied. SyncATZSVR queries one remote server over NTP or the Time protocol,
' and OnUDPReceive with GoMilli, or OnTCPReceive, turns the answer into UTC and sets the Windows
' clock. ATZUserDenied refuses every client until such a sync has set ATZSNSVRUp. ReadATZFile sets
' the ports, flags and server list and starts the enabled listeners through LoadATZServers, and
' the UI follows all traffic through events raised on frmEvs.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Math

Module ATZ_SVR_NET
  ''' <summary>
  ''' Window message number for a close request, for use with PostMessage.
  ''' </summary>
  Public Const WM_CLOSE As Int32 = &H10
  ''' <summary>
  ''' Win32 PostMessage through its ANSI entry point: it queues the message for the window's thread
  ''' and returns without waiting for it to be handled.
  ''' </summary>
  Public Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As IntPtr,
                    ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As Long) As Long

  ''' <summary>
  ''' Counts how often GoMilli found two successive large sync results more than SSysTimeT seconds
  ''' apart from each other.
  ''' </summary>
  Public timetest As Int16
  ''' <summary>
  ''' Colour name read from the registry; ReadATZFile writes Blue when the value is missing.
  ''' </summary>
  Public ATZSNColor As String
  Public gcSVR As Int16
  ''' <summary>
  ''' UTC time produced by the last sync answer, set by GoMilli and OnTCPReceive even when the clock
  ''' is then left unchanged.
  ''' </summary>
  Public followSyncD As Date
  '################ SNTP Code
  Public forcedSync As Boolean
  ''' <summary>
  ''' Local time of the last request answered on each port; the number in each name is that port's
  ''' default.
  ''' </summary>
  Public date13, date37, date123, date519, date3777 As Date
  Public lastTCP, lastUDP As String
  Public PRITEVIKSyncC As Int32
  Public lABT As Form
  ''' <summary>
  ''' Window position, parsed from the registry value ATZGUIXY written as x,y.
  ''' </summary>
  Public ATZsx, ATZsy As Int32
  ''' <summary>
  ''' Sync attempt counter used while SSysTime is on: 1 and 2 store a result in ATZSync1D and
  ''' ATZSync2D, and a third call resets it to 0 without storing anything.
  ''' </summary>
  Public ATZstries As Int16
  Public ATZSync1D, ATZSync2D As Date
  ''' <summary>
  ''' False until a sync has set the clock. While it is False ATZUserDenied refuses every client,
  ''' and a failed confirmation in GoMilli or OnTCPReceive sets it back to False.
  ''' </summary>
  Public ATZSNSVRUp As Boolean
  ''' <summary>
  ''' ATZSyncErr keeps the message of the last exception in SyncATZSVR; ATZFWRules holds the whole
  ''' rule file joined into one string.
  ''' </summary>
  Public ATZSyncErr, ATZFWRules As String
  ''' <summary>
  ''' Upper bound of ATZFWSpl, so the rule loop runs from 0 to this value inclusive.
  ''' </summary>
  Public ATZFIPNum As Int16
  Public ATZFWSpl() As String
  ''' <summary>
  ''' True: an address matching a rule is refused. False: only matching addresses are served.
  ''' </summary>
  Public ATZSBlock As Boolean
  ''' <summary>
  ''' With SSysTime on, a result more than SSysTimeT seconds from the local clock is applied only
  ''' after two such results agree with each other within SSysTimeT.
  ''' </summary>
  Public SSysTime As Boolean
  Public SSysTimeT As Int32
  ''' <summary>
  ''' Enables the per-sync log written by ATZSyncLog.
  ''' </summary>
  Public LocLogs As Boolean

#Region "Declared Functions"

  ''' <summary>
  ''' Mirrors the Win32 SYSTEMTIME layout of eight 16-bit fields, and the field order must stay as
  ''' it is because the structure is passed by reference to SetSystemTime. Dim members of a
  ''' structure are public.
  ''' </summary>
  Public Structure SYSTEMTIME
    Dim wYear As Int16
    Dim wMonth As Int16
    Public wDayOfWeek As Int16
    Dim wDay As Int16
    Dim wHour As Int16
    Dim wMinute As Int16
    Dim wSecond As Int16
    Dim wMilliseconds As Int16
  End Structure

  ''' <summary>
  ''' Sets the Windows clock from a SYSTEMTIME holding UTC; it ignores wDayOfWeek, needs the right
  ''' to change the system time and returns zero on failure.
  ''' </summary>
  Public Declare Function SetSystemTime Lib "KERNEL32.DLL" (ByRef lpSystemTime As SYSTEMTIME) As Integer

#End Region

#Region "DEC and INC"
  ''' <summary>
  ''' Client socket for the upstream sync; SyncATZSVR replaces it with a new socket on each run, and
  ''' the completion callbacks end their operations on it.
  ''' </summary>
  Public sATZcs As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
  ''' <summary>
  ''' 48-byte NTP request; only byte 0 and the transmit timestamp in bytes 40 to 47 are non-zero
  ''' when it is sent.
  ''' </summary>
  Private NTPData(47) As Byte
  ''' <summary>
  ''' Receives the 48-byte NTP reply; OnUDPReceive decodes its receive timestamp at offset 32 and
  ''' its transmit timestamp at offset 40.
  ''' </summary>
  Private newNTP(47) As Byte
  ''' <summary>
  ''' Filled by EndReceiveFrom with the address of the server that answered; OnUDPReceive turns it
  ''' into ATZSvrSync.
  ''' </summary>
  Private RemIPE As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
  ''' <summary>
  ''' The four big-endian bytes of a Time protocol answer, written by the read that SyncATZSVR
  ''' starts.
  ''' </summary>
  Private INByte37(3) As Byte
  ''' <summary>
  ''' NTP timestamp refreshed by each accepted sync answer: after the clock is set in GoMilli, and
  ''' before the checks in OnTCPReceive. SendNTP123 sends it as the reference timestamp.
  ''' </summary>
  Public LastNTP(7) As Byte
  ''' <summary>
  ''' Transmit timestamp of the outgoing request, kept so ReplyMatchesRequest can compare it with
  ''' the reply's originate field.
  ''' </summary>
  Public TransMTS(7) As Byte
  Public RecSNTP(7) As Byte
  ''' <summary>
  ''' Fraction bytes of the timestamp most recently decoded by GoMilli, which is the server's
  ''' transmit fraction once GoMilli has run at offset 40. Version 4 SNTP replies send these bytes
  ''' as the reference ID when ATZStratum is 2.
  ''' </summary>
  Public LastFra(3) As Byte
  ''' <summary>
  ''' Octets of the IPv4 address of the server last synced over NTP, sent as the reference ID of
  ''' version 3 SNTP replies.
  ''' </summary>
  Public ATZSvrSync(3) As Byte
  ''' <summary>
  ''' Sync protocol: 123 uses NTP over UDP and 37 the Time protocol over TCP; SyncATZSVR resets any
  ''' other value to 123.
  ''' </summary>
  Public ATZDSP As String = "123"

  '###################Offical ATZS Server
  Public ATZ_SyncThread As Thread
  ''' <summary>
  ''' Largest number of distinct client addresses ATZUserDenied serves; the value 32767 turns the
  ''' limit off.
  ''' </summary>
  Public ATZ_MClients As Int32
  ''' <summary>
  ''' Server list read from the list file; TotalTimeS holds the index of the last filled entry.
  ''' </summary>
  Public ATZ_Svrs(149) As ATZ_Servers 'This declares 150 elements ...
  ''' <summary>
  ''' Indices into ATZ_Svrs of the servers in the selected region, filled by CalcRandR from index 1
  ''' up to ATZ_Count; index 0 is not written.
  ''' </summary>
  Private ATZ_Regions(149) As Int16 'This declares 150 elements ...
  ''' <summary>
  ''' UTC time of the last GrabATZST call.
  ''' </summary>
  Public ATZ_TimeS As Date
  ''' <summary>
  ''' Milliseconds since 2002 encoded by the last GrabATZST call.
  ''' </summary>
  Public ATZ_SentD As Double
  ''' <summary>
  ''' Millisecond part of the local clock read by the last GrabTime call, kept as text.
  ''' </summary>
  Public ATZ_SentS As String
  ''' <summary>
  ''' Run counter kept in the registry value ATZSVRUses and raised by one on each ReadATZFile.
  ''' </summary>
  Public ATZ_Uses As Int32
  Public svrStamp As String
  ''' <summary>
  ''' NTP sync arithmetic in milliseconds since 1900: the client send and receive times, the server
  ''' receive and transmit times, and the delay and offset that GoMilli derives from them.
  ''' </summary>
  Private SvrRecv, SvrTran, LocRecv, LocTran, RootDelay, RootOffset As Double

  ''' <summary>
  ''' Registry key of the settings, and the name of the value looked up under SURegistry.
  ''' </summary>
  Public ATZ_Soft As Object = "Software\Atomic Time Zone Server"
  Public ATZ_Root As Object = "Atomic Time Zone Server.NET"

#End Region

#Region "Functions"

  ''' <summary>
  ''' Host name of the upstream time server; ReadATZFile sets a default and replaces it with the
  ''' registry value when one exists.
  ''' </summary>
  Public ATZDSyncH As String
  ''' <summary>
  ''' Sync interval, as a count of the unit named in SecStr.
  ''' </summary>
  Public SyncV As Int32
  ''' <summary>
  ''' SecsToWait is the sync interval in seconds, from CalcIntC. Failed or suspect syncs set
  ''' SecsWaited to SecsToWait less 10 or less 3, and a confirmed correction sets it to 0.
  ''' </summary>
  Public SecsToWait, SecsWaited As Int32
  ''' <summary>
  ''' Interval unit; CalcIntC reads only its first three letters, so Minutes/s and Minute/s both
  ''' mean minutes.
  ''' </summary>
  Public SecStr As String
  ''' <summary>
  ''' Region code; CalcRandR keeps the servers whose name ends in these two characters.
  ''' </summary>
  Public GlobalTZCode As String
  ''' <summary>
  ''' When True, SyncATZSVR first picks a random server of the region through GrabRandom.
  ''' </summary>
  Public RandomSync As Boolean
  ''' <summary>
  ''' After ReadATZFile, the index of the last server loaded, which is the count less one.
  ''' </summary>
  Public TotalTimeS As Int16
  Public ATZ_Count As Int16
  ''' <summary>
  ''' Selects the numeric GrabMJulian answer instead of the spelled-out date for Daytime requests.
  ''' </summary>
  Public UseJulian As Boolean
  ''' <summary>
  ''' Stratum byte sent in SNTP replies; the value 2 also makes version 4 replies carry LastFra as
  ''' their reference ID.
  ''' </summary>
  Public ATZStratum As Int16
  ''' <summary>
  ''' Event source the UI listens to for traffic, source and random-server notices.
  ''' </summary>
  Public frmEvs As New FormEvents
  ''' <summary>
  ''' LastSyncM is the display text of the last accepted sync; GlobalLast is the last address
  ''' checked by ATZUserDenied.
  ''' </summary>
  Public LastSyncM, GlobalLast As String
  Public WinChangeTime As Boolean
  ''' <summary>
  ''' Listening ports, each read from the last field of its registry value or set to its default on
  ''' first start.
  ''' </summary>
  Public prt123, prt13, prt37, prt3777, prt519 As Int16
  Public TotalTCP, TotalUDP As Int32
  ''' <summary>
  ''' Replies sent per port and transport. Each counter rises after a send that did not throw,
  ''' except the Unix counters, which rise before the send.
  ''' </summary>
  Public Total13T, Total13U, Total37T, Total37U As Int32
  Public Total123U As Int32
  Public Total519T, Total519U, Total3777T, Total3777U As Int32
  ''' <summary>
  ''' Address of the last client seen on each port, recorded before the firewall check.
  ''' </summary>
  Public l13IP, l37IP, l123IP, l519IP, l3777IP As String
  ''' <summary>
  ''' Enable flags read from the registry: an e flag switches a protocol on, and its t and u flags
  ''' switch its TCP and UDP listeners.
  ''' </summary>
  Public s123u, s37t, s37u, s13u, s13t, s3777t, s3777u, s519t, s519u As Boolean
  Public s123e, s37e, s13e, s3777e, s519e As Boolean
  Public udp123S As Socket 'SNTPv4
  ''' <summary>
  ''' Receive buffer for SNTP; indexes 0 to 4096 give 4097 bytes, while each receive asks for at
  ''' most 4096.
  ''' </summary>
  Private udp123b(4096) As Byte
  ''' <summary>
  ''' Taken from the fifth field of the Settings value; it is 36 when that field is missing or not
  ''' numeric.
  ''' </summary>
  Public NTPVer As Int16
#Region "TCP3777"
  'ATZ Set
  Public tcp3777s As TcpListener
  ''' <summary>
  ''' Listener, last accepted socket and accept thread for port 3777; LoadATZServers starts the
  ''' thread only while tcp3777T is Nothing.
  ''' </summary>
  Public tcp3777c As Socket
  Public tcp3777T As Thread
#End Region
#Region "UDP3777"
  Public udp3777s, udp3777c As Socket
  Private udp3777b(4096) As Byte
#End Region
#Region "TCP13"
  'Daytime Set
  Public tcp13s As TcpListener
  Public tcp13c As Socket
  Public tcp13T As Thread
#End Region
#Region "UDP13"
  Public udp13s, udp13c As Socket
  Private udp13b(4096) As Byte
#End Region
#Region "TCP37"
  Public tcp37s As TcpListener
  Public tcp37c As Socket
  Public tcp37T As Thread
#End Region
#Region "UDP37"
  Public udp37s, udp37c As Socket
  Private udp37b(4096) As Byte
#End Region
#Region "TCP519"
  Public tcp519s As TcpListener
  Public tcp519c As Socket
  Public tcp519T As Thread
#End Region
#Region "UDP519"
  Public udp519s, udp519c As Socket
  Private udp519b(4096) As Byte
#End Region

  ''' <summary>
  ''' Every list-file line after the header and before the first empty line, comment lines included,
  ''' joined with line breaks.
  ''' </summary>
  Public ATZSvrInfo As String
  ''' <summary>
  ''' Set to the local time of the first successful sync and kept afterwards; it heads each new log
  ''' file.
  ''' </summary>
  Public ATZSVRUpTime As String
  ''' <summary>
  ''' Index into ATZ_Svrs of the server that GrabRandom picked.
  ''' </summary>
  Public TimeStat As Int16
  ''' <summary>
  ''' Distinct client addresses seen so far, each followed by a colon; ATZUserDenied counts this
  ''' list and extends it.
  ''' </summary>
  Public ATZSCUsers As String
  ''' <summary>
  ''' TSRemoteHost is the server the next sync contacts; ATZHostName comes from the registry value
  ''' ATZServer.
  ''' </summary>
  Public TSRemoteHost, ATZHostName As String
  Public TSRemoteName As String
  ''' <summary>
  ''' Sets PRITEVIKLogin before calling PRITEVIK_Connect and resets it to False if the call throws,
  ''' so it remains True only after a normal return.
  ''' </summary>
  Public Sub PRITEVIKThread()
    Try
      PRITEVIKLogin = True
      Dim PRITEVIK As New PRITEVIK_Connect.PRITEVIK_ConnectI

      PRITEVIK.PRITEVIK_Connect()
    Catch ex As Exception
      'System Object Access Denied
      PRITEVIKLogin = False
    End Try
  End Sub

  Public PRITEVIK_PIDT As Thread
  Public AboutLoad, ATZLogs As Boolean
  Public RunatStart, RunStartup, OpenMinned As Boolean
  Private Const ATZStartSVC As String = "There was an Error Starting: "

#End Region

#Region "General Thread/Sub Functions"
  ''' <summary>
  ''' Returns True to refuse a client. The checks run in order: no service until a sync has
  ''' succeeded, then the prefix rules, then the distinct-client cap. Rules are compared as text, so
  ''' rule 10.1 also matches 10.15.0.1.
  ''' </summary>
  Public Function ATZUserDenied(ByVal thisIP As String) As Boolean
    'The firewall rules are prefixes of IP addresses; ATZSBlock decides
    'whether a matching address is blocked or allowed.
    GlobalLast = thisIP
    ' Every request is refused until GoMilli or OnTCPReceive has set ATZSNSVRUp.
    If ATZSNSVRUp = False Then Return True
    Dim subV As Int16
    Dim FLF As Boolean
    Try
      If ATZFWRules <> "" Then
        For subV = 0 To ATZFIPNum
          ' The empty entry after a closing colon matches no address.
          If ATZFWSpl(subV) <> "" And Left(ATZFWSpl(subV), Len(ATZFWSpl(subV))) = Left(thisIP, Len(ATZFWSpl(subV))) Then
            ' In block mode the first match refuses the client; in allow mode a match only sets
            ' FLF and ends the search.
            If ATZSBlock = True Then Return True Else FLF = True : Exit For
          End If
        Next
      End If
    Catch ex As Exception
      ' Any failure while matching refuses the client.
      Return True
    End Try

    ' In allow mode an address that matched no rule is refused, and with no rules at all every
    ' address is refused.
    If ATZSBlock = False And FLF = False Then Return True

    'Client limit
    If ATZ_MClients <> 32767 Then
      ' The first address seeds the list. Worked case: ATZSCUsers a:b: splits into a, b and an
      ' empty last entry, so UBound is 2, the number of listed addresses.
      If ATZSCUsers = "" Then _
        ATZSCUsers = thisIP & ":"
      Dim atzS() As String = Split(ATZSCUsers, ":")
      If InStr(1, ATZSCUsers, thisIP) = 0 Then
        ' With ATZ_MClients 100, a new address is refused once 100 are listed; otherwise it is
        ' appended.
        If UBound(atzS) >= ATZ_MClients Then Return True
        ATZSCUsers = ATZSCUsers & thisIP & ":"
      Else
        If UBound(atzS) >= ATZ_MClients + 1 Then Return True
      End If
    End If

    Return False
  End Function

#Region "UNIX - 519"
  ''' <summary>
  ''' Accept loop for its own thread: it blocks in AcceptSocket, hands each connection to the thread
  ''' pool, and ends only when AcceptSocket throws, as after tcp519s.Stop in StopATZServers; that
  ''' exception is swallowed. The port-only TcpListener constructor listens on all local addresses.
  ''' </summary>
  Public Sub Unix_TCP_Start()
    tcp519s = New TcpListener(prt519)
    Try
      tcp519s.Start()
      While True
        ' tcp519c is overwritten by every accept; each pool item owns the socket it was given.
        tcp519c = tcp519s.AcceptSocket() 'listens
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Unix_TCPRequest), tcp519c)
      End While
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Pool work item: it either refuses and closes the connection, or logs the request and lets
  ''' SendUnixRequest answer and close.
  ''' </summary>
  Private Sub Unix_TCPRequest(ByVal client As Object)
    Dim sClient As Socket = CType(client, Socket)
    Try
      Dim rHost As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString
      l519IP = rHost
      If ATZUserDenied(rHost) Then sClient.Close() : Exit Sub
      If ATZLogs = True Then ATZWLOG("Unix", rHost, prt519, 4, "UnixTime", "TCP")
      date519 = Now
      SendUnixRequest(sClient, True, sClient.RemoteEndPoint)
    Catch ex As Exception
      ' The client reset the connection before it was answered.
      sClient.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Shared by the TCP and UDP paths: sClient is the connected socket for TCP and the listener for
  ''' UDP, and tEnd is used only for UDP. BitConverter gives little-endian bytes on Windows, so
  ''' taking bytes 3 down to 0 sends the low 32 bits big-endian: 1700000000 is 0x6553F100 and goes
  ''' out as 65 53 F1 00.
  ''' </summary>
  Public Sub SendUnixRequest(ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint)
    'Unix Timestamp is seconds elapsed since 01-01-1970 00:00:00
    Dim resultTime As Long = DateDiff("s", DateSerial(1970, 1, 1), Date.UtcNow)
    Dim arrayTime() As Byte
    arrayTime = BitConverter.GetBytes(resultTime)

    'Big-endian order of the lower 4 bytes (32 bits).
    Dim sendArray(3) As Byte
    sendArray(0) = arrayTime(3)
    sendArray(1) = arrayTime(2)
    sendArray(2) = arrayTime(1)
    sendArray(3) = arrayTime(0)

    ' The Finally closes the TCP connection whether or not the send failed.
    If tcpB = True Then
      Try
        frmEvs.RaiseDataOu(True)
        Total519T = Total519T + 1
        sClient.Send(sendArray)
      Catch ex As Exception
      Finally
        sClient.Close()
      End Try
    Else
      Try
        'Message is sent back!
        frmEvs.RaiseDataOu(False)
        Total519U = Total519U + 1
        ' The reply leaves through the listening socket toward the sender's endpoint.
        udp519s.SendTo(sendArray, 0, sendArray.Length, SocketFlags.None, tEnd)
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
      ' The caller returns at once on -1, so the next receive is posted here with the same buffer
      ' and handler to keep the listener answering.
      sUDP.BeginReceiveFrom(bBuf, 0, 4096, SocketFlags.None, remEP, onReceive, Nothing)
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Closing completes the pending receive. Its EndReceiveFrom then throws ObjectDisposedException,
  ''' which EndUDPReceive does not catch and the handler swallows, so no further receive is posted.
  ''' </summary>
  Public Sub udp519Stop()
    udp519s.Close()
  End Sub

  Public Sub udp519Start()
    ' Binds to the first address Dns.Resolve returns for this host, not to every local interface.
    ' A second start without a stop fails at Bind, and LoadATZServers shows the error.
    Dim Ip519endPoint As New IPEndPoint(Dns.Resolve(Dns.GetHostName()).AddressList(0), prt519)
    udp519s = New Socket(Ip519endPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
    udp519s.Bind(Ip519endPoint)
    Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
    ' The first receive lands in udp13b; the Unix handler uses only the byte count and the sender,
    ' so the buffer's contents do not affect the reply.
    udp519s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, Remote, AddressOf udp519RCV, Nothing)
  End Sub

  ''' <summary>
  ''' Completion handler and loop of the UDP listener: it ends this receive, posts the next one
  ''' before any other work, then checks the client and answers. A refused or empty datagram gets no
  ''' reply but still raises RaiseDataIn.
  ''' </summary>
  Public Sub udp519RCV(ByVal ar As IAsyncResult)
    Try
      Dim TempEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      Dim newRead As Int32
      newRead = EndUDPReceive(udp519s, udp519b, ar, TempEndPoint, AddressOf udp519RCV)
      ' EndUDPReceive has already posted the next receive.
      If newRead < 0 Then Exit Sub
      Dim rHost As String = CType(TempEndPoint, IPEndPoint).Address.ToString
      l519IP = rHost
      frmEvs.RaiseDataIn(False)
      Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      ' TempEndPoint, not Remote, holds this sender, so the new receive cannot overwrite the
      ' address the reply goes to.
      udp519s.BeginReceiveFrom(udp519b, 0, 4096, SocketFlags.None, Remote, AddressOf udp519RCV, Nothing)
      If ATZUserDenied(rHost) Then Exit Sub
      If newRead > 0 Then
        date519 = Now
        SendUnixRequest(udp519s, False, TempEndPoint)
        If ATZLogs = True Then ATZWLOG("Unix", rHost, prt519, 4, "UnixTime", "UDP", newRead)
      End If
    Catch ex As Exception
    End Try
  End Sub

#End Region

#Region "Time - 37"
  ''' <summary>
  ''' Same accept loop as Unix_TCP_Start, for the Time protocol port.
  ''' </summary>
  Public Sub Time_TCP_Start()
    tcp37s = New TcpListener(prt37)
    Try
      tcp37s.Start()
      While True
        tcp37c = tcp37s.AcceptSocket() 'listens
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Time_TCPRequest), tcp37c)
      End While
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Unlike the Unix path, the log line is written after the answer is sent.
  ''' </summary>
  Private Sub Time_TCPRequest(ByVal client As Object)
    Dim sClient As Socket = CType(client, Socket)
    Try
      Dim rHost As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString
      l37IP = rHost
      If ATZUserDenied(rHost) Then sClient.Close() : Exit Sub
      date37 = Now
      Send37Request(sClient, True, sClient.RemoteEndPoint)
      If ATZLogs = True Then ATZWLOG("Time", rHost, prt37, 4, "Time Service (868)", "TCP")
    Catch ex As Exception
      ' The client reset the connection before it was answered.
      sClient.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Seconds since 1900 exceed the Int32 range but fit in a Long; only the low 32 bits go out, to
  ''' be read as unsigned. A count of 3913056000 is 0xE93C7F00 and is sent as E9 3C 7F 00.
  ''' </summary>
  Public Sub Send37Request(ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint)
    'Time protocol: seconds elapsed since 01-01-1900 00:00:00
    Dim resultTime As Long = DateDiff("s", DateSerial(1900, 1, 1), Date.UtcNow)
    Dim arrayTime() As Byte
    arrayTime = BitConverter.GetBytes(resultTime)

    'Big-endian order of the lower 4 bytes (32 bits).
    Dim sendArray(3) As Byte
    sendArray(0) = arrayTime(3)
    sendArray(1) = arrayTime(2)
    sendArray(2) = arrayTime(1)
    sendArray(3) = arrayTime(0)

    If tcpB = True Then
      ' TCP connection
      Try
        frmEvs.RaiseDataOu(True)
        sClient.Send(sendArray)
        Total37T = Total37T + 1
      Catch ex As Exception
      Finally
        sClient.Close()
      End Try
    Else
      'UDP Connection
      Try
        'Message is sent back!
        frmEvs.RaiseDataOu(False)
        udp37s.SendTo(sendArray, 0, sendArray.Length, SocketFlags.None, tEnd)
        Total37U = Total37U + 1
      Catch ex As Exception
      End Try
    End If
  End Sub

  Public Sub udp37Stop()
    udp37s.Close()
  End Sub

  ''' <summary>
  ''' Binds like udp519Start. Every receive of the Time listener uses udp13b, the Daytime buffer,
  ''' and udp37RCV reads only the byte count and the sender.
  ''' </summary>
  Public Sub udp37Start()
    Dim Ip37endPoint As New IPEndPoint(Dns.Resolve(Dns.GetHostName()).AddressList(0), prt37)
    udp37s = New Socket(Ip37endPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
    udp37s.Bind(Ip37endPoint)
    Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
    udp37s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, Remote, AddressOf udp37RCV, Nothing)
  End Sub

  ''' <summary>
  ''' Same receive loop as udp519RCV, answered by Send37Request.
  ''' </summary>
  Public Sub udp37RCV(ByVal ar As IAsyncResult)
    Try
      Dim TempEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      Dim newRead As Int32
      newRead = EndUDPReceive(udp37s, udp13b, ar, TempEndPoint, AddressOf udp37RCV)
      If newRead < 0 Then Exit Sub
      Dim rHost As String = CType(TempEndPoint, IPEndPoint).Address.ToString
      l37IP = rHost
      frmEvs.RaiseDataIn(False)
      Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      udp37s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, Remote, AddressOf udp37RCV, Nothing)
      If ATZUserDenied(rHost) Then Exit Sub
      If newRead > 0 Then
        date37 = Now
        Send37Request(udp37s, False, TempEndPoint)
        If ATZLogs = True Then ATZWLOG("Time", rHost, prt37, 4, "Time Service (868)", "UDP", newRead)
      End If
    Catch ex As Exception
    End Try
  End Sub

#End Region

#Region "DTS - 13"

  ''' <summary>
  ''' Same accept loop as Unix_TCP_Start, for the Daytime port.
  ''' </summary>
  Public Sub DTS_TCP_Start()
    tcp13s = New TcpListener(prt13)
    Try
      tcp13s.Start()
      While True
        tcp13c = tcp13s.AcceptSocket() 'listens
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf DTS_TCPRequest), tcp13c)
      End While
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The request is never read: the text is sent as soon as the connection passes the check. R
  ''' stays 0, so the log shows no bytes in.
  ''' </summary>
  Private Sub DTS_TCPRequest(ByVal client As Object)
    Dim sClient As Socket = CType(client, Socket)
    Try
      Dim rHost As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString
      l13IP = rHost
      If ATZUserDenied(rHost) Then sClient.Close() : Exit Sub
      Dim R As Int32
      SendDTSRequest(sClient, True, sClient.RemoteEndPoint, R)
    Catch ex As Exception
      ' The client reset the connection before it was answered.
      sClient.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Builds the Daytime text once and sends it over TCP or UDP; InByt is used only for the log. The
  ''' default form is weekday, month name, day and year, then HH:mm:ss and -UTC, with names from the
  ''' current culture.
  ''' </summary>
  Public Sub SendDTSRequest(ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint, ByVal InByt As Int32)
    date13 = Now
    Dim bytesD As String = ""
    'With UseJulian the server sends the Julian Day Number format
    If UseJulian = True Then
      bytesD = GrabMJulian()
    Else
      bytesD = Format(Date.UtcNow, "dddd, MMMM dd, yyyy") & " " & Format(Date.UtcNow, "HH:mm:ss") & "-UTC"
    End If

    ' Both text forms are plain ASCII apart from the line feeds that GrabMJulian adds.
    Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(bytesD)
    Dim rHost As String = CType(tEnd, System.Net.IPEndPoint).Address.ToString
    If tcpB = True Then
      Try
        frmEvs.RaiseDataOu(True)
        sClient.Send(sendBytes)
        Total13T = Total13T + 1
        ' The length of the text is logged as the bytes sent.
        If ATZLogs = True Then ATZWLOG("DTS", rHost, prt13, bytesD.Length, "DayTime Service", "TCP", InByt)
      Catch ex As Exception
      Finally
        sClient.Close()
      End Try
    Else
      Try
        'Message is sent back!
        frmEvs.RaiseDataOu(False)
        udp13s.SendTo(sendBytes, 0, sendBytes.Length, SocketFlags.None, tEnd)
        Total13U = Total13U + 1
        If ATZLogs = True Then ATZWLOG("DTS", rHost, prt13, bytesD.Length, "DayTime Service", "UDP", InByt)
      Catch ex As Exception
      End Try
    End If
  End Sub

  Public Sub udp13Stop()
    udp13s.Close()
  End Sub

  ''' <summary>
  ''' Binds like udp519Start; receives go into udp13b.
  ''' </summary>
  Public Sub udp13Start()
    Dim Ip13endPoint As New IPEndPoint(Dns.Resolve(Dns.GetHostName()).AddressList(0), prt13)
    udp13s = New Socket(Ip13endPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
    udp13s.Bind(Ip13endPoint)
    Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
    udp13s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, Remote, AddressOf udp13RCV, Nothing)
  End Sub

  ''' <summary>
  ''' Same receive loop as udp519RCV; the received byte count is passed on for the log.
  ''' </summary>
  Public Sub udp13RCV(ByVal ar As IAsyncResult)
    Try
      Dim TempEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      Dim newRead As Int32
      newRead = EndUDPReceive(udp13s, udp13b, ar, TempEndPoint, AddressOf udp13RCV)
      If newRead < 0 Then Exit Sub
      Dim rHost As String = CType(TempEndPoint, IPEndPoint).Address.ToString
      l13IP = rHost
      frmEvs.RaiseDataIn(False)
      Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      udp13s.BeginReceiveFrom(udp13b, 0, 4096, SocketFlags.None, Remote, AddressOf udp13RCV, Nothing)
      If ATZUserDenied(rHost) Then Exit Sub
      If newRead > 0 Then SendDTSRequest(udp13s, False, TempEndPoint, newRead)
    Catch ex As Exception
    End Try
  End Sub

#End Region

#Region "ATZ Server"
  ''' <summary>
  ''' Same accept loop as Unix_TCP_Start, for port 3777.
  ''' </summary>
  Public Sub ATZ_SVR_Start()
    tcp3777s = New TcpListener(prt3777)
    Try
      tcp3777s.Start()
      While True
        tcp3777c = tcp3777s.AcceptSocket() 'listens
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ProcessATZRequest), tcp3777c)
      End While
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Reads one Receive of at most 1024 bytes and answers only when it returned exactly 24. A
  ''' request split over several segments, or of any other length, just closes the connection.
  ''' </summary>
  Private Sub ProcessATZRequest(ByVal client As Object)
    Dim sClient As Socket = CType(client, Socket)
    Try
      Dim rHost As String = CType(sClient.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString
      l3777IP = rHost
      If ATZUserDenied(rHost) Then sClient.Close() : Exit Sub
      Dim alBytes(1024) As Byte
      Dim abRead As Int32
      abRead = sClient.Receive(alBytes, 1024, SocketFlags.None)
      frmEvs.RaiseDataIn(True)
      ' Logging comes before the length test, so malformed requests are logged too.
      If ATZLogs = True Then ATZWLOG("ATZSP", l3777IP, prt3777, 24, "ATZ Server Client", "TCP", abRead)
      If abRead = 24 Then
        Dim bTim(23) As Byte
        Buffer.BlockCopy(alBytes, 0, bTim, 0, 24)
        sendATZRequest(bTim, sClient, True, sClient.RemoteEndPoint, abRead)
      Else
        sClient.Close()
      End If
    Catch ex As Exception
      ' The client reset or dropped the connection before its request was read.
      sClient.Close()
    End Try
  End Sub


  ''' <summary>
  ''' Checks a 24-byte request and sends the 24-byte answer. tcpB picks the transport: after a TCP
  ''' reply the connected socket is closed, while UDP replies go through the listener to tEnd.
  ''' </summary>
  Public Sub sendATZRequest(ByVal ATZSP() As Byte, ByVal sClient As Socket, ByVal tcpB As Boolean, ByVal tEnd As EndPoint, ByVal inTot As Int32)
    date3777 = Now
    Dim subBy As String
    Dim bTimeByte(23) As Byte
    Dim arrTime() As Byte = GrabATZST()
    ' Bytes 0, 1 and 3 must hold fixed values, and byte 2 is not tested. A mismatch closes a TCP
    ' connection and sends nothing over UDP.
    If ((ATZSP(0) <> &H41) Or ATZSP(1) <> &H54 Or ATZSP(3) <> &H43) Then
      If tcpB = True Then sClient.Close()
    Else
      subBy = Chr(ATZSP(4))
      ' Eight fixed header bytes start every answer.
      bTimeByte(0) = &H41
      bTimeByte(1) = &H54
      bTimeByte(2) = &H5A
      bTimeByte(3) = &H53
      bTimeByte(4) = &H5
      bTimeByte(5) = &H55
      bTimeByte(6) = &H54
      bTimeByte(7) = &H43
      ' Request bytes 8 to 15 are returned unchanged.
      bTimeByte(8) = ATZSP(8)
      bTimeByte(9) = ATZSP(9)
      bTimeByte(10) = ATZSP(10)
      bTimeByte(11) = ATZSP(11)
      bTimeByte(12) = ATZSP(12)
      bTimeByte(13) = ATZSP(13)
      bTimeByte(14) = ATZSP(14)
      bTimeByte(15) = ATZSP(15)
      ' Bytes 16 to 23 carry the timestamp from GrabATZST.
      bTimeByte(16) = arrTime(0)
      bTimeByte(17) = arrTime(1)
      bTimeByte(18) = arrTime(2)
      bTimeByte(19) = arrTime(3)
      bTimeByte(20) = arrTime(4)
      bTimeByte(21) = arrTime(5)
      bTimeByte(22) = arrTime(6)
      bTimeByte(23) = arrTime(7)
      If tcpB = True Then
        Try
          frmEvs.RaiseDataOu(True)
          sClient.Send(bTimeByte, 24, SocketFlags.None)
          Total3777T = Total3777T + 1
        Catch ex As Exception
        Finally
          sClient.Close()
        End Try
      Else
        'Message is sent back!
        Try
          frmEvs.RaiseDataOu(False)
          udp3777s.SendTo(bTimeByte, 0, 24, SocketFlags.None, tEnd)
          Total3777U = Total3777U + 1
        Catch ex As Exception
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' Encodes the current UTC time as 32-bit seconds since 2002 followed by a 32-bit binary
  ''' fraction, both big-endian, and leaves the time and the millisecond count in ATZ_TimeS and
  ''' ATZ_SentD.
  ''' </summary>
  Public Function GrabATZST() As Byte()
    Dim arrTime() As Byte
    Dim atzTime As Double
    'Milliseconds since 01-01-2002 UTC
    Dim TempB(7) As Byte
    ReDim arrTime(7)
    Dim X As Integer
    ' Whole seconds come from DateDiff; the millisecond part comes from the local clock, whose
    ' millisecond equals UTC's.
    atzTime = DateDiff(DateInterval.Second, DateSerial(2002, 1, 1), Date.UtcNow)
    ATZ_TimeS = Date.UtcNow
    atzTime = atzTime * 1000 + Now.Millisecond
    ATZ_SentD = atzTime
    Dim latzTime As Double
    Dim r2 As Double
    latzTime = atzTime / 1000.0
    ' The fraction is counted in units of 2^-32 s: 500 ms gives 2^31, which is the bytes 80 00 00
    ' 00.
    r2 = (mdiv(atzTime, 1000) * 2 ^ 32) / 1000.0
    Dim arTmp As Double = latzTime
    ' Base-256 digits of the seconds, with the most significant in arrTime(3); Int drops the
    ' fractional second at the last digit. CByte accepts only 0 to 255, so the count must stay
    ' below 2^32.
    For X = 3 To 0 Step -1
      Dim num1 As Double = 256 ^ X
      arrTime(X) = CByte(Int(arTmp / num1))
      arTmp -= arrTime(X) * num1
    Next
    arTmp = r2
    ' Fraction bytes are taken from the low end: arrTime(7) is the low byte and arrTime(4) the
    ' high one.
    For X = 7 To 4 Step -1
      arrTime(X) = CByte(Int(mdiv(arTmp, 256)))
      arTmp /= 256
    Next
    ' Reversing arrTime(0..3) makes the seconds big-endian; the fraction bytes are already in
    ' order.
    TempB(0) = arrTime(3)
    TempB(1) = arrTime(2)
    TempB(2) = arrTime(1)
    TempB(3) = arrTime(0)
    TempB(4) = arrTime(4)
    TempB(5) = arrTime(5)
    TempB(6) = arrTime(6)
    TempB(7) = arrTime(7)
    Return TempB
  End Function

  Public Sub UDP3777Stop()
    udp3777s.Close()
  End Sub

  ''' <summary>
  ''' Binds like udp519Start; this listener reads the request bytes from its own buffer.
  ''' </summary>
  Public Sub udp3777Start()
    Dim Ip3777endPoint As New IPEndPoint(Dns.Resolve(Dns.GetHostName()).AddressList(0), prt3777)
    udp3777s = New Socket(Ip3777endPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
    udp3777s.Bind(Ip3777endPoint)
    Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
    udp3777s.BeginReceiveFrom(udp3777b, 0, 4096, SocketFlags.None, Remote, AddressOf udp3777RCV, Nothing)
  End Sub
  'This allows for security checks before the ATZSP.
  Public Sub udp3777RCV(ByVal ar As IAsyncResult)
    Try
      Dim TempEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      Dim newRead As Int32
      newRead = EndUDPReceive(udp3777s, udp3777b, ar, TempEndPoint, AddressOf udp3777RCV)
      If newRead < 0 Then Exit Sub
      ' The request is copied before the next receive can write over the buffer.
      Dim bTim(23) As Byte
      Buffer.BlockCopy(udp3777b, 0, bTim, 0, 24)
      Dim rHost As String = CType(TempEndPoint, IPEndPoint).Address.ToString
      l3777IP = rHost
      frmEvs.RaiseDataIn(False)
      Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      udp3777s.BeginReceiveFrom(udp3777b, 0, 4096, SocketFlags.None, Remote, AddressOf udp3777RCV, Nothing)
      If ATZUserDenied(rHost) Then Exit Sub
      If ATZLogs = True Then ATZWLOG("ATZSP", l3777IP, prt3777, 24, "ATZ Server Client", "UDP", newRead)
      If newRead > 0 Then
        ' Only a datagram of exactly 24 bytes is answered, and logging happens before this test.
        If newRead = 24 Then
          sendATZRequest(bTim, udp3777s, False, TempEndPoint, newRead)
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub


  Public Sub UDP123Stop()
    udp123S.Close()
  End Sub

  ''' <summary>
  ''' Binds like udp519Start, to prt123.
  ''' </summary>
  Public Sub udp123Start()
    Dim Iptendtime123endPoint As New IPEndPoint(Dns.Resolve(Dns.GetHostName()).AddressList(0), prt123)
    udp123S = New Socket(Iptendtime123endPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
    udp123S.Bind(Iptendtime123endPoint)
    Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
    udp123S.BeginReceiveFrom(udp123b, 0, 4096, SocketFlags.None, Remote, AddressOf udp123RCV, Nothing)
  End Sub

  ''' <summary>
  ''' SNTP receive loop, in the same order as udp519RCV.
  ''' </summary>
  Public Sub udp123RCV(ByVal ar As IAsyncResult)
    Try
      Dim TempEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      Dim newRead As Int32
      newRead = EndUDPReceive(udp123S, udp123b, ar, TempEndPoint, AddressOf udp123RCV)
      If newRead < 0 Then Exit Sub
      ' The request is copied before the next receive can write over the buffer.
      Dim alTRAth(47) As Byte
      Buffer.BlockCopy(udp123b, 0, alTRAth, 0, 48)
      frmEvs.RaiseDataIn(False)
      Dim rHost As String = CType(TempEndPoint, IPEndPoint).Address.ToString
      l123IP = rHost
      Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
      udp123S.BeginReceiveFrom(udp123b, 0, 4096, SocketFlags.None, Remote, AddressOf udp123RCV, Nothing)
      If ATZUserDenied(rHost) Then Exit Sub
      If ATZLogs = True Then ATZWLOG("SNTP", l123IP, prt123, 48, "SNTP v4", "UDP", newRead)
      If newRead > 0 Then
        ' Only a request of exactly 48 bytes is answered, so packets with extension fields or
        ' authenticators get no reply.
        If newRead = 48 Then
          date123 = Now
          ' The receive timestamp is taken before the reply is built, so it precedes the transmit
          ' timestamp set in SendNTP123.
          Dim alTRATHB() As Byte = GrabTime()
          SendNTP123(alTRAth, alTRATHB, TempEndPoint)
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Builds a 48-byte SNTP server reply from the request, the receive timestamp TOR_NTP and the
  ''' clock, and sends it through udp123S to ipeSend.
  ''' </summary>
  Public Sub SendNTP123(ByVal DataStruc() As Byte, ByVal TOR_NTP() As Byte, ByVal ipeSend As EndPoint)
    Dim ATZSByte(47) As Byte
    'Protocol version of the request
    Dim bBits As String = ToBits(DataStruc(0))
    ' Bits 3 to 5 of the first byte hold the version. A client byte of &H1B gives 00011011, whose
    ' middle three bits 011 mean version 3.
    If Mid(bBits, 3, 3) = "011" Then
      ' &H1C is leap 0, version 3, mode 4 (server), and the reference ID is the sync server's
      ' address.
      ATZSByte(0) = &H1C
      ATZSByte(12) = ATZSvrSync(0)
      ATZSByte(13) = ATZSvrSync(1)
      ATZSByte(14) = ATZSvrSync(2)
      ATZSByte(15) = ATZSvrSync(3)
    Else
      ' &H24 is leap 0, version 4, mode 4; the reference ID is LastFra at stratum 2 and fixed
      ' bytes otherwise.
      ATZSByte(0) = &H24
      If ATZStratum = 2 Then
        ATZSByte(12) = LastFra(0)
        ATZSByte(13) = LastFra(1)
        ATZSByte(14) = LastFra(2)
        ATZSByte(15) = LastFra(3)
      Else
        ATZSByte(12) = &H41
        ATZSByte(13) = &H54
        ATZSByte(14) = &H5A
        ATZSByte(15) = &H53
      End If
    End If
    ATZSByte(1) = CByte(ATZStratum)
    ' Byte 2 is the poll exponent and byte 3 the precision exponent; &HEF is -17 as a signed byte.
    ATZSByte(2) = &H4
    ATZSByte(3) = &HEF
    ' Bytes 4 to 11 hold a fixed root delay and root dispersion in 16.16 fixed-point seconds; they
    ' are constants, not measured values.
    ATZSByte(4) = &H0
    ATZSByte(5) = &H0
    ATZSByte(6) = &H0
    ATZSByte(7) = &H4F
    ATZSByte(8) = &H0
    ATZSByte(9) = &H0
    ATZSByte(10) = &H2
    ATZSByte(11) = &HA1
    'Reference timestamp
    Dim X As Int16
    ' Reference timestamp: when the clock was last set.
    For X = 16 To 23
      ATZSByte(X) = LastNTP(X - 16)
    Next
    'Originate timestamp: the request's transmit timestamp (bytes 40 to 47)
    For X = 24 To 31
      ATZSByte(X) = DataStruc(X + 16)
    Next
    'Receive timestamp
    For X = 32 To 39
      ATZSByte(X) = TOR_NTP(X - 32)
    Next
    'Transmit timestamp
    Dim grabtimeNow() As Byte = GrabTime()
    ' The transmit timestamp is read last, so it follows the receive timestamp.
    For X = 40 To 47
      ATZSByte(X) = grabtimeNow(X - 40)
    Next

    Try
      frmEvs.RaiseDataOu(False)
      udp123S.SendTo(ATZSByte, 0, ATZSByte.Length, SocketFlags.None, ipeSend)
      Total123U = Total123U + 1
    Catch ex As Exception
    End Try
  End Sub
#End Region

#Region "Change PRITEVIK LOG to InVB"
  ''' <summary>
  ''' Same encoding as GrabATZST but from the NTP epoch: seconds since 1900, then a 2^-32 fraction,
  ''' both big-endian. At .250 s the fraction is 2^30, which is the bytes 40 00 00 00. CByte needs
  ''' the seconds count below 2^32.
  ''' </summary>
  Public Function GrabTime() As Byte()
    Dim arrTime() As Byte
    Dim atzTime As Double 'NTP time: milliseconds since 01-01-1900
    Dim TempB(7) As Byte
    ReDim arrTime(7)
    Dim X As Int16
    atzTime = DateDiff(DateInterval.Second, DateSerial(1900, 1, 1), Date.UtcNow)
    Dim shoutM As Int32 = Now.Millisecond
    ATZ_SentS = shoutM.ToString
    ' Int converts the millisecond text back to the number read above.
    atzTime = atzTime * 1000 + Int(ATZ_SentS)
    Dim latzTime As Double
    Dim r2 As Double
    latzTime = atzTime / 1000.0
    r2 = (mdiv(atzTime, 1000) * 2 ^ 32) / 1000.0
    Dim arTmp As Double = latzTime
    For X = 3 To 0 Step -1
      Dim num1 As Double = 256 ^ X
      arrTime(X) = CByte(Int(arTmp / num1))
      arTmp -= arrTime(X) * num1
    Next
    arTmp = r2
    For X = 7 To 4 Step -1
      arrTime(X) = CByte(Int(mdiv(arTmp, 256)))
      arTmp /= 256
    Next
    TempB(0) = arrTime(3)
    TempB(1) = arrTime(2)
    TempB(2) = arrTime(1)
    TempB(3) = arrTime(0)
    TempB(4) = arrTime(4)
    TempB(5) = arrTime(5)
    TempB(6) = arrTime(6)
    TempB(7) = arrTime(7)
    Return TempB
  End Function

  ''' <summary>
  ''' Decodes the 8-byte NTP timestamp at offset as big-endian seconds and fraction, returns
  ''' milliseconds since 1900, and copies the fraction bytes into LastFra. A fraction of 80 00 00 00
  ''' adds 2^31 * 1000 / 2^32 = 500 ms. At offset 40 it also computes and applies the corrected
  ''' time, and it then returns seconds rather than milliseconds.
  ''' </summary>
  Public Function GoMilli(ByVal offset As Int16, ByVal thisNTP() As Byte, ByVal uNow As Boolean) As Double
    Dim milli, secs As Double
    Dim SyncOK As Boolean
    Dim X As Int32
    For X = 0 To 3
      secs = 256 * secs + Val(thisNTP(offset + X))
    Next
    For X = 4 To 7
      milli = 256 * milli + Val(thisNTP(offset + X))
      LastFra(X - 4) = thisNTP(offset + X)
    Next
    Dim dblSvrTime As Double = secs * 1000 + milli * 1000.0# / (2 ^ 32)
    ' Only offset 40, the server's transmit timestamp, drives the clock update, and it relies on
    ' LocTran, LocRecv and SvrRecv set by the earlier calls. Worked example in milliseconds:
    ' LocTran 1000, SvrRecv 1060, SvrTran 1070, LocRecv 1020 give RootDelay 10, RootOffset 55 and
    ' a new clock value of 1070 + 5 = 1075, which is LocRecv + RootOffset.
    If offset = 40 Then
      SvrTran = dblSvrTime
      RootDelay = (LocRecv - LocTran) - (SvrTran - SvrRecv)
      RootOffset = ((SvrRecv - LocTran) + (SvrTran - LocRecv)) / 2
      ' CLng rounds half the delay to whole milliseconds, sending exact halves to the even number.
      Dim SvrTLng As Long = CLng(RootDelay / 2)
      Dim dLDDTime As Date
      dblSvrTime = SvrTran + SvrTLng
      Dim SvrTMilli As Int16
      ' SvrTMilli is the last three digits of the rounded millisecond count, the millisecond
      ' within the second: 3913056000123.6 rounds to 3913056000124 and gives 124.
      If InStr(1, Str(dblSvrTime), ".") <> 0 Then
        SvrTMilli = CType(Val(Right(Str(Int(dblSvrTime + 0.5)), 3)), Int16)
      Else
        SvrTMilli = CType(Val(Right(Str(dblSvrTime), 3)), Int16)
      End If
      dblSvrTime /= 1000
      Dim ldfStop As Date = Date.UtcNow
      ' Local clock just before the change, kept for the sync log.
      Dim ndfStop As Int16 = Date.UtcNow.Millisecond
      ' An OLE Automation date counts days from 1899-12-30, so adding 2 days moves the origin to
      ' 1900-01-01: 0 seconds gives 1900-01-01 00:00.
      dLDDTime = DateTime.FromOADate((dblSvrTime / 86400) + 2)
      followSyncD = dLDDTime

      If SSysTime = True Then
        ATZstries += 1
        ' Results are stored by attempt number; a third attempt resets the counter and stores
        ' nothing.
        Select Case ATZstries
          Case 1
            ATZSync1D = dLDDTime
          Case 2
            ATZSync2D = dLDDTime
          Case Else
            ATZstries = 0
        End Select

        ' Signed difference in whole seconds between the local clock and the server result.
        Dim SSDSync As Double = DateDiff(DateInterval.Second, dLDDTime, Date.UtcNow)
        ' With SSysTimeT 5 the accepted difference runs from -5 to 5 seconds.
        Dim nSSysTimeT As Int32 = -SSysTimeT
        If SSDSync > SSysTimeT Or SSDSync < nSSysTimeT Then
          forcedSync = True
          ' Marks the sync as forced and moves SecsWaited to 3 less than SecsToWait.
          SecsWaited = SecsToWait - 3
          'Two successive results must agree before the system time is set
          If ATZstries >= 2 Then
            ' Compares the two stored results with each other, not with the clock. If they agree
            ' within SSysTimeT the correction is applied; otherwise the server is marked down,
            ' which makes ATZUserDenied refuse every client.
            SSDSync = DateDiff(DateInterval.Second, ATZSync1D, ATZSync2D)
            If SSDSync <= SSysTimeT And SSDSync >= nSSysTimeT Then
              SyncOK = True
              SecsWaited = 0
              forcedSync = False
            Else
              ATZSNSVRUp = False
              timetest += 1
            End If
          End If
          ' An unconfirmed large correction leaves the clock as it is.
          If SyncOK = False Then Return dblSvrTime
        End If
      End If

      LastSyncM = " LS: " & Format(dLDDTime, "Short Date") & " " & Format(dLDDTime, "hh:mm:ss") & "." & Format(SvrTMilli, "0##") & " " & Format(dLDDTime, "tt")
      ' SYSTEMTIME is filled from the UTC result, with the millisecond field taken from SvrTMilli
      ' rather than from the OA date.
      Dim ssT As New SYSTEMTIME
      ssT.wMilliseconds = SvrTMilli
      ssT.wHour = CType(Hour(dLDDTime), Int16)
      ssT.wMinute = CType(Minute(dLDDTime), Int16)
      ssT.wSecond = CType(Second(dLDDTime), Int16)
      ssT.wDay = CType(DateAndTime.Day(dLDDTime), Int16)
      ssT.wMonth = CType(Month(dLDDTime), Int16)
      ssT.wYear = CType(Year(dLDDTime), Int16)
      SetSystemTime(ssT)
      LastUpdate = "ATZ Server.NET is now Synchronized to Atomic Time."
      LastUpdateD = Now
      ' LastNTP is taken after the clock is set, so SNTP replies carry the update time as their
      ' reference timestamp.
      LastNTP = GrabTime()
      If WinChangeTime = True Then WinChangeTime = False
      ' The first successful update brings the server up and records the up time once.
      If ATZSNSVRUp = False Then
        ATZSNSVRUp = True
        If forcedSync = True Then forcedSync = False
        If ATZSVRUpTime = "" Then ATZSVRUpTime = Now
      End If
      If LocLogs = True Then Call ATZSyncLog(TSRemoteHost, SvrTMilli, dLDDTime, ldfStop, ndfStop)
    End If
    Return dblSvrTime
  End Function

  ''' <summary>
  ''' Appends one line per clock update to a daily file named from the day, month and two-digit
  ''' year, and writes a header when the file is new. svrMilli and oMilli arrive as text, and the
  ''' protocol label follows ATZDSP at the time of writing.
  ''' </summary>
  Public Sub ATZSyncLog(ByVal svrHost As String, ByVal svrMilli As String, ByVal svrDate As Date, ByVal oldDate As Date, ByVal oMilli As String)
    'Writes one line per clock synchronization to the daily sync log.
    Dim aFile As Int32 = FreeFile()
    Dim strPath_File, FDir As String

    Dim DayN As String = Format(Now, "dd")
    Dim MonN As String = Format(Now, "MM")
    Dim YrN As String = Format(Now, "yy")

    ' Creates the Logs folder under AppPath on first use.
    If (Dir(AppPath & "\Logs", FileAttribute.Directory) = "") Then
      MkDir(AppPath & "\Logs")
    End If

    strPath_File = AppPath & "\Logs\ATZSNSync" & DayN & MonN & YrN & ".LOG"
    FDir = Dir(strPath_File)

    If FDir <> "" Then
      FileOpen(aFile, strPath_File, OpenMode.Append)
    Else
      FileOpen(aFile, strPath_File, OpenMode.Output)
      PrintLine(aFile, "#Software Service: " & PRITEVIK_TITLE)
      PrintLine(aFile, "#Version: " & CurVersion)
      PrintLine(aFile, "#UPDate: " & ATZSVRUpTime)
      PrintLine(aFile, "#Date: " & Now)
      PrintLine(aFile, "#Fields: r-date r-time r-milliseconds s-date s-time s-milliseconds s-ip s-sitename s-username r-svrsynchost r-svrprotocol")
    End If

    ' Any ATZDSP other than 37 is labelled NTP/UDP.
    Dim prot As String
    prot = " NTP/UDP"
    If ATZDSP = "37" Then prot = " Time/37"
    PrintLine(aFile, Format(svrDate, "yyyy-MM-dd") & " " & Format(svrDate, "HH:mm:ss") & " " & svrMilli & " " & Format(oldDate, "yyyy-MM-dd") & " " & Format(oldDate, "HH:mm:ss") & " " & oMilli & " " & ATZHostIP & " " & ATZHostN & " " & GetUserN & " " & svrHost & prot)

    FileClose(aFile)

  End Sub

  ''' <summary>
  ''' Returns the byte as eight binary digits, most significant first: 27 gives 00011011, and 0
  ''' gives 00000000 after padding.
  ''' </summary>
  Public Function ToBits(ByVal bNum As Byte) As String
    Dim s As String
    Dim iTemp As Int32
    iTemp = bNum
    Do
      'shift bit to right. Similar to division by 2.
      s = ((iTemp And 1) & s)
      iTemp = iTemp \ 2
    Loop Until iTemp = 0
    'Pad the start of the binary string with Zeros to the length of a byte.
    Do Until Len(s) = 8
      s = "0" & s
    Loop
    Return s
  End Function

#End Region

#Region "Timer1"

  ''' <summary>
  ''' Floating-point remainder whose sign follows the dividend and which keeps any fraction:
  ''' mdiv(1234.5, 1000) is 234.5.
  ''' </summary>
  Public Function mdiv(ByVal dividend As Double, ByVal divisor As Int32) As Double
    Return dividend Mod divisor
  End Function

  ''' <summary>
  ''' Completion of the 4-byte Time protocol read started in SyncATZSVR. It converts the big-endian
  ''' count to unsigned seconds since 1900, applies the same two-result confirmation as GoMilli, and
  ''' sets the clock only when the whole-second difference is not zero.
  ''' </summary>
  Private Sub OnTCPReceive(ByVal ar As IAsyncResult)
    Try
      Dim nBytes As Integer = sATZcs.EndReceiveFrom(ar, RemIPE)
      If nBytes > 0 Then
        frmEvs.RaiseDataIn(True)
        Dim NTPTime As Int64
        Dim DiffSeconds As Int32
        Dim P3 As Byte() = New Byte() {INByte37(3), INByte37(2), INByte37(1), INByte37(0)} 'Switches the bytes from big-endian to little-endian
        Dim NIntT As Int32 = BitConverter.ToInt32(P3, 0)
        ' A set top bit makes ToInt32 negative, and adding 2^32 restores the unsigned count: E9 3C
        ' 7F 00 reads as -381911296 and becomes 3913056000.
        If NIntT < 0 Then NTPTime = CType(NIntT + 2 ^ 32, Int64) Else NTPTime = NIntT
        ' Server time minus local time in whole seconds; zero leaves the clock alone below.
        DiffSeconds = CInt(NTPTime - DateDiff("s", DateSerial(1900, 1, 1), Date.UtcNow))
        Dim dtServerTime As Date = DateTime.FromOADate((NTPTime / 86400) + 2)
        Dim ndtMilli As Int16 = Date.UtcNow.Millisecond
        Dim dTSyncTDT As Date = Date.UtcNow
        Dim SyncOK As Boolean
        ' LastNTP is refreshed before any check here, while GoMilli refreshes it only after
        ' setting the clock.
        LastNTP = GrabTime()
        followSyncD = dtServerTime
        If SSysTime = True Then
          ATZstries += 1
          Select Case ATZstries
            Case 1
              ATZSync1D = dtServerTime
            Case 2
              ATZSync2D = dtServerTime
            Case Else
              ATZstries = 0
          End Select
          Dim SSDSync As Double = DateDiff(DateInterval.Second, dtServerTime, Date.UtcNow)
          Dim nSSysTimeT As Int32 = -SSysTimeT
          If SSDSync > SSysTimeT Or SSDSync < nSSysTimeT Then
            forcedSync = True
            SecsWaited = SecsToWait - 3
            'Two successive results must agree before the system time is set
            If ATZstries >= 2 Then
              SSDSync = DateDiff(DateInterval.Second, ATZSync1D, ATZSync2D)
              If SSDSync <= SSysTimeT And SSDSync >= nSSysTimeT Then
                SyncOK = True
                SecsWaited = 0
                forcedSync = False
              Else
                ATZSNSVRUp = False
              End If
            End If
            ' An unconfirmed large correction ends the handler before any display or clock update.
            If SyncOK = False Then Exit Sub
          End If
        End If

        LastSyncM = " LS: " & Format(dtServerTime, "Short Date") & " " & Format(dtServerTime, "hh:mm:ss") & "." & ndtMilli & " " & Format(dtServerTime, "tt")
        LastUpdate = "ATZ Server.NET is now Synchronized to Atomic Time."
        LastUpdateD = Now
        ' The Time protocol carries no fraction, so the millisecond field is the local clock's
        ' own.
        If DiffSeconds <> 0 Then
          Dim ssT As New SYSTEMTIME
          ssT.wMilliseconds = ndtMilli
          ssT.wHour = CType(Hour(dtServerTime), Int16)
          ssT.wMinute = CType(Minute(dtServerTime), Int16)
          ssT.wSecond = CType(Second(dtServerTime), Int16)
          ssT.wDay = CType(DateAndTime.Day(dtServerTime), Int16)
          ssT.wMonth = CType(Month(dtServerTime), Int16)
          ssT.wYear = CType(Year(dtServerTime), Int16)
          SetSystemTime(ssT)
        End If
        If ATZSNSVRUp = False Then
          ATZSNSVRUp = True
          If forcedSync = True Then forcedSync = False
          If ATZSVRUpTime = "" Then ATZSVRUpTime = Now
        End If
        If LocLogs = True Then Call ATZSyncLog(TSRemoteHost, ndtMilli, dtServerTime, dTSyncTDT, ndtMilli)
      End If
    Catch ex As Exception
      ' Any failure aborts ATZ_SyncThread.
      ATZ_SyncThread.Abort()
    End Try
  End Sub


  ''' <summary>
  ''' Completes the asynchronous send of the NTP request; a failure aborts ATZ_SyncThread.
  ''' </summary>
  Private Sub OnUDPSend(ByVal ar As IAsyncResult)
    Try
      sATZcs.EndSendTo(ar)

    Catch ex As Exception
      ATZ_SyncThread.Abort()
    End Try
  End Sub

  ''' <summary>
  ''' Completion of the NTP reply read. The four timestamps must be decoded in this order, because
  ''' GoMilli at offset 40 reads LocRecv, LocTran and SvrRecv from the three calls before it. A
  ''' wrong length, a mismatched originate field or an unsynchronized server leaves the clock alone
  ''' and moves SecsWaited to 10 seconds short of SecsToWait.
  ''' </summary>
  Private Sub OnUDPReceive(ByVal ar As IAsyncResult)
    Try
      Dim nBytes As Integer = sATZcs.EndReceiveFrom(ar, RemIPE)
      Dim srctime As String 'ATZ Host Server
      frmEvs.RaiseDataIn(False)
      ' tmrNow held the tick count at send, so it now holds minus the round-trip time: sent at
      ' 1000 and received at 1040, it becomes -40.
      tmrNow -= Environment.TickCount
      If nBytes = 48 AndAlso ReplyMatchesRequest() Then
        ' Local arrival time, taken before the decoding below.
        RecSNTP = GrabTime()
        LocRecv = GoMilli(0, RecSNTP, False)
        LocTran = GoMilli(0, TransMTS, False)
        SvrRecv = GoMilli(32, newNTP, False)
        srctime = RemIPE.Address.ToString
        ' The address text is split on dots into four octets; the socket is IPv4 only.
        Dim ATZTI() As String = Split(srctime, ".")
        ATZSvrSync(0) = CByte(Val(ATZTI(0)))
        ATZSvrSync(1) = CByte(Val(ATZTI(1)))
        ATZSvrSync(2) = CByte(Val(ATZTI(2)))
        ATZSvrSync(3) = CByte(Val(ATZTI(3)))
        'A leap indicator of 11 means the server is not synchronized.
        If Mid(ToBits(newNTP(0)), 1, 2) <> "11" Then
          GoMilli(40, newNTP, True)
        Else
          SecsWaited = SecsToWait - 10
        End If
      Else
        SecsWaited = SecsToWait - 10
      End If
    Catch ex As Exception
      ATZ_SyncThread.Abort()
    End Try
  End Sub

  Private Function ReplyMatchesRequest() As Boolean
    'The originate timestamp of the reply must echo the transmit timestamp of the request.
    Dim X As Int32
    For X = 0 To 7
      If newNTP(24 + X) <> TransMTS(X) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' Runs one sync with the current server. For NTP it sends a 48-byte request, posts the receive,
  ''' waits 1500 ms for OnUDPReceive and then shuts the socket. For the Time protocol it connects
  ''' over TCP and waits the same time for OnTCPReceive. A reply later than the wait is lost, and
  ''' every branch ends by aborting ATZ_SyncThread.
  ''' </summary>
  Public Sub SyncATZSVR()
    ' A random server of the region replaces TSRemoteHost before the source is announced.
    If RandomSync = True Then Call GrabRandom()

    frmEvs.RaiseSource(TSRemoteHost)
    Select Case ATZDSP
      Case "123" 'Syncing Starts

        sATZcs = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Try
          Dim SenT As Int32
          ' The remote port is fixed at 123; prt123 only sets the local listening port.
          Dim SvrEndPoint As New IPEndPoint(Dns.Resolve(TSRemoteHost).AddressList(0), 123)
          ' Bytes 1 to 39 must be zero; byte 0 and the transmit timestamp are written next.
          For SenT = 1 To 47
            NTPData(SenT) = 0
          Next

          'Transmit timestamp of the request
          TransMTS = GrabTime()
          NTPData(40) = TransMTS(0)
          NTPData(41) = TransMTS(1)
          NTPData(42) = TransMTS(2)
          NTPData(43) = TransMTS(3)
          NTPData(44) = TransMTS(4)
          NTPData(45) = TransMTS(5)
          NTPData(46) = TransMTS(6)
          NTPData(47) = TransMTS(7)
          'Client request, version 3
          NTPData(0) = &H1B
          ' &H1B above is leap 0, version 3, mode 3 (client). The tick count taken here starts the
          ' round trip that OnUDPReceive measures.
          tmrNow = Environment.TickCount

          sATZcs.BeginSendTo(NTPData, 0, 48, SocketFlags.None, SvrEndPoint, AddressOf OnUDPSend, sATZcs)
          frmEvs.RaiseDataOu(False)
          sATZcs.BeginReceiveFrom(newNTP, 0, 48, SocketFlags.None, RemIPE, AddressOf OnUDPReceive, sATZcs)
          ' The wait gives the callbacks time to run. Closing afterwards makes a still-pending
          ' receive fail, which aborts the sync thread.
          System.Threading.Thread.Sleep(1500)
          sATZcs.Shutdown(SocketShutdown.Both)
          sATZcs.Close()

        Catch ex As Exception
          SecsWaited = SecsToWait - 10
          ATZSyncErr = ex.Message
          sATZcs.Close()
        Finally
          ATZ_SyncThread.Abort()
        End Try
      Case "37"
        Try
          sATZcs = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
          ' Port 37 is fixed and does not depend on prt37.
          Dim SvrEndPoint As New IPEndPoint(Dns.Resolve(TSRemoteHost).AddressList(0), 37)

          sATZcs.Connect(SvrEndPoint)
          ' The Time server sends four bytes after the connect; they land in INByte37 for
          ' OnTCPReceive.
          sATZcs.BeginReceiveFrom(INByte37, 0, 4, SocketFlags.None, RemIPE, AddressOf OnTCPReceive, sATZcs)
          frmEvs.RaiseDataOu(True)

          System.Threading.Thread.Sleep(1500)
          sATZcs.Shutdown(SocketShutdown.Both)
          sATZcs.Close()

        Catch ex As Exception
          ATZSyncErr = ex.Message
          SecsWaited = SecsToWait - 10
          sATZcs.Close()
        Finally
          ATZ_SyncThread.Abort()
        End Try
      Case Else
        ' An unknown protocol setting falls back to NTP for the next run.
        SecsWaited = SecsToWait - 10
        ATZDSP = "123"
        ATZ_SyncThread.Abort()
    End Select

  End Sub

  ''' <summary>
  ''' Builds the numeric Daytime answer: the last five digits of a day number, the UTC date and time
  ''' one second ahead, a two-digit daylight-saving code, two fixed zeros, the milliseconds until
  ''' that second and a fixed label, framed by line feeds.
  ''' </summary>
  Public Function GrabMJulian() As String
    Dim msToNextSecond As Long
    Dim cintSpringForward As Long
    Dim springChk As Date
    Dim springDif As Long
    Dim utcTime As Date = Date.UtcNow
    Dim dstCode As Int16
    Dim tJul As String
    'Julian day number of the current UTC date
    Dim JD As Double = 1721058.0 + DateDiff("d", DateSerial(100, 1, 1), utcTime) + 36525 + 1
    ' Str puts a leading space before a positive number, and Right keeps the last five digits, so
    ' a value of 2412345 gives 12345.
    tJul = Right(Str(Math.Round(JD, 0)), 5)
    ' msToNextSecond is the milliseconds until the next whole second, the one the advanced time
    ' below shows; a millisecond of 250 gives 750.
    msToNextSecond = 1000 - Now.Millisecond
    ' The time shown is advanced one whole second, and msToNextSecond above counts down to it.
    utcTime = DateAdd(DateInterval.Second, 1, utcTime)
    Dim msText As String
    Dim cintFallBack As Long
    Dim fallChk As Date
    Dim fallDif As Long
    Dim tzNow As TimeZone
    Dim ISDST As Boolean
    tJul = tJul & " " & Format(utcTime, "yy-MM-dd") & " " & Format(utcTime, "HH:mm:ss")
    ' Format adds one decimal: 750 gives 750.0, and 5 gives 5.0, which the padding below turns
    ' into two spaces and 5.0.
    msText = Format(msToNextSecond, "##0.0")

    'Pad to five characters.
    If Len(msText) < 5 Then msText = Space(5 - Len(msText)) & msText

    'Days of the daylight saving changes in April and October
    cintSpringForward = CLng((2 + 6 * Year(Now) - Math.Round(Year(Now) / 4)) Mod 7 + 1)
    ' The spring and fall days come from the local clock's year alone; springDif and fallDif count
    ' the days from the shifted UTC date to them.
    cintFallBack = CLng(31 - (Math.Round(Year(Now) * 5 / 4) + 1) Mod 7 + 1)
    ' springChk and fallChk are the advanced UTC time moved back 7 and 6 hours before their day is
    ' read.
    springChk = DateAdd(DateInterval.Hour, -7, utcTime)
    springDif = cintSpringForward - DateAndTime.Day(springChk)
    fallChk = DateAdd(DateInterval.Hour, -6, utcTime)
    fallDif = cintFallBack - DateAndTime.Day(fallChk)
    tzNow = TimeZone.CurrentTimeZone
    ' Whether daylight time is in effect is taken from this machine's time zone.
    ISDST = tzNow.IsDaylightSavingTime(Date.Now)

    'DST code of the daytime answer
    If springDif + 51 <= 81 And springDif >= 0 Then
      ' First branch: the date is on or before the spring day of its month. On that day, in April
      ' with daylight time in effect, the code is 50; otherwise it is 51 plus the days remaining,
      ' so 4 days before gives 55. The month is tested only on the change day itself.
      If ISDST And DateAndTime.Day(springChk) = cintSpringForward And Month(springChk) = 4 Then
        dstCode = 50
      Else
        dstCode = CShort(springDif + 51)
      End If
      tJul = tJul & " " & dstCode
    ElseIf fallDif <= 31 And fallDif >= 0 Then
      ' Second branch: the date is on or before the fall day. On that day in October, with
      ' daylight time over, the code is 0; otherwise it is 1 plus the days remaining, written with
      ' two digits.
      If Not ISDST And DateAndTime.Day(fallChk) = cintFallBack And Month(fallChk) = 10 Then
        dstCode = 0
      Else
        dstCode = CShort(fallDif + 1)
      End If
      If dstCode < 10 Then
        tJul = tJul & " 0" & dstCode
      Else
        tJul = tJul & " " & dstCode
      End If
    ElseIf Month(Now) <= 10 And Month(Now) >= 4 Then
      ' No change day is ahead in this month: the code is 50 from April to October and 00
      ' otherwise.
      tJul &= " 50"
    Else
      tJul &= " 00"
    End If

    Return vbLf & tJul & " 0 0 " & msText & " UTC(ATZS) *" & vbLf
  End Function

#End Region

#Region "Setup Client"

  Public Sub CheckB_A_IPS()
    'Loads the firewall rules of the IP rules file.
    Dim aFile As Int16 = FreeFile()
    Dim FDir As String
    Dim strPath_File As String = AppPath & "\ATZSNIPrules.ATZ"
    FDir = Dir(strPath_File)
    ATZFWRules = ""
    If FDir <> "" Then
      FileOpen(aFile, strPath_File, OpenMode.Input, OpenAccess.Read)
      Dim sLine As String
      Do While Not EOF(aFile)
        sLine = LineInput(aFile)
        ATZFWRules &= sLine
      Loop
      FileClose(aFile)
    End If
    ' An empty file gives one empty entry and ATZFIPNum 0, and ATZUserDenied skips matching while
    ' ATZFWRules is empty. A trailing colon leaves an empty last entry, which matches no
    ' address.
    ATZFWSpl = Split(ATZFWRules, ":")
    ATZFIPNum = UBound(ATZFWSpl)
  End Sub

  ''' <summary>
  ''' Does nothing unless the server list file exists. It reads the list and loads the firewall
  ''' rules. It then either writes first-run defaults to the registry or reads every setting back,
  ''' starting each enabled listener as its flags are parsed, and it ends by setting the sync host,
  ''' the interval and the region list.
  ''' </summary>
  Public Sub ReadATZFile()
    'Loads the time server list and the settings of the registry.
    Dim atzS() As String
    Dim FDir As String
    Dim aFile As Int16 = FreeFile()
    Dim strPath_File As String = AppPath & "\PRITEVIK_ATZS5.ATZ"
    FDir = Dir(strPath_File)
    Dim regSet, regVal, regRun As String
    Dim lineN As Int32
    If FDir <> "" Then
      FileOpen(aFile, strPath_File, OpenMode.Input, OpenAccess.Read)
      Dim sLine As String
      Do While Not EOF(aFile)
        sLine = LineInput(aFile)
        ' The first empty line ends reading, and any later lines are ignored.
        If sLine = "" Then Exit Do
        lineN += 1
        'The first five lines are the header
        If lineN > 5 Then
          ATZSvrInfo = ATZSvrInfo & sLine & vbCrLf
          ' The fields are host, name, flag and service, separated by :::. The limit of 4 keeps
          ' any further ::: inside the service field. Lines starting with ; are skipped here but
          ' are still added to ATZSvrInfo.
          atzS = Split(sLine, ":::", 4)
          If UBound(atzS) = 3 Then
            ' A non-numeric flag becomes 2.
            If Not IsNumeric(atzS(2)) Then atzS(2) = "2"
            If Left(atzS(0), 1) <> ";" Then
              TotalTimeS += 1
              ATZ_Svrs(TotalTimeS - 1).Host = atzS(0)
              ATZ_Svrs(TotalTimeS - 1).Name = atzS(1)
              ATZ_Svrs(TotalTimeS - 1).Flag = CShort(Val(atzS(2)))
              ATZ_Svrs(TotalTimeS - 1).Serv = atzS(3)
            End If
          End If
        End If
      Loop
      Dim GUIxy() As String
      FileClose(aFile)
      ' TotalTimeS becomes the last index; with no servers it is -1, and CalcRandR's loop then
      ' runs no times.
      TotalTimeS -= 1
      CheckB_A_IPS()
      ' A value under the Windows Run key marks the program as starting with Windows.
      regRun = PRITEVIK_Reg.bGetRegValue(SURegistry, ATZ_Root)
      If regRun <> "" Then
        RunStartup = True
        RunatStart = True
      End If
      ATZDSyncH = "time-b.nist.gov"
      regSet = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "Settings")
      ' No Settings value means first start: defaults are written and copied into the fields, and
      ' the listeners those defaults enable are started.
      If regSet = "" Then
        'First start: write the default settings
        PRITEVIK_Reg.CreateKey(ATZ_Soft)
        ' Settings holds RandomSync:SyncV:unit:region:NTPVer, which later runs parse with a Split
        ' limit of 5.
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "Settings", "YES:59:Minutes/s:NA:36")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "SystemTimeSecure", "1:5")
        SSysTime = True
        SSysTimeT = 5
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZStratum", "2")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZDSyncH", ATZDSyncH)
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "OpenMinimized", "NO")
        ' Each protocol value has the form enabled:TCP:UDP:port.
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "NTP37", "YES:YES:YES:37")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "EnableLogging", "YES")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "EnableLocLogs", "YES")
        ' ATZDSP is only read here, so it stays 123 when no value exists.
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZDSP")
        If regVal <> "" Then ATZDSP = regVal
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZFWRules", "Block")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "SNTP123", "YES:NO:YES:123")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "UNIX519", "YES:YES:NO:519")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZ3777", "YES:YES:NO:3777")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "DTS13", "NO:YES:YES:13")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSVRUses", "1")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "UseJulian", "YES")
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSNClients", "100")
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
        ' These starts match the flags just written: Daytime is off, and the NTP, 3777 and Unix
        ' values each leave out one transport.
        LoadATZServers("Time", True)
        LoadATZServers("Time", False)
        LoadATZServers("NTP", False)
        LoadATZServers("ATZ", True)
        LoadATZServers("UnixTime", True)
      Else
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZDSP")
        If regVal <> "" Then ATZDSP = regVal
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZSNColor")
        If regVal = "" Then
          PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSNColor", "Blue")
          ATZSNColor = "Blue"
        Else
          ATZSNColor = regVal
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZFWRules")
        If regVal = "" Then
          regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZFWRules", "Block")
          ATZSBlock = True
        ElseIf LCase(regVal) = "block" Then
          ATZSBlock = True
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "EnableLocLogs")
        If regVal = "" Then
          regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "EnableLocLogs", "YES")
          LocLogs = True
        ElseIf LCase(regVal) = "yes" Then
          LocLogs = True
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "SystemTimeSecure")
        If regVal = "" Then
          regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "SystemTimeSecure", "1:5")
          SSysTime = True
          SSysTimeT = 5
        Else
          ' The value is flag:seconds, and Mid from position 3 skips the flag and the colon, so
          ' 1:5 turns SSysTime on with a 5-second limit.
          If Mid(regVal, 1, 1) = "1" Then
            SSysTime = True
          Else
            SSysTime = False
          End If
          If IsNumeric(Mid(regVal, 3)) Then
            SSysTimeT = CInt(Val(Mid(regVal, 3)))
          Else
            SSysTimeT = 5
          End If
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZSNClients")
        If IsNumeric(regVal) Then
          ATZ_MClients = CInt(Val(regVal))
        Else
          regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSNClients", "100")
          ATZ_MClients = 100
        End If
        ' This overrides the value just read, so the client limit in ATZUserDenied is off.
        ATZ_MClients = 32767
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZServer")
        ATZHostName = regVal
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZStratum")
        If regVal = "" Then
          regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZStratum", "2")
          ATZStratum = 2
        Else
          ATZStratum = CShort(Val(regVal))
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZDSyncH")
        If regVal = "" Then
          regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZDSyncH", ATZDSyncH)
        Else
          ATZDSyncH = Trim(regVal)
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZGUIXY")
        If regVal <> "" Then
          GUIxy = Split(regVal, ",")
          ATZsx = CInt(Val(GUIxy(0)))
          ATZsy = CInt(Val(GUIxy(1)))
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZSVRUses")
        ' The counter is raised and written back on each run. A non-numeric value restarts it at
        ' 5, and a missing one leaves 0, which is what gets written.
        If regVal <> "" Then
          If IsNumeric(regVal) Then
            ATZ_Uses = CInt(Val(regVal) + 1)
          Else
            ATZ_Uses = 5
          End If
        End If
        regVal = PRITEVIK_Reg.bSetRegValue(ATZ_Soft, "ATZSVRUses", Trim(ATZ_Uses.ToString()))
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "OpenMinimized")
        If regVal = "YES" Then OpenMinned = True
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "UseJulian")
        If regVal = "YES" Then UseJulian = True
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "EnableLogging")
        If regVal = "YES" Then ATZLogs = True
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "Settings")
        ' At least four fields are needed, and the fifth, NTPVer, is optional. A SyncV of 0
        ' becomes 59.
        atzS = Split(regVal, ":", 5)
        If UBound(atzS) > 2 Then
          If UCase(atzS(0)) = "YES" Then RandomSync = True
          If IsNumeric(atzS(1)) Then
            SyncV = CInt(Val(atzS(1)))
            If SyncV = 0 Then SyncV = 59
          End If
          SecStr = atzS(2)
          GlobalTZCode = Trim(atzS(3))
          If GlobalTZCode = "" Then GlobalTZCode = "NA"
          If UBound(atzS) < 4 Then
            NTPVer = 36
          ElseIf IsNumeric(atzS(4)) Then
            NTPVer = CShort(Int(Trim(atzS(4))))
          Else
            NTPVer = 36
          End If
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "NTP37")
        atzS = Split(regVal, ":", 4)
        ' The port is read even when the protocol is off, and each listener is started as soon as
        ' its flag is seen. Flags only turn on here, never off.
        If UBound(atzS) > 2 Then
          prt37 = CShort(Val(atzS(3)))
          If atzS(0) = "YES" Then
            s37e = True
            If atzS(1) = "YES" Then
              s37t = True
              LoadATZServers("Time", True)
            End If
            If atzS(2) = "YES" Then
              s37u = True
              LoadATZServers("Time", False)
            End If
          End If
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "SNTP123")
        atzS = Split(regVal, ":", 4)
        If UBound(atzS) > 2 Then
          ' The TCP field of SNTP123 is ignored, because SNTP runs over UDP only.
          prt123 = CShort(Val(atzS(3)))
          If atzS(0) = "YES" Then
            s123e = True
            If atzS(2) = "YES" Then
              s123u = True
              LoadATZServers("NTP", False)
            End If
          End If
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "UNIX519")
        atzS = Split(regVal, ":", 4)
        If UBound(atzS) > 2 Then
          prt519 = CShort(Val(atzS(3)))
          If atzS(0) = "YES" Then
            s519e = True
            If atzS(1) = "YES" Then
              s519t = True
              LoadATZServers("UnixTime", True)
            End If
            If atzS(2) = "YES" Then
              s519u = True
              LoadATZServers("UnixTime", False)
            End If
          End If
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZ3777")
        atzS = Split(regVal, ":", 4)
        If UBound(atzS) > 2 Then
          prt3777 = CShort(Val(atzS(3)))
          If atzS(0) = "YES" Then
            s3777e = True
            If atzS(1) = "YES" Then
              s3777t = True
              LoadATZServers("ATZ", True)
            End If
            If atzS(2) = "YES" Then
              s3777u = True
              LoadATZServers("ATZ", False)
            End If
          End If
        End If
        regVal = PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "DTS13")
        atzS = Split(regVal, ":", 4)
        If UBound(atzS) > 2 Then
          prt13 = CShort(Val(atzS(3)))
          If atzS(0) = "YES" Then
            s13e = True
            If atzS(1) = "YES" Then
              s13t = True
              LoadATZServers("DayTime", True)
            End If
            If atzS(2) = "YES" Then
              s13u = True
              LoadATZServers("DayTime", False)
            End If
          End If
        End If
      End If
      ' The sync host is set last; RandomSync can replace it before every sync.
      TSRemoteHost = ATZDSyncH
      ' CalcIntC and CalcRandR depend on SecStr, SyncV, GlobalTZCode and TotalTimeS set above.
      CalcIntC()
      CalcRandR()
    End If
  End Sub

  ''' <summary>
  ''' Converts SyncV in the SecStr unit to SecsToWait. Seconds have a floor of 30, and any unit not
  ''' starting with Sec, Min or Hou counts as days; 59 minutes gives 3540.
  ''' </summary>
  Public Sub CalcIntC()
    'Determine SecStr Type Calculation to Seconds
    If Left(SecStr, 3) = "Sec" Then
      ' Anything below 31 seconds becomes 30.
      If SyncV < 31 Then SyncV = 30
      SecsToWait = SyncV
    ElseIf Left(SecStr, 3) = "Min" Then
      SecsToWait = SyncV * 60
    ElseIf Left(SecStr, 3) = "Hou" Then
      SecsToWait = SyncV * 3600
    Else
      SecsToWait = SyncV * 86400
    End If  'Days Str
  End Sub

  ''' <summary>
  ''' Scans entries 0 to TotalTimeS and records the index of each entry whose name ends with
  ''' GlobalTZCode, so a name ending in NA matches region NA.
  ''' </summary>
  Public Sub CalcRandR()
    'Collect the servers of the selected region
    ATZ_Count = 0
    Dim subV As Int16
    For subV = 0 To TotalTimeS
      If Right(ATZ_Svrs(subV).Name, 2) = GlobalTZCode Then
        ATZ_Count += 1
        ATZ_Regions(ATZ_Count) = subV
      End If
    Next
  End Sub

  ''' <summary>
  ''' Opens the local help page; on failure it shows a message and opens the online page.
  ''' </summary>
  Public Sub LoadHelp()

    Try
      Process.Start(AppPath & "\help\ATZSN_Advanced.htm")
    Catch ex As Exception
      MsgBox("Sorry, the local help files could not be found!" & vbCrLf & "The Online Help files will now attempt to load.", MsgBoxStyle.OkOnly, PRITEVIK_TITLE)
      Process.Start("http://help.example/AtomicTimeZone/help/ATZSN_help.htm")
    End Try

  End Sub

#Region "Going Random"
  ''' <summary>
  ''' Picks a region server at random. Rnd() * (ATZ_Count - 1) + 1 lies in [1, ATZ_Count), and
  ''' CShort rounds to the nearest whole number, so with ATZ_Count 4 the result is 1 to 4. Rnd(-1)
  ''' restarts the sequence, and Randomize then reseeds it from the timer.
  ''' </summary>
  Public Sub GrabRandom()
    Dim randLimit As Int32 = ATZ_Count - 1
    Rnd(-1)
    Randomize()
    TimeStat = CShort(Rnd() * randLimit + 1)
    TimeStat = ATZ_Regions(TimeStat)
    TSRemoteHost = ATZ_Svrs(TimeStat).Host
    ATZDSyncH = TSRemoteHost
    TSRemoteName = ATZ_Svrs(TimeStat).Name
    frmEvs.RaiseRandom()
  End Sub
#End Region

#Region "StartStop"

  ''' <summary>
  ''' Stopping a TCP listener makes its blocked AcceptSocket throw, which ends the accept loop; the
  ''' thread is then aborted and cleared so that LoadATZServers will start a new one. Closing a UDP
  ''' listener ends its receive loop. Errors are shown in a message box.
  ''' </summary>
  Public Sub StopATZServers(ByVal SVRType As String, ByVal tcpB As Boolean)
    Try
      Select Case SVRType
        Case "ATZ"
          If tcpB = True Then
            tcp3777s.Stop()
            tcp3777T.Abort()
            tcp3777T = Nothing
          Else
            UDP3777Stop()
          End If
        Case "NTP"
          udp123S.Close()
        Case "Time"
          If tcpB = True Then
            tcp37s.Stop()
            tcp37T.Abort()
            tcp37T = Nothing
          Else
            udp37Stop()
          End If
        Case "DayTime"
          If tcpB = True Then
            tcp13s.Stop()
            tcp13T.Abort()
            tcp13T = Nothing
          Else
            udp13Stop()
          End If
        Case "UnixTime"
          If tcpB = True Then
            tcp519s.Stop()
            tcp519T.Abort()
            tcp519T = Nothing
          Else
            udp519Stop()
          End If
      End Select
    Catch ex As Exception
      Dim SUBM As String
      SUBM = "Failed to Stop: " & SVRType & " " & tcpB & " " & ex.Message
      MsgBox(SUBM, MsgBoxStyle.OkOnly)
    End Try
  End Sub

  ''' <summary>
  ''' Starts a listener: a TCP accept thread only when none is recorded, and a UDP socket bound on
  ''' every call. Failures, such as a port already in use, are shown in a message box.
  ''' </summary>
  Public Sub LoadATZServers(ByVal SVRType As String, ByVal tcpB As Boolean)
    Try
      Select Case SVRType
        Case "ATZ"
          If tcpB = True Then
            If tcp3777T Is Nothing Then
              tcp3777T = New Thread(AddressOf ATZ_SVR_Start) : tcp3777T.Name = "ATZ_SVRThread" : tcp3777T.Priority = ThreadPriority.Highest : tcp3777T.Start()
            End If
          Else
            udp3777Start()
          End If
        Case "NTP"
          udp123Start()
        Case "Time"
          If tcpB = True Then
            If tcp37T Is Nothing Then
              tcp37T = New Thread(AddressOf Time_TCP_Start) : tcp37T.Name = "TIME_SVRThread" : tcp37T.Priority = ThreadPriority.AboveNormal : tcp37T.Start()
            End If
          Else
            udp37Start()
          End If
        Case "DayTime"
          If tcpB = True Then
            If tcp13T Is Nothing Then
              tcp13T = New Thread(AddressOf DTS_TCP_Start) : tcp13T.Name = "DTS_SVRThread" : tcp13T.Priority = ThreadPriority.AboveNormal : tcp13T.Start()
            End If
          Else
            udp13Start()
          End If
        Case "UnixTime"
          If tcpB = True Then
            If tcp519T Is Nothing Then
              tcp519T = New Thread(AddressOf Unix_TCP_Start) : tcp519T.Name = "UNIX_SVRThread" : tcp519T.Start()
            End If
          Else
            udp519Start()
          End If
      End Select
    Catch ex As Exception
      Dim SUBM As String
      SUBM = "Protocol: UDP"
      If tcpB = True Then SUBM = "Protocol: TCP"
      MsgBox("Failed to Load: " & SVRType & " " & SUBM & vbCrLf & "Error Message: " & ex.Message, MsgBoxStyle.OkOnly)
    End Try
  End Sub

#End Region

#End Region

  Private ATZLogLock As New Object
  ''' <summary>
  ''' Appends one line per served request to a daily log and writes a header when the file is new;
  ''' it returns at once while ATZLogs is off.
  ''' </summary>
  Public Sub ATZWLOG(ByVal BytesD As String, ByVal RequestIP As String, ByVal ReqP As Int32, ByVal sentB As Long, ByVal ATZCode As String, ByVal ATZType As String, Optional ByVal iByteTot As Long = 0)
    If ATZLogs = False Then Exit Sub

    ' On Error Resume Next skips any failing statement, so Monitor.Exit is still reached and the
    ' lock released.
    On Error Resume Next
    '#Software: ATZS Server
    ' One request's line at a time: a second caller would get the same file number.
    Monitor.Enter(ATZLogLock)
    Dim aFile As Int16 = FreeFile()
    Dim strPath_File, FDir As String
    ' AppPath gains a trailing backslash, and that change holds for every later user of the shared
    ' field.
    If Right(AppPath, 1) <> "\" Then AppPath = AppPath & "\"

    Dim DayN As String = Format(Now, "dd")
    Dim MonN As String = Format(Now, "MM")
    Dim YrN As String = Format(Now, "yy")

    If (Dir(AppPath & "Logs", FileAttribute.Directory) = "") Then
      MkDir(AppPath & "Logs")
    End If

    strPath_File = AppPath & "Logs\ATZSN" & DayN & MonN & YrN & ".LOG"
    FDir = Dir(strPath_File)
    On Error Resume Next

    If FDir <> "" Then
      FileOpen(aFile, strPath_File, OpenMode.Append)
    Else
      FileOpen(aFile, strPath_File, OpenMode.Output)
      PrintLine(aFile, "#Software Service: " & PRITEVIK_TITLE)
      PrintLine(aFile, "#Version: " & CurVersion)
      PrintLine(aFile, "#UPDate: " & ATZSVRUpTime)
      PrintLine(aFile, "#Date: " & Now)
      PrintLine(aFile, "#Fields: date time c-ip cs-username s-sitename s-computername s-ip cs-method cs-uri-stem cs-uri-query sc-status sc-win32-status sc-bytes cs-bytes time-taken s-port cs-version cs(User-Agent) cs(Cookie) cs(Referer)")
    End If

    Dim bSent As Long
    ' bSent is the received byte count iByteTot, unless ATZCode is exactly SNTP, in which case 48
    ' or the received count is used.
    If ATZCode = "SNTP" Then
      If sentB = 48 Then
        bSent = 48
      ElseIf sentB = 0 Then
        bSent = iByteTot
      End If
    Else
      bSent = iByteTot
    End If
    Dim txtM As String
    txtM = Trim(BytesD)
    txtM = Replace(txtM, vbCrLf, "", 1, 20)

    ' One space-separated line: date, time, client, fixed fields, sentB and then bSent, a 0, the
    ' port, ATZCode and ATZType.
    PrintLine(aFile, Format(Now, "yyyy-MM-dd") & " " & Format(Now, "HH:mm:ss") & " " & RequestIP & " - ATZSN5 " & ATZHostN & " " & GetUserN & " " & ATZHostIP & " GET TIME - 0 0 " & sentB & " " & bSent & " 0 " & ReqP & " " & ATZCode & " " & ATZType & " - ")

    FileClose(aFile)
    Monitor.Exit(ATZLogLock)

  End Sub

#End Region

#Region "Functions Dim"
  ''' <summary>
  ''' One server list entry: the host to contact, a display name whose last two characters give the
  ''' region, a numeric flag (2 when the file had no number) and the service text.
  ''' </summary>
  Public Structure ATZ_Servers
    Dim Host As String
    Dim Name As String
    Dim Flag As Int16
    Dim Serv As String
  End Structure

  ''' <summary>
  ''' Events for the UI. RaiseEvent runs the handlers on the raising thread, which here is a
  ''' listener, pool or sync thread, not the UI thread.
  ''' </summary>
  Public Class FormEvents

    Public Event NewDataIn(ByVal tcpB As Boolean)
    Public Event NewDataOu(ByVal tcpB As Boolean)
    Public Event NewSource(ByVal hostName As String)
    Public Event NewRandom(ByVal svrName As String, ByVal FlagNDX As Int16)

    ''' <summary>
    ''' Reports the server that GrabRandom picked, together with its index.
    ''' </summary>
    Sub RaiseRandom()
      RaiseEvent NewRandom(TSRemoteName, TimeStat)
    End Sub

    Sub RaiseDataIn(ByVal tcpB As Boolean)
      RaiseEvent NewDataIn(tcpB)
    End Sub

    Sub RaiseDataOu(ByVal tcpB As Boolean)
      RaiseEvent NewDataOu(tcpB)
    End Sub

    Sub RaiseSource(ByVal inHost As String)
      RaiseEvent NewSource(inHost)
    End Sub
  End Class

#End Region
  ''' <summary>
  ''' Windows Run key that is checked for the start-with-Windows value ATZ_Root.
  ''' </summary>
  Public Const SURegistry As String = "SOFTWARE\MICROSOFT\WINDOWS\CURRENTVERSION\RUN"
  ''' <summary>
  ''' Tick count at the NTP send, which OnUDPReceive turns into minus the round-trip time.
  ''' </summary>
  Public tmrNow As Int32
  ''' <summary>
  ''' Status text and local time of the last accepted sync.
  ''' </summary>
  Public LastUpdate As String
  Public LastUpdateD As Date

End Module
