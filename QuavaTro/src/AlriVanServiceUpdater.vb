Imports Ionic.Zip
Imports Limilabs.Mail
Imports Microsoft.Win32
Imports Renci.SshNet
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Threading

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class AlriVanServiceUpdater
    Inherits System.ServiceProcess.ServiceBase

    Private MyThread As Thread
    Dim LogText As String
    ReadOnly LogFolder As String = My.Application.Info.DirectoryPath & "\Logs"
    ReadOnly Log As String = My.Application.Info.DirectoryPath & "\Logs\QuavaTroLog.log"


    ReadOnly ProgramFile As String = My.Application.Info.DirectoryPath & "\AlriVan.exe"
    ReadOnly UpdateFolder As String = My.Application.Info.DirectoryPath & "\AlriVanUpdate"
    ReadOnly NewProgramFile As String = My.Application.Info.DirectoryPath & "\AlriVanUpdate\AlriVan.exe"
    ReadOnly NewProgramFiles As String = My.Application.Info.DirectoryPath & "\AlriVanUpdate\AlriVan.zip"
    ReadOnly UpdateFile As String = My.Application.Info.DirectoryPath & "\Update.txt"
    Dim EveryoneAccount As String
    Dim ProgramVersion As String
    Dim NewProgramVersion As String
    Dim Sid As New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)

    Dim CustomerName As String
    Dim EmailRecipient As String
    Dim UpdaterEnabled As String
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Protected Overrides Sub OnStart(ByVal args() As String)
        MyThread = New Thread(AddressOf KeepCounting)

        MyThread.Start()

    End Sub
    Protected Overrides Sub OnStop()

        MyThread.Abort()

    End Sub
    Protected Sub KeepCounting()

        Do While True
            Try
                Thread.Sleep(60000)
                If Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\AlriVan") Is Nothing Then
                    EmailRecipient = Registry.LocalMachine.OpenSubKey("SOFTWARE\AlriVan", False).GetValue("EmailRecipient")
                    CustomerName = Registry.LocalMachine.OpenSubKey("SOFTWARE\AlriVan", False).GetValue("CustomerName")
                    UpdaterEnabled = Registry.LocalMachine.OpenSubKey("SOFTWARE\AlriVan", False).GetValue("UpdaterEnabled")

                Else
                    EmailRecipient = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\AlriVan", False).GetValue("EmailRecipient")
                    CustomerName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\AlriVan", False).GetValue("CustomerName")
                    UpdaterEnabled = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\AlriVan", False).GetValue("UpdaterEnabled")

                End If
                If System.IO.Directory.Exists(LogFolder) = False Then
                    MkDir(LogFolder)
                End If

                If Not System.IO.File.Exists(Log) Then
                    File.Create(Log).Dispose()

                End If
                AddPermissions()
                If LogText = "" Then
                    LogText = My.Computer.FileSystem.ReadAllText(Log, System.Text.Encoding.ASCII)
                End If

                If System.IO.Directory.Exists(UpdateFolder) = False Then
                    MkDir(UpdateFolder)
                End If

                If UpdaterEnabled = "True" Then
                    Dim Folder As New DirectoryInfo(UpdateFolder)
                    Dim Files() As FileInfo = Folder.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                    If Files.Length > 0 Then
                        DeleteFilesInUpdateFolder()

                    End If
                    Dim Files2() As FileInfo = Folder.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                    If Files2.Length = 0 Then
                        DownloadNewProgramFiles()
                    End If
                    Dim Files4() As FileInfo = Folder.GetFiles("*.zip", SearchOption.TopDirectoryOnly)
                    If Files4.Length = 1 Then
                        UnzipNewProgramFiles()
                    End If

                    Dim Files3() As FileInfo = Folder.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                    If Files3.Length > 0 Then

                        CheckWhetherNewVersionIsAvailable()

                    End If

                    Dim Files5() As FileInfo = Folder.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                    If Files5.Length > 0 And ProgramVersion <> NewProgramVersion Then
                        UpdateProgramFiles()
                        If Not System.IO.File.Exists(UpdateFile) Then
                            File.Create(UpdateFile).Dispose()
                        End If
                    End If

                    Dim Files6() As FileInfo = Folder.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                    If Files6.Length > 0 Then

                        DeleteFilesInUpdateFolder()
                    End If

                    Dim Files7() As FileInfo = Folder.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                    If Files7.Length = 0 Then
                        GetVersionsOfAllFiles()
                    End If

                    Dim Files8() As FileInfo = Folder.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If Files8.Length = 0 And ProgramVersion <> NewProgramVersion Then
                        SendUpdateNotificationEmail()
                    End If
                End If

                CustomerName = ""
                EmailRecipient = ""
                ProgramVersion = ""
                NewProgramVersion = ""
                UpdaterEnabled = ""
                VersionsText = ""
                Thread.Sleep(10800000)
            Catch ex As Exception
                LogText = LogText & "Error " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
                File.WriteAllText(Log, LogText)
                If ex.ToString.Contains("Thread was being aborted") Then
                    LogText = LogText & "Backup services has been restarted = " & Date.Now & vbCrLf & vbCrLf
                    File.WriteAllText(Log, LogText)

                End If

            End Try

        Loop
    End Sub

    Private Sub UpdateProgramFiles()
        Try

            Dim svc = ServiceController.GetServices.Where(Function(svc1) svc1.ServiceName = "AlriVanService").ToArray(0)
            If svc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                svc.Stop()
                svc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
                Thread.Sleep(15000)

                CopyNewProgramFiles()
            ElseIf svc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                Thread.Sleep(15000)

                CopyNewProgramFiles()
            End If
            Thread.Sleep(15000)
            If svc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                svc.Start()
                svc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
            End If
            Thread.Sleep(5000)
            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at UpdateProgramFiles " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub
    Private Sub CopyNewProgramFiles()
        Try

            For Each FileName As String In Directory.GetFiles(UpdateFolder, "*.*", SearchOption.AllDirectories)
                Dim FileProperties As FileInfo = New FileInfo(FileName)
                Dim DestinationFile = Path.Combine(My.Application.Info.DirectoryPath, FileProperties.Name)
                File.Copy(FileName, DestinationFile, True)

            Next
            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at CopyNewProgramFiles " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try
    End Sub

    Private Sub DeleteFilesInUpdateFolder()
        Try

            Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(UpdateFolder)
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.*")
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                fi.Delete()
            Next
            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at DeleteFilesInUpdateFolder " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try
    End Sub
    Private Sub UnzipNewProgramFiles()
        Try

            Using zip As ZipFile = ZipFile.Read(NewProgramFiles)
                Dim f As ZipEntry
                For Each f In zip
                    f.Extract(UpdateFolder, ExtractExistingFileAction.OverwriteSilently)
                Next f
            End Using
            Thread.Sleep(5000)
            Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(UpdateFolder)
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.zip")
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                fi.Delete()
            Next
            Thread.Sleep(5000)
            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at UnzipNewProgramFiles " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try
    End Sub
    Private Sub DownloadNewProgramFiles()
        Try
            Using sftp As SftpClient = New SftpClient("updates.example", 22, "SFTP_USER", "SFTP_PASSWORD")
                sftp.ConnectionInfo.Timeout = TimeSpan.FromSeconds(30)

                sftp.Connect()

                Try
                    Using fs = File.Create(NewProgramFiles)
                        sftp.DownloadFile("/UpdatesDoNotDelete/AlriVan/AlriVan.zip", fs)
                    End Using
                Catch
                    File.Delete(NewProgramFiles)
                    Throw
                End Try

                sftp.Disconnect()
            End Using
            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at DownloadNewProgramFiles " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)
        End Try

    End Sub

    Private Sub CheckWhetherNewVersionIsAvailable()
        Try
            If File.Exists(ProgramFile) Then
                Dim CurrentVersion = FileVersionInfo.GetVersionInfo(ProgramFile)
                ProgramVersion = CurrentVersion.FileVersion.Split(" ")(0)
            End If
            If File.Exists(NewProgramFile) Then
                Dim NewVersion = FileVersionInfo.GetVersionInfo(NewProgramFile)
                NewProgramVersion = NewVersion.FileVersion.Split(" ")(0)
            End If
            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at CheckWhetherNewVersionIsAvailable " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try
    End Sub
    Private Sub SendUpdateNotificationEmail()
        Try

            Dim builder = New MailBuilder

            builder.From.Add(New Headers.MailBox("backup-notify@mail.example", "Backup Notifications"))
            builder.[To].Add(New Headers.MailBox("info@updates.example"))
            builder.[Subject] = "AlriVanService has been updated - " & CustomerName.ToString

            builder.Html = "<html>
<body>
<h3>The AlriVanService has been updated to version " & NewProgramVersion & " at the end user " & CustomerName.ToString & ".</h3>
<br>
<table width=100% border=1 cellspacing=0 cellpadding=0>
<tr>
<th style=text-align:left>File:</th>
<th style=text-align:left>Version:</th>
</tr>" & VersionsText & "</table>
</body>
</html>"

            Dim email = builder.Create

            Using smtp = New Limilabs.Client.SMTP.Smtp
                smtp.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls12
                smtp.Connect("mail.agenturserver.de")

                smtp.StartTLS()

                smtp.UseBestLogin("backup-notify@mail.example", "SMTP_PASSWORD")

                smtp.SendMessage(email)

                smtp.Close()
            End Using

            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at SendNotificationEmail " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try
    End Sub
    Private Sub AddPermissions()

        Try

            EveryoneAccount = Sid.Translate(GetType(NTAccount)).ToString()
            Dim DirInfo As DirectoryInfo = New DirectoryInfo(My.Application.Info.DirectoryPath)
            Dim DirSec As DirectorySecurity = New DirectorySecurity()

            DirSec.AddAccessRule(New FileSystemAccessRule(EveryoneAccount, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))

            DirInfo.SetAccessControl(DirSec)

            Dispose()
        Catch ex As Exception
            LogText = LogText & "Error at AddPermissions " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)
        End Try
    End Sub
    Dim FileNameVersions As String
    Dim FileNameVersionsBlank As String
    Dim VersionsText As String
    Dim VersionsOfTheFile As String

    Private Sub GetVersionsOfAllFiles()

        Try

            Dim di As New DirectoryInfo(My.Application.Info.DirectoryPath)

            For Each fi As FileInfo In di.GetFiles("*.exe")
                FileNameVersions = fi.FullName
                FileNameVersionsBlank = fi.Name

                Dim versionInfo = FileVersionInfo.GetVersionInfo(FileNameVersions)
                VersionsOfTheFile = versionInfo.FileVersion.Split(" ")(0)
                VersionsText = VersionsText & "<tr><td>" & FileNameVersionsBlank & "</td><td style=" & Chr(34) & "text-align: center;" & Chr(34) & ">" & VersionsOfTheFile & "</td></tr>"

            Next
            For Each fi As FileInfo In di.GetFiles("*.dll")
                FileNameVersions = fi.FullName
                FileNameVersionsBlank = fi.Name
                Dim versionInfo = FileVersionInfo.GetVersionInfo(FileNameVersions)
                VersionsOfTheFile = versionInfo.FileVersion.Split(" ")(0)
                VersionsText = VersionsText & "<tr><td>" & FileNameVersionsBlank & "</td><td style=" & Chr(34) & "text-align: center;" & Chr(34) & ">" & VersionsOfTheFile & "</td></tr>"

            Next

            Dispose()

        Catch ex As Exception
            LogText = LogText & "Error at GetVersionsOfAllFiles " & ex.ToString & " = " & Date.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New AlriVanServiceUpdater}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It may be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ' 
        ' AlriVanServiceUpdater
        ' 
        ServiceName = "AlriVanServiceUpdater"
    End Sub
End Class
