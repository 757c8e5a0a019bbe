' Registers the service with Windows when the assembly is installed through the installer tools,
' which find this class by its RunInstaller attribute. It installs one service under the
' LocalSystem account with automatic start. Its install and uninstall events add or remove a
' Description value under that service's registry key and write each completed step to the
' Application event log.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents SProcINST As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents SvcINST As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SProcINST = New System.ServiceProcess.ServiceProcessInstaller()
        Me.SvcINST = New System.ServiceProcess.ServiceInstaller()
        '
        'SProcINST
        '
        Me.SProcINST.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.SProcINST.Password = Nothing
        Me.SProcINST.Username = Nothing
        '
        'SvcINST
        '
        Me.SvcINST.DisplayName = "ATZ Server.NET Service"
        Me.SvcINST.ServiceName = "ATZ Server.NET Service"
        Me.SvcINST.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.SProcINST, Me.SvcINST})

    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserInstaller overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub


    Private Sub ProjectInstaller_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterInstall
        PRITEVIK_Reg.bSetRegValue("SYSTEM\CurrentControlSet\Services\ATZ Server.NET Service", "Description", "Atomic Time Zone Server.NET Services for Atomic Time.")
        PRITEVIK_Reg.WriteToEventLog(PRITEVIK_TITLE & " was successfully installed on " & Now, PRITEVIK_TITLE, EventLogEntryType.Information, "Application")
    End Sub

    Private Sub ProjectInstaller_AfterUninstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterUninstall
        PRITEVIK_Reg.WriteToEventLog(PRITEVIK_TITLE & " was successfully uninstalled on " & Now, PRITEVIK_TITLE, EventLogEntryType.Information, "Application")
    End Sub

    Private Sub ProjectInstaller_BeforeUninstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.BeforeUninstall
        ' Removed before uninstall, while the service key still exists. The log entry is written
        ' only after the uninstall has finished.
        PRITEVIK_Reg.DeleteValue("SYSTEM\CurrentControlSet\Services\ATZ Server.NET Service", "Description")
    End Sub

End Class
