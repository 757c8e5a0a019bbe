''' <summary>
''' What the test projects of the parts share: the suite's bin/ folder, running a command, waiting
''' for what a program does, and what the SetSystemTime stand-in recorded.
''' </summary>
Module TestKit
    Public ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    Public ReadOnly BinDir As String = Path.Combine(RepoRoot, "bin")

    Public Function Run(ByVal sFile As String, ByVal sArgs As String, Optional ByVal sDir As String = "") As String
        Dim pInfo As New ProcessStartInfo(sFile, sArgs)
        pInfo.WorkingDirectory = sDir
        pInfo.UseShellExecute = False
        pInfo.RedirectStandardOutput = True
        Using pRun As Process = Process.Start(pInfo)
            Dim sOut As String = pRun.StandardOutput.ReadToEnd()
            pRun.WaitForExit()
            Return sOut
        End Using
    End Function

    Public Function WaitFor(ByVal bCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim tEnd As Date = Date.UtcNow.AddSeconds(iSeconds)
        Do
            If bCheck() Then Return True
            Threading.Thread.Sleep(50)
        Loop While Date.UtcNow < tEnd
        Return bCheck()
    End Function

    ''' <summary>
    ''' The times the SetSystemTime stand-in was asked to set, oldest first.
    ''' </summary>
    Public Function ClockSets() As String()
        Dim sLog As String = If(Environment.GetEnvironmentVariable("ATZ_SETTIME_LOG"), "/tmp/ATZ_SetSystemTime.log")
        Return If(File.Exists(sLog), File.ReadAllLines(sLog), New String() {})
    End Function
End Module
