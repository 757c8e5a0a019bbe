''' <summary>
''' The Configuration tool's own part of PRITEVIK_Reg: the server list and the service's settings,
''' read from the registry as the service reads them at its start. The registry helpers and
''' PRITEVIK_TITLE are in the shared part of this module.
''' </summary>
Partial Module PRITEVIK_Reg
    Public Const ATZ_Soft As String = "Software" & "\" & "Atomic Time Zone Server"
    Public appPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    Public AboutLoad As Boolean

    Public Structure ATZ_Servers
        Public Host As String
        Public Name As String
        Public Flag As Short
        Public Serv As String
    End Structure
    Public ATZ_Svrs() As ATZ_Servers = New ATZ_Servers(149) {}
    Private ATZ_Regions() As Short = New Short(149) {}
    ''' <summary>
    ''' The last index into ATZ_Svrs; 0 when the server list could not be read.
    ''' </summary>
    Public TotalTimeS As Short
    Public ATZ_Count As Short

    Public ATZDSyncH As String
    Public TSRemoteHost As String
    Public SyncV As Integer
    Public SecsToWait As Integer
    Public SecStr As String
    Public GlobalTZCode As String
    Public RandomSync As Boolean
    Public NTPVer As Short
    Public ATZLogs As Boolean

    Public prt123 As Short
    Public prt13 As Short
    Public prt37 As Short
    Public prt3777 As Short
    Public prt519 As Short
    Public Total13T As Integer
    Public Total13U As Integer
    Public Total37T As Integer
    Public Total37U As Integer
    Public Total123U As Integer
    Public Total519T As Integer
    Public Total519U As Integer
    Public Total3777T As Integer
    Public Total3777U As Integer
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

    ''' <summary>
    ''' Loads the server list, then the settings. With no Settings value the service has never
    ''' run, and the values it writes on its first run are shown instead. Nothing is written.
    ''' </summary>
    Public Sub ReadATZFile()
        Dim fnam As String = appPath & "\" & "PRITEVIK_ATZS5.ATZ"
        Dim s1bs() As String
        Dim gInt As Integer
        TotalTimeS = 0
        If Dir(fnam) = "" Then Exit Sub
        ' Five header lines, then "host:::name:::flag:::serv" up to the first blank line, as the
        ' service reads them.
        For Each llbyte As String In IO.File.ReadAllLines(fnam)
            If llbyte = "" Then Exit For
            gInt = gInt + 1
            If gInt > 5 Then
                s1bs = Split(llbyte, ":::", 4)
                If UBound(s1bs) = 3 Then
                    If Not IsNumeric(s1bs(2)) Then s1bs(2) = "2"
                    If Left(s1bs(0), 1) <> ";" Then
                        TotalTimeS += 1
                        ATZ_Svrs(TotalTimeS - 1).Host = s1bs(0)
                        ATZ_Svrs(TotalTimeS - 1).Name = s1bs(1)
                        ATZ_Svrs(TotalTimeS - 1).Flag = Val(s1bs(2))
                        ATZ_Svrs(TotalTimeS - 1).Serv = s1bs(3)
                    End If
                End If
            End If
        Next
        TotalTimeS -= 1

        Dim bFirst As Boolean = (bGetRegValue(ATZ_Soft, "Settings") = "")
        ATZDSyncH = "time-b.nist.gov"
        If bGetRegValue(ATZ_Soft, "ATZDSyncH") <> "" Then ATZDSyncH = Trim(bGetRegValue(ATZ_Soft, "ATZDSyncH"))
        ATZLogs = (FirstOr(bFirst, "EnableLogging", "YES") = "YES")
        ' Settings is "random:interval:unit:zone:version", e.g. "YES:59:Minutes/s:NA:36".
        s1bs = Split(FirstOr(bFirst, "Settings", "YES:59:Minute/s:NA:36"), ":", 5)
        If UBound(s1bs) > 2 Then
            RandomSync = (UCase(s1bs(0)) = "YES")
            If IsNumeric(s1bs(1)) Then
                SyncV = Val(s1bs(1))
                If SyncV = 0 Then SyncV = 59
            End If
            SecStr = s1bs(2)
            GlobalTZCode = Trim(s1bs(3))
            If GlobalTZCode = "" Then GlobalTZCode = "NA"
            NTPVer = 36
            If UBound(s1bs) = 4 AndAlso IsNumeric(s1bs(4)) Then NTPVer = Int(Trim(s1bs(4)))
        End If
        Dim bNone As Boolean
        ReadSvc(FirstOr(bFirst, "DTS13", "NO:YES:YES:13"), s13e, s13t, s13u, prt13)
        ReadSvc(FirstOr(bFirst, "NTP37", "YES:YES:YES:37"), s37e, s37t, s37u, prt37)
        ' SNTP has no TCP mode; its TCP field is not read.
        ReadSvc(FirstOr(bFirst, "SNTP123", "YES:NO:YES:123"), s123e, bNone, s123u, prt123)
        ReadSvc(FirstOr(bFirst, "UNIX519", "YES:YES:NO:519"), s519e, s519t, s519u, prt519)
        ReadSvc(FirstOr(bFirst, "ATZ3777", "YES:YES:NO:3777"), s3777e, s3777t, s3777u, prt3777)
        TSRemoteHost = ATZDSyncH
        CalcIntC()
        CalcRandR()
    End Sub

    ''' <summary>
    ''' The registry value, or on a first run the default the service writes for it.
    ''' </summary>
    Private Function FirstOr(ByVal bFirst As Boolean, ByVal sValue As String, ByVal sDefault As String) As String
        If bFirst Then Return sDefault
        Return bGetRegValue(ATZ_Soft, sValue)
    End Function

    ''' <summary>
    ''' Reads "enabled:tcp:udp:port". TCP and UDP count only while the server is enabled.
    ''' </summary>
    Private Sub ReadSvc(ByVal sVal As String, ByRef bE As Boolean, ByRef bT As Boolean, ByRef bU As Boolean, ByRef iPrt As Short)
        Dim s1bs() As String = Split(sVal, ":", 4)
        If UBound(s1bs) > 2 Then
            iPrt = Val(s1bs(3))
            bE = (s1bs(0) = "YES")
            bT = bE And s1bs(1) = "YES"
            bU = bE And s1bs(2) = "YES"
        End If
    End Sub

    ''' <summary>
    ''' Seconds between syncs from SyncV and the unit in SecStr, as the service counts them.
    ''' </summary>
    Public Sub CalcIntC()
        If Left(SecStr, 3) = "Sec" Then
            If SyncV < 31 Then SyncV = 30
            SecsToWait = SyncV
        ElseIf Left(SecStr, 3) = "Min" Then
            SecsToWait = SyncV * 60
        ElseIf Left(SecStr, 3) = "Hou" Then
            SecsToWait = SyncV * 3600
        Else
            SecsToWait = SyncV * 86400
        End If
    End Sub

    ''' <summary>
    ''' Collects the servers whose Name ends with GlobalTZCode, from index 1 of ATZ_Regions.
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
End Module
