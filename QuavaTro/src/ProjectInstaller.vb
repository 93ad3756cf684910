Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Threading

<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    'Required by the Component Designer
    Private components As IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller2 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller2 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller2
        '
        Me.ServiceProcessInstaller2.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller2.Password = Nothing
        Me.ServiceProcessInstaller2.Username = Nothing
        '
        'ServiceInstaller2
        '
        Me.ServiceInstaller2.DelayedAutoStart = True
        Me.ServiceInstaller2.Description = "Backup Tool Updater"
        Me.ServiceInstaller2.DisplayName = "AlriVanServiceUpdater"
        Me.ServiceInstaller2.ServiceName = "AlriVanServiceUpdater"
        Me.ServiceInstaller2.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'Installer2
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller2, Me.ServiceInstaller2})

    End Sub

    Friend WithEvents ServiceProcessInstaller2 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller2 As System.ServiceProcess.ServiceInstaller
    Public Sub New()
        MyBase.New()

        'This call is required by the component designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub ServiceInstaller2_AfterInstall(sender As Object, e As InstallEventArgs) Handles ServiceInstaller2.AfterInstall
        Dim sc As New ServiceController()
        sc.ServiceName = ServiceInstaller2.ServiceName
        Process.Start("cmd", "/c sc failure " & sc.ServiceName & " reset=0 actions=restart/0/restart/0/restart/0")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", "C:\Program Files (x86)\AlriVan\AlriVanService\QuavaTro.exe", "RUNASADMIN", Microsoft.Win32.RegistryValueKind.String)


        Thread.Sleep(2000)
        If sc.Status = ServiceControllerStatus.Stopped Then
            Try
                sc.Start()
                sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
            Catch ex As Exception
                Throw
            End Try


        End If
    End Sub
End Class
