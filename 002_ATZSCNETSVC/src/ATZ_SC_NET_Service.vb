Imports System.ServiceProcess

Public Class ATZ_SC_NET_Service
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Friend WithEvents SVR_Timer As System.Timers.Timer
    Private svrFreN As Integer
    Private svrFreQ As String
    Private Const ATZ_Soft As String = "Software\Atomic Time Zone"

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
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
        'More than one user Service may run within the same process. To add
        'another service to this process, change the following line to
        'create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New ATZ_SC_NET_Service, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ATZ_SC_NET_Service}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Service Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SVR_Timer = New System.Timers.Timer
        CType(Me.SVR_Timer, ComponentModel.ISupportInitialize).BeginInit()
        '
        'SVR_Timer
        '
        Me.SVR_Timer.Enabled = True
        Me.SVR_Timer.Interval = 1000
        '
        'ATZ_SC_NET_Service
        '
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = "ATZ_SC_NET_Service"
        CType(Me.SVR_Timer, ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        ATZSCT = DateSerial(2002, 1, 1)
        ReadATZInit()
        CurrentATZHost = ATZSHost
        InitSync()
    End Sub

    Sub ReadATZInit()
        appPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetCallingAssembly.Location)
        Dim readstring As String = bGetRegValue(ATZ_Soft, "ATZClient")
        If readstring = "" Then
            CreateKey(ATZ_Soft)
            bSetRegValue(ATZ_Soft, "ATZClient", "hostname:5:Minute/s:YES:3777")
            bSetRegValue(ATZ_Soft, "ATZClientLOG", "YES")
            ClientLOGS = True
            svrFreN = 5
            svrFreQ = "Minute/s"
            svrPort = 3777
            SecChange()
            Exit Sub
        End If
        Dim str() As String = Split(readstring, ":")
        'Read Pulse From Registry

        ATZSHost = str(0)
        svrFreN = str(1)
        svrFreQ = str(2)
        If UBound(str) <> 4 Then
            svrPort = 3777
            Dim tmpRegStr As String = ATZSHost & ":" & svrFreN & ":" & svrFreQ & ":" & str(3) & ":3777"
            bSetRegValue(ATZ_Soft, "ATZClient", tmpRegStr)
        Else
            'read port from raw save string
            svrPort = Val(str(4))
        End If

        readstring = bGetRegValue(ATZ_Soft, "ATZClientLOG")
        If LCase$(readstring) = "yes" Then
            ClientLOGS = True
        Else
            ClientLOGS = False
        End If

        readstring = bGetRegValue(ATZ_Soft, "ATZSCSecondary")
        If readstring <> "" Then
            ATZSSecondary = readstring
        Else
            ATZSSecondary = ""
        End If
        SecChange()
    End Sub

    Sub SecChange()
        SecstoWait = Val(svrFreN)
        Dim secUnit As String
        secUnit = Mid$(svrFreQ, 1, 3)
        Select Case secUnit
            Case "Min"
                SecstoWait = SecstoWait * 60
            Case "Hou"
                SecstoWait = SecstoWait * 3600
            Case "Day"
                SecstoWait = SecstoWait * 86400
        End Select
    End Sub

    Protected Overrides Sub OnStop()
    End Sub

    Protected Overrides Sub OnPause()
        GlobalPause = True
    End Sub

    Protected Overrides Sub OnContinue()
        ' Continue a paused service
        ReadATZInit()
        GlobalPause = False
    End Sub


    Private Sub SVR_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles SVR_Timer.Elapsed
        SecsWaited += 1
        If SecsWaited >= SecstoWait Then
            SecsWaited = 0
            If GlobalPause Then Exit Sub
            InitSync()
        End If
    End Sub
End Class
