' Stand-in for System.ServiceProcess.ServiceController, which Mono does not implement on Linux.
' 004 compiles it in place of Mono's when not building on Windows; it holds only what 004 calls.
' A service counts as installed while the Description its installer writes under
' HKLM\SYSTEM\CurrentControlSet\Services\<name> is there; it runs while the mono-service lock file
' that the NET stand-in of stubs/ gives it names a live process: in ATZ_LOCKDIR (default /tmp),
' the name with its spaces as underscores, then ".lock". Start and Stop run that NET stand-in
' (NET START|STOP "<name>"), found on PATH.
Namespace Global.System.ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Private ReadOnly sName As String
        Private pNET As Process

        Public Sub New(ByVal name As String)
            sName = name
        End Sub

        ''' <summary>
        ''' Throws for a service that is not installed. While a Start or Stop asked here is still
        ''' under way, the service is StartPending or StopPending.
        ''' </summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & sName, "Description", Nothing) Is Nothing Then
                    Throw New InvalidOperationException("Service " & sName & " was not found on computer '.'.")
                End If
                If pNET IsNot Nothing AndAlso Not pNET.HasExited Then
                    If pNET.StartInfo.Arguments.StartsWith("START") Then Return ServiceControllerStatus.StartPending
                    Return ServiceControllerStatus.StopPending
                End If
                Dim lockDir As String = Environment.GetEnvironmentVariable("ATZ_LOCKDIR")
                If String.IsNullOrEmpty(lockDir) Then lockDir = "/tmp"
                Try
                    Process.GetProcessById(CInt(IO.File.ReadAllText(IO.Path.Combine(lockDir, sName.Replace(" ", "_") & ".lock")).Trim()))
                    Return ServiceControllerStatus.Running
                Catch ex As Exception
                    Return ServiceControllerStatus.Stopped
                End Try
            End Get
        End Property

        Public ReadOnly Property CanStop As Boolean
            Get
                Return Status = ServiceControllerStatus.Running
            End Get
        End Property

        Public Sub Start()
            NET("START")
        End Sub

        Public Sub [Stop]()
            NET("STOP")
        End Sub

        Private Sub NET(ByVal sVerb As String)
            Dim psi As New ProcessStartInfo("NET", sVerb & " """ & sName & """")
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            pNET = Process.Start(psi)
        End Sub

        ''' <summary>
        ''' Throws once the timeout has passed without the service in that state.
        ''' </summary>
        Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
            Dim tEnd As Date = Date.UtcNow + timeout
            Do While Status <> desiredStatus
                If Date.UtcNow > tEnd Then Throw New TimeoutException("Time out has expired and the operation has not been completed.")
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        ''' <summary>
        ''' Status is read anew on every call here, so there is nothing kept to drop.
        ''' </summary>
        Public Sub Refresh()
        End Sub
    End Class
End Namespace
