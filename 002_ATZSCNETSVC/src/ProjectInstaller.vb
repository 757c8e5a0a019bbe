Imports System.ServiceProcess

<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer
    Friend WithEvents SProcInst As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents SInst As System.ServiceProcess.ServiceInstaller

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SProcInst = New System.ServiceProcess.ServiceProcessInstaller
        Me.SInst = New System.ServiceProcess.ServiceInstaller
        '
        'SProcInst
        '
        Me.SProcInst.Account = ServiceProcess.ServiceAccount.LocalSystem
        Me.SProcInst.Password = Nothing
        Me.SProcInst.Username = Nothing
        '
        'SInst
        '
        Me.SInst.DisplayName = "ATZ Server Client.NET"
        Me.SInst.ServiceName = "ATZ Server Client.NET"
        Me.SInst.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.SProcInst, Me.SInst})

    End Sub

#End Region

    Private Sub ProjectInstaller_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterInstall
        bSetRegValue("SYSTEM\CurrentControlSet\Services\ATZ Server Client.NET", "Description", "Synchronizes Computer Time with the ATZ Server.")
        WriteToEventLog("Atomic Time Zone Server - Client.NET was successfully installed on " & Now, ATZ_TITLE, EventLogEntryType.Information, "Application")
    End Sub

    Private Sub ProjectInstaller_AfterUninstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterUninstall
        WriteToEventLog("Atomic Time Zone Server - Client.NET was successfully uninstalled on " & Now, ATZ_TITLE, EventLogEntryType.Information, "Application")
    End Sub

    Private Sub ProjectInstaller_BeforeUninstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.BeforeUninstall
        DeleteValue("SYSTEM\CurrentControlSet\Services\ATZ Server Client.NET", "Description")
    End Sub
End Class
