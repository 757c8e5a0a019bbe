Imports System.Net.Sockets

''' <summary>
''' Synchronises the Windows clock with a time server over TCP. InitSync builds a 24-byte request
''' holding the client's timestamp, connects to CurrentATZHost, sends the request and starts an
''' asynchronous read. Grab3777 handles the 24-byte reply: it decodes the timestamps with GetATZSM,
''' adds half the measured round trip and sets the system time. ATZSwapHosts picks another host
''' after a failure. The module fields carry state between the sending and receiving halves, so
''' InitSync must run before each reply is handled.
''' </summary>
Module PRITEVIK_SVR_Client


    ''' <summary>
    ''' Win32 call that sets the clock in UTC, which is why Grab3777 fills it from the server's UTC
    ''' time and not from the local time.
    ''' </summary>
    Public Declare Function SetSystemTime Lib "KERNEL32.DLL" (ByRef lpSystemTime As SYSTEMTIME) As Integer
    ''' <summary>
    ''' The eight fields follow the Win32 layout in order, so they must stay Short and keep this
    ''' order.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    Public CurVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString

    Public appPath As String
    Public ATZSCT As Date
    Public txt3777 As String
    Public oldTool As String = ATZ_TITLE
    Public runStartUp As Boolean
    Public ATZSHost As String
    ''' <summary>
    ''' tmrNow holds the tick count taken just before connecting; Grab3777 then replaces it with the
    ''' elapsed round trip in milliseconds.
    ''' </summary>
    Public SecsWaited, SecstoWait, tempMS, tmrNow As Integer
    Public svrPort As Short
    Public Const ATZ_TITLE As String = "Atomic Time Zone Server - Client.NET"
    Public ATZSSecondary As String
    ''' <summary>
    ''' Counts host swaps; on the fifth swap ATZSwapHosts goes back to the primary host and restarts
    ''' the count.
    ''' </summary>
    Public ATZSSwap As Integer
    Public CurrentATZHost As String
    Public lstRnd As Short
    Public ClientLOGS, GlobalPause As Boolean
    ''' <summary>
    ''' Shared connection; every InitSync replaces it with a new client, and Grab3777 closes it
    ''' whatever the outcome.
    ''' </summary>
    Private o3777 As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Copy of the reply that GetATZSM decodes. Only bytes 0–4 and 8–23 are copied into it.
    ''' </summary>
    Public ATZSP_B(23) As Byte
    ''' <summary>
    ''' Receives the raw 24-byte reply through BeginRead.
    ''' </summary>
    Public ATZSP(23) As Byte
    Public ATZSP_T(23) As Byte 'Time Zero

    ''' <summary>
    ''' Floating-point remainder that keeps the fraction: 1234.5 Mod 1000 gives 234.5.
    ''' </summary>
    Public Function mdiv2(ByVal dividend As Double, ByVal divisor As Long) As Double
        mdiv2 = dividend Mod divisor
    End Function

    ''' <summary>
    ''' Handles connect errors in the Catch, and the Finally either sends the request and starts the
    ''' read or closes the socket.
    ''' </summary>
    Public Sub InitSync()
        o3777 = New System.Net.Sockets.TcpClient
        Try
            ' Bytes 0–7 are a fixed header that goes out with every request.
            ATZSP_T(0) = 65
            ATZSP_T(1) = 84
            ATZSP_T(2) = 90
            ATZSP_T(3) = 67
            ATZSP_T(4) = Asc("5")
            ATZSP_T(5) = 85
            ATZSP_T(6) = 84
            ATZSP_T(7) = 67
            ' If GrabATZST fails it returns Nothing, and indexing that raises an error that the
            ' Catch below handles.
            Dim tmpTime As Byte() = GrabATZST()
            ATZSP_T(8) = tmpTime(0)
            ATZSP_T(9) = tmpTime(1)
            ATZSP_T(10) = tmpTime(2)
            ATZSP_T(11) = tmpTime(3)
            ATZSP_T(12) = tmpTime(4)
            ATZSP_T(13) = tmpTime(5)
            ATZSP_T(14) = tmpTime(6)
            ATZSP_T(15) = tmpTime(7)
            ATZSP_T(16) = 0
            ATZSP_T(17) = 0
            ATZSP_T(18) = 0
            ATZSP_T(19) = 0
            ATZSP_T(20) = 0
            ATZSP_T(21) = 0
            ATZSP_T(22) = 0
            ATZSP_T(23) = 0
            ' The tick is taken before Connect, so the round trip measured in Grab3777 includes
            ' the connection setup time.
            tmrNow = Environment.TickCount
            o3777.Connect(CurrentATZHost, svrPort)
        Catch
            WriteToEventLog("Atomic Time Zone Server - Client.NET encountered an error: " & CStr(Err.Number) & " " & Err.Description & " while attempting to connect to ATZ Server: " & CurrentATZHost, ATZ_TITLE, EventLogEntryType.Error, "Application")
            SyncShow("Error #" & Err.Number & " connecting to " & CurrentATZHost & ": " & Err.Description)
            ATZSwapHosts()
        Finally
            ' Finally also runs after a failed connect; Connected is then False and the socket is
            ' only closed.
            If o3777.Connected Then
                Dim tS As NetworkStream = o3777.GetStream

                If tS.CanWrite Then
                    tS.Write(ATZSP_T, 0, ATZSP_T.Length)
                End If
                If tS.CanRead Then
                    ' The reply is handled on a thread-pool callback, so InitSync returns before
                    ' any time is set.
                    tS.BeginRead(ATZSP, 0, 24, AddressOf Grab3777, Nothing)
                End If
            Else
                o3777.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the next host: a random entry from a semicolon-separated secondary list, the single
    ''' secondary, or the primary when no secondary exists.
    ''' </summary>
    Public Sub ATZSwapHosts()
        If ATZSSecondary <> "" Then
            ATZSSwap += 1
            If InStr(ATZSSecondary, ";") Then
                'Split By Semi-Colon
                Dim tmpATZSecondary() As String = Split(ATZSSecondary, ";")
                Rnd(-1)
                Randomize()
                ' The Short conversion rounds, so rndCount falls in 0..UBound.
                Dim rndCount As Short = Rnd() * UBound(tmpATZSecondary)

                ' Avoids the previous pick. With three hosts (UBound 2) and lstRnd 2, a pick of 2
                ' becomes 3, which is out of range and is cut back to 1.
                If rndCount = lstRnd Then
                    rndCount += 1
                End If
                If rndCount > UBound(tmpATZSecondary) Then
                    rndCount = rndCount - 2
                End If
                If rndCount < 0 Then
                    rndCount = 0
                End If
                lstRnd = rndCount
                CurrentATZHost = Trim(tmpATZSecondary(rndCount))
            Else
                'No Semicolon
                CurrentATZHost = ATZSSecondary
            End If
            If ATZSSwap >= 5 Then
                ATZSSwap = 0
                CurrentATZHost = ATZSHost
            End If
        Else
            'No Secondary
            CurrentATZHost = ATZSHost
        End If

        SecsWaited = SecstoWait - 10

    End Sub

    ''' <summary>
    ''' Any failure before the bytes are decoded closes the socket. Errors from EndRead also trigger
    ''' a host swap.
    ''' </summary>
    Private Sub Grab3777(ByVal arE As IAsyncResult)
        Try
            Dim bytesread As Short = o3777.GetStream.EndRead(arE)
            If bytesread <> 24 Then
                SyncShow("No time received from " & CurrentATZHost)
                o3777.Close()
                Exit Sub
            End If
            ' From here on tmrNow is the round trip in milliseconds, measured from before Connect.
            tmrNow = Environment.TickCount - tmrNow
            o3777.Close()
        Catch E As Exception
            WriteToEventLog("Atomic Time Zone Server - Client.NET encountered an error: " & E.Message & " " & Err().Description & " while in module Receive.", ATZ_TITLE, EventLogEntryType.Error, "Application")
            SyncShow("Error receiving from " & CurrentATZHost & ": " & E.Message)
            ATZSwapHosts()
            o3777.Close()
            Exit Sub
        End Try

        ATZSP_B(0) = ATZSP(0)
        ATZSP_B(1) = ATZSP(1)
        ATZSP_B(2) = ATZSP(2)
        ATZSP_B(3) = ATZSP(3)
        ATZSP_B(4) = ATZSP(4)

        ATZSP_B(8) = ATZSP(8)
        ATZSP_B(9) = ATZSP(9)
        ATZSP_B(10) = ATZSP(10)
        ATZSP_B(11) = ATZSP(11)
        ATZSP_B(12) = ATZSP(12)
        ATZSP_B(13) = ATZSP(13)
        ATZSP_B(14) = ATZSP(14)
        ATZSP_B(15) = ATZSP(15)

        ATZSP_B(16) = ATZSP(16)
        ATZSP_B(17) = ATZSP(17)
        ATZSP_B(18) = ATZSP(18)
        ATZSP_B(19) = ATZSP(19)
        ATZSP_B(20) = ATZSP(20)
        ATZSP_B(21) = ATZSP(21)
        ATZSP_B(22) = ATZSP(22)
        ATZSP_B(23) = ATZSP(23)

        ' Offset 16 holds the server's time in milliseconds.
        Dim fdtDate As Double = GetATZSM(16)
        ' Offset 8 is the reply's field in the same position as the client timestamp sent in the
        ' request.
        Dim tdtDate As Double = GetATZSM(8)
        Dim rtDiff As Double = fdtDate - tdtDate

        ' Takes the milliseconds within the second from the text form. For 123456789.25, Str gives
        ' " 123456789.25", Right 6 gives "789.25" and incMS becomes 789. With no dot, the last
        ' three digits are used.
        Dim dotPlace As Integer = InStr(1, Str(fdtDate), ".")
        Dim incMS As Integer
        If dotPlace > 0 Then
            incMS = Val(Right$(Mid$(Str(fdtDate), 1, dotPlace + 2), 6))
        Else
            incMS = Val(Right$(Str(fdtDate), 3))
        End If
        tdtDate /= 1000
        ' Milliseconds become seconds, then days, then the constant day offset is added before the
        ' OLE Automation conversion.
        Dim nTime As Date = System.DateTime.FromOADate(tdtDate / 86400 + 37257)

        fdtDate /= 1000
        Dim newTime As Date = System.DateTime.FromOADate(fdtDate / 86400 + 37257)

        ' Adds half the round trip as the one-way delay. With incMS 900 and tmrNow 300, the result
        ' is 1050: one second is added to newTime and 50 ms remain.
        Dim rTimeMS As Integer = incMS + tmrNow / 2
        If rTimeMS >= 1000 Then
            Dim seccnt As Integer = (incMS + (tmrNow / 2)) \ 1000
            newTime = DateAdd(DateInterval.Second, seccnt, newTime)
            rTimeMS -= (rTimeMS \ 1000) * 1000
        End If
        Dim SysT As New SYSTEMTIME
        SysT.wMilliseconds = rTimeMS
        SysT.wHour = Hour(newTime)
        SysT.wMinute = Minute(newTime)
        SysT.wSecond = Second(newTime)
        SysT.wDay = DateAndTime.Day(newTime)
        SysT.wMonth = Month(newTime)
        SysT.wYear = Year(newTime)
        ' The clock is set only when the two decoded timestamps differ.
        If rtDiff <> 0 Then
            SetSystemTime(SysT)
        End If
        ' nTime is converted to local time only for the log entry.
        nTime = System.TimeZone.CurrentTimeZone.ToLocalTime(nTime)
        SyncShow("Synchronized with " & CurrentATZHost & vbCrLf & "Time received: " & Format(newTime, "yyyy-MM-dd HH:mm:ss") & "." & Format(rTimeMS, "000") & " UTC")
        If ClientLOGS Then WriteLog(newTime, nTime, CStr(incMS), CStr(tempMS), ATZSP(4).ToString)
    End Sub

    Private Sub SyncShow(ByVal sResult As String)
        'What the last synchronisation did, for the window's text box and its tray tip.
        txt3777 = sResult
        ' The tray tip gets at most the first 63 characters.
        oldTool = Left(sResult, 63)
    End Sub

    ''' <summary>
    ''' Reads 8 big-endian bytes from the given offset: 4 bytes of whole seconds and 4 bytes of a
    ''' fraction of 2^32. For 0,0,0,10 followed by 128,0,0,0 the result is 10500 ms. On error it
    ''' logs and returns 0.
    ''' </summary>
    Public Function GetATZSM(ByVal offset As Short) As Double
        On Error GoTo GetATZSM_Error

        Dim cnt As Integer
        Dim result, Fraction As Double
        For cnt = 0 To 3
            result = 256 * result + Int(ATZSP_B(offset + cnt))
        Next cnt
        For cnt = 4 To 7
            Fraction = 256 * Fraction + Int(ATZSP_B(offset + cnt))
        Next cnt
        GetATZSM = result * 1000 + Fraction * 1000 / 4294967296.0#
        Exit Function

GetATZSM_Error:
        WriteToEventLog("Atomic Time Zone Server - Client.NET encountered an error: " & CStr(Err.Number) & " " & Err.Description & " while in module ATZSM.", ATZ_TITLE, EventLogEntryType.Error, "Application")
        Exit Function
    End Function

    ''' <summary>
    ''' Encodes the current UTC time as 8 big-endian bytes, in the format that GetATZSM decodes. It
    ''' also stores the millisecond in tempMS for the log.
    ''' </summary>
    Function GrabATZST() As Byte()
        On Error GoTo GrabATZST_Error

        Dim T_Time(7) As Byte
        ' Whole seconds from the fixed base date to now, in UTC.
        Dim ticks As Double = DateDiff(DateInterval.Second, DateSerial(2002, 1, 1), Date.UtcNow)
        Dim dwSS As Double, sTi As Double
        tempMS = System.DateTime.Now.Millisecond
        ticks = ticks * 1000 + tempMS
        sTi = ticks / 1000
        ' Turns the milliseconds into a fraction of 2^32: 500 ms gives 2^31, which becomes the
        ' bytes 128,0,0,0.
        dwSS = mdiv2(ticks, 1000&) * 4294967296.0# / 1000
        Dim q As Integer
        Dim tempMeS As Double = sTi
        ' Fills T_Time(3) with the most significant byte of the seconds, down to T_Time(0) with
        ' the least.
        For q = 3 To 0 Step -1
            Dim scaler As Double = 256 ^ q
            T_Time(q) = Int(tempMeS / scaler)
            tempMeS -= T_Time(q) * scaler
        Next q
        tempMeS = dwSS
        For q = 7 To 4 Step -1
            T_Time(q) = Int(mdiv2(tempMeS, 256&))
            tempMeS /= 256
        Next q
        ' Swaps the seconds bytes so that index 0 is the most significant. Fraction bytes 4–7
        ' already run from most to least significant.
        Dim tmpATZSTz(7) As Byte
        tmpATZSTz(0) = T_Time(3)
        tmpATZSTz(1) = T_Time(2)
        tmpATZSTz(2) = T_Time(1)
        tmpATZSTz(3) = T_Time(0)
        tmpATZSTz(4) = T_Time(4)
        tmpATZSTz(5) = T_Time(5)
        tmpATZSTz(6) = T_Time(6)
        tmpATZSTz(7) = T_Time(7)
        Return tmpATZSTz

GrabATZST_Error:

        WriteToEventLog("Atomic Time Zone Server - Client.NET encountered an error: " & CStr(Err.Number) & " " & Err.Description & " while in module ATZST.", ATZ_TITLE, EventLogEntryType.Error, "Application")
        Exit Function
    End Function

    ''' <summary>
    ''' Appends one line to a daily log file. The file is named from the day, month and two-digit
    ''' year, and the header is written only when the file is new.
    ''' </summary>
    Public Sub WriteLog(ByVal inDate As Date, ByVal oldDate As Date, ByVal inMilli As String, ByVal oldMilli As String, ByVal ATZSVer As String)
        Dim tFileNum As Integer = FreeFile()
        Dim fH As String
        Dim tDD, tMM, tYY As String
        tDD = Format(Now, "dd")
        tMM = Format(Now, "MM")
        tYY = Format(Now, "yy")
        Dim sExists As String
        ' Creates the Logs folder on first use, before FileOpen needs it.
        If Dir(appPath & "\Logs", FileAttribute.Directory) = "" Then
            MkDir(appPath & "\Logs")
        End If
        fH = appPath & "\Logs\" & "ATZSNC" & tDD & tMM & tYY & ".LOG"
        sExists = Dir$(fH)
        Try
            If sExists <> "" Then
                FileOpen(tFileNum, fH, OpenMode.Append)
            Else
                FileOpen(tFileNum, fH, OpenMode.Output)
                PrintLine(tFileNum, "#Software Service: Atomic Time Zone Server - Client.NET")
                PrintLine(tFileNum, "#Version: " & CurVersion)
                PrintLine(tFileNum, "#Date: " & Now)
                PrintLine(tFileNum, "#Fields: date time r-date r-time r-milliseconds c-date c-time c-milliseconds r-hostname r-version")
            End If
            PrintLine(tFileNum, Format(Now, "yyyy-MM-dd") & " " & Format(Now, "HH:mm:ss") & " " & Format(inDate, "yyyy-MM-dd") & " " & Format(inDate, "HH:mm:ss") & " " & inMilli & " " & Format(oldDate, "yyyy-MM-dd") & " " & Format(oldDate, "HH:mm:ss") & " " & oldMilli & " " & CurrentATZHost & " ATZSN" & ATZSVer)
            FileClose(tFileNum)
        Catch ex As Exception
            FileClose(tFileNum)
            ' Write errors are reported in the window text and not raised, so a failed log write
            ' cannot break a completed synchronisation.
            txt3777 = "Error #" & Err.Number & " in Log: " & ex.Message
        End Try
    End Sub

End Module
