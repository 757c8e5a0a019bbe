' Runs a Windows service whose one-second timer drives its whole life cycle. The first tick either
' shuts the service down or reads settings and starts a sync. Later ticks count seconds toward the
' next sync, watch for system clock jumps, retry the PRITEVIK login and enforce the trial period.
' Syncs run on separate threads started by SyncATZNow. Shared state lives outside this class
' (Stopping, SecsWaited, forcedSync and others), and OnStop, OnPause and the timer handler all
' read or set it.
Imports System.ServiceProcess
Imports System.Timers
Imports System.Threading

Public Class ATZS_Net_Service
    Inherits System.ServiceProcess.ServiceBase
    Friend WithEvents SVR_TMR As System.Timers.Timer
    ''' <summary>
    ''' True until the first timer tick, so the startup check and first sync run once per process.
    ''' </summary>
    Private NewStart As Boolean = True
    ''' <summary>
    ''' Seconds of drift between the tracked clock and UtcNow, recomputed on each tick.
    ''' </summary>
    Private dDiff As Double

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Dispose overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ATZS_Net_Service}

        ' Run blocks and hands control to the service control manager until every service in the
        ' array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SVR_TMR = New System.Timers.Timer()
        CType(Me.SVR_TMR, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SVR_TMR
        '
        Me.SVR_TMR.Enabled = True
        Me.SVR_TMR.Interval = 1000
        '
        'ATZS_Net_Service
        '
        Me.CanPauseAndContinue = True
        Me.ServiceName = "ATZS_Net_Service"
        CType(Me.SVR_TMR, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Sets the baseline for the clock-jump check in the timer handler, which then advances
        ' this value by one second per tick.
        followSyncD = Date.UtcNow
        Call GetEnvironment()
        Call AppFileRW()
    End Sub

    Protected Overrides Sub OnStop()
        ' Set first so that StopATZService, which tests Stopping, does nothing once a normal stop
        ' is under way.
        Stopping = True
        StopAllATZServers()
    End Sub

    Sub StopAllATZServers()
        ' A server kind is stopped only when its enable flag and its t or u flag are both set. The
        ' second argument is True for the t flag and False for the u flag. NTP has only a u case.
        If s13e And s13t Then StopATZServers("DayTime", True)
        If s13e And s13u Then StopATZServers("DayTime", False)
        If s37e And s37t Then StopATZServers("Time", True)
        If s37e And s37u Then StopATZServers("Time", False)
        If s123e And s123u Then StopATZServers("NTP", False)
        If s519e And s519t Then StopATZServers("UnixTime", True)
        If s519e And s519u Then StopATZServers("UnixTime", False)
        If s3777e And s3777t Then StopATZServers("ATZ", True)
        If s3777e And s3777u Then StopATZServers("ATZ", False)
    End Sub

    Sub StopATZService()
        Dim cMode As Boolean = True
        ' Stopping guards against re-entry, so the shutdown below runs at most once per process.
        If Stopping = False Then
            Stopping = True
            Try
                ' Message boxes appear only when InteractWDT is set. AboutLoad picks the text:
                ' False means another copy is already running, True means the trial has expired.
                If InteractWDT Then
                    If AboutLoad = False Then MsgBox("ATZ Server.NET is already running in GUI mode, please close it first.", _
                                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, _
                                    "ATZ Server.NET Service")

                    If AboutLoad = cMode Then MsgBox("Your trial period has expired for ATZ Server.NET!" & vbNewLine & _
                                    "Trial Period from: " & DEMOStart & " -> " & DEMOFin & vbNewLine & vbNewLine & _
                                    "To continue to use ATZ Server.NET, you must register and license your copy!" & vbNewLine & _
                                    "You may do this from the ATZ Server.NET Service Configuration utility.", _
                                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, _
                                    "ATZ Server.NET Service")
                End If
                Dim ATZ_Service As New Process

                ' Stops the service through the NET command in a hidden window, using the name the
                ' installer registers.
                ATZ_Service.StartInfo.FileName = "NET"
                ATZ_Service.StartInfo.Arguments = "STOP " & Chr(34) & "ATZ Server.NET Service" & Chr(34)
                ATZ_Service.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                ATZ_Service.Start()
            Catch ex As Exception
                If InteractWDT Then MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Private Sub SVR_TMR_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles SVR_TMR.Elapsed

        If NewStart Then
            NewStart = False
            ' In a single-line If, the colon keeps both ReadATZFile and SyncATZNow inside the
            ' Else. Settings are read and a first sync begins only when PrevInstance is False and
            ' AboutLoad is False.
            If PrevInstance() Or AboutLoad Then StopATZService() Else ReadATZFile() : SyncATZNow()
        End If

        SecsWaited += 1

        If SSysTime Then
            ' followSyncD moves only with elapsed ticks, so a gap against UtcNow means the system
            ' clock jumped. Example: with SSysTimeT of 5, followSyncD 10:00:00 and UtcNow 10:00:07
            ' give dDiff 7, which forces a sync.
            followSyncD = DateAdd(DateInterval.Second, 1, followSyncD)
            ATZSync1D = DateAdd(DateInterval.Second, 1, ATZSync1D)
            ATZSync2D = DateAdd(DateInterval.Second, 1, ATZSync2D)
            dDiff = DateDiff(DateInterval.Second, followSyncD, Date.UtcNow)
            If (dDiff > SSysTimeT Or dDiff < -SSysTimeT) And forcedSync = False Then
                ATZSNSVRUp = False
                ' Setting SecsWaited to SecsToWait makes the check just below start the sync on
                ' this same tick. forcedSync blocks a repeat while it stays True.
                forcedSync = True : SecsWaited = SecsToWait
            End If
        End If

        If SecsWaited >= SecsToWait Then
            SecsWaited = 0
            SyncATZNow()
        End If

        If ATZSNSVRUp And PRITEVIKLogin = False And PRITEVIKValid = False And _
        PRITEVIKSyncC <= 4 Then
            ' Tries on the first pass, then only on ticks where a sync was just started. Capping
            ' PRITEVIKSyncC at 4 before the increment allows five tries at most.
            If PRITEVIKSyncC = 0 Or SecsWaited = 0 Then
                PRITEVIKSyncC += 1
                PRITEVIKLogin = True
                PRITEVIKThread()
            End If
        End If

        ' Skipped when DEMODays holds 5555 or Reg_CodeK is not empty. DateDiff by day counts day
        ' boundaries since DEMOStart, so at 15 or more it disables the timer and shuts the service
        ' down.
        If DEMODays <> 5555 And Reg_CodeK = "" Then
            DEMODays = DateDiff(DateInterval.Day, DEMOStart, Now)
            If DEMODays >= 15 Then AboutLoad = True : SVR_TMR.Enabled = False : StopATZService()
        End If

    End Sub

    Sub SyncATZNow()
        ' Each call makes a new thread and overwrites the shared reference, so an earlier sync
        ' thread may still be running.
        ATZ_SyncThread = New Thread(AddressOf SyncATZSVR)
        ATZ_SyncThread.Name = "ATZ_SyncThread"
        ATZ_SyncThread.Priority = ThreadPriority.Highest
        ATZ_SyncThread.Start()
    End Sub

    Protected Overrides Sub OnContinue()
        ' Pausing only sets GlobalPause, and the timer keeps ticking meanwhile. On resume,
        ' CheckB_A_IPS runs again.
        GlobalPause = False
        Call CheckB_A_IPS()
    End Sub

    Protected Overrides Sub OnPause()
        GlobalPause = True
    End Sub

End Class
