Imports System.Net.Sockets
Imports System.IO

''' <summary>
''' The 15-day trial and the registration. The trial start and any registration code are kept in
''' PRITEVIK_ATZSN.REG in AppPath; a code counts only while the licence server accepts it.
''' </summary>
Module PRITEVIK_Register
    Public DEMOStart As Date
    Public DEMOFin As Date
    ''' <summary>
    ''' Days since DEMOStart, or 5555 once registered.
    ''' </summary>
    Public DEMODays As Integer
    Public Reg_CodeK As String = ""
    ''' <summary>
    ''' The port of the maker's PRITEVIK server, which signs servers in and answers as the licence
    ''' server. Its host is the registry value ATZServer.
    ''' </summary>
    Public Const PRITEVIK_Port As Integer = 3778
    Private Const RegFile As String = "PRITEVIK_ATZSN.REG"

    ''' <summary>
    ''' Reads the trial start and any stored code, writing today's date on the first run. Once the
    ''' trial is over it sets AboutLoad.
    ''' </summary>
    Public Sub AppFileRW()
        Dim fnam As String = AppPath & "\" & RegFile
        If Dir(fnam) = "" Then
            File.WriteAllLines(fnam, New String() {Format(Now, "yyyy-MM-dd"), ""})
        End If
        Dim sLines() As String = File.ReadAllLines(fnam)
        DEMOStart = Date.ParseExact(Trim(sLines(0)), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        DEMOFin = DateAdd(DateInterval.Day, 15, DEMOStart)
        Reg_CodeK = ""
        If UBound(sLines) >= 1 Then
            If Trim(sLines(1)) <> "" AndAlso LicenceAnswer(sLines(1)) = "OK" Then Reg_CodeK = Trim(sLines(1))
        End If
        If Reg_CodeK <> "" Then
            DEMODays = 5555
        Else
            DEMODays = DateDiff(DateInterval.Day, DEMOStart, Now)
            If DEMODays >= 15 Then AboutLoad = True
        End If
    End Sub

    ''' <summary>
    ''' Asks the licence server to register sCode, and stores it only when accepted. Returns the
    ''' server's answer, or the error when it can't be reached.
    ''' </summary>
    Public Function RegisterCode(ByVal sCode As String) As String
        Dim sAnswer As String = LicenceAnswer(sCode)
        If sAnswer = "OK" Then
            Reg_CodeK = Trim(sCode)
            DEMODays = 5555
            AboutLoad = False
            File.WriteAllLines(AppPath & "\" & RegFile, New String() {Format(DEMOStart, "yyyy-MM-dd"), Reg_CodeK})
        End If
        Return sAnswer
    End Function

    Private Function LicenceAnswer(ByVal sCode As String) As String
        Try
            Return PRITEVIK_Ask(PRITEVIK_Reg.bGetRegValue(ATZ_Soft, "ATZServer"), "REGISTER " & Trim(sCode))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends one line to the PRITEVIK server at sHost and returns its one-line answer. Throws when
    ''' the server can't be reached.
    ''' </summary>
    Public Function PRITEVIK_Ask(ByVal sHost As String, ByVal sRequest As String) As String
        Using pClient As New TcpClient(sHost, PRITEVIK_Port)
            Dim pStream As NetworkStream = pClient.GetStream
            pStream.ReadTimeout = 5000
            Dim pWriter As New StreamWriter(pStream)
            pWriter.WriteLine(sRequest)
            pWriter.Flush()
            Return Trim(New StreamReader(pStream).ReadLine)
        End Using
    End Function
End Module
