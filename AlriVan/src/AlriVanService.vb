Imports System.IO
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports Ionic.Zip
Imports Limilabs.Client
Imports Limilabs.Client.IMAP
Imports Limilabs.Mail
Imports Limilabs.Client.SMTP
Imports Limilabs.Mail.Headers
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.Security.Authentication

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class AlriVanService
    Inherits System.ServiceProcess.ServiceBase

    Private Database As String

    Private Server As String

    Private User As String

    Private Password As String

    Private WinAuth As String

    Private CustomerName As String

    Private EmailRecipient As String

    Private MyThread As System.Threading.Thread

    Private ReadOnly LogFolder As String = My.Application.Info.DirectoryPath & "\Logs"

    Private ReadOnly Log As String = My.Application.Info.DirectoryPath & "\Logs\AlriVanLog.log"

    Private ReadOnly BackupFolder As String = My.Application.Info.DirectoryPath & "\Backups"

    Private ReadOnly UpdateFile As String = My.Application.Info.DirectoryPath & "\Update.txt"

    Private ReadOnly ProgramFile As String = My.Application.Info.DirectoryPath & "\QuavaTro.exe"

    Private ReadOnly UpdateFolder As String = My.Application.Info.DirectoryPath & "\QuavaTroUpdate"

    Private ReadOnly NewProgramFile As String = My.Application.Info.DirectoryPath & "\QuavaTroUpdate\QuavaTro.exe"

    Private ReadOnly NewProgramFiles As String = My.Application.Info.DirectoryPath & "\QuavaTroUpdate\QuavaTro.zip"

    Private ExecutionTime As String

    Private ReadOnly RefreshDate As String = "15"

    Private LogText As String

    Private FileName As String

    Private EveryoneAccount As String

    Private PW As String

    Private DetermineLastZipFilesLocal As Integer

    Private DetermineLastBakFilesLocal As Integer

    Private IntDays As Integer = 3

    Private Errors As Integer

    Private SiteRespond As Boolean

    Dim Sid As New System.Security.Principal.SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)

    Private FinalStatus As Integer

    Private BackupCreated As Integer

    Private BackupZipped As Integer

    Private BackupUploaded As Integer

    Private BackupFilesDeleted As Integer

    Private ZipFilesDeleted As Integer

    Private DatabaseCleanedUp As Integer

    Private BackupZipFilesStructure As Integer

    Private BackupBakFilesStructure As Integer

    Private FileOnSFTPExists As Boolean

    Private NotificationText As String

    Private UpdaterEnabled As String

    Private ProgramVersion As String

    Private NewProgramVersion As String

    Private ZipFilesCount As Integer

    Private ZipFilesCountDelete As Integer

    Private FileNameVersions As String

    Private FileNameVersionsBlank As String

    Private VersionsText As String

    Private VersionsOfTheFile As String

    Private ReadOnly cmd As New System.Data.SqlClient.SqlCommand

    Private ReadOnly dr As SqlDataReader

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        MyThread = New System.Threading.Thread(AddressOf KeepCounting)
        MyThread.Start()

    End Sub

    Protected Overrides Sub OnStop()

        MyThread.Abort()

    End Sub

    Protected Sub KeepCounting()

        Do While True

            Try

                If Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Autocrib\Paths") Is Nothing Then

                    Database = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autocrib\Paths", False).GetValue("DATABASENAME")
                    Server = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autocrib\Paths", False).GetValue("SERVER")
                    User = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autocrib\Paths", False).GetValue("LOGIN")
                    Password = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autocrib\Paths", False).GetValue("PASSWORD")
                    WinAuth = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autocrib\Paths", False).GetValue("WINAUTH")

                Else

                    Database = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Autocrib\Paths", False).GetValue("DATABASENAME")
                    Server = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Autocrib\Paths", False).GetValue("SERVER")
                    User = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Autocrib\Paths", False).GetValue("LOGIN")
                    Password = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Autocrib\Paths", False).GetValue("PASSWORD")
                    WinAuth = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Autocrib\Paths", False).GetValue("WINAUTH")

                End If

                If Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\AlriVan") Is Nothing Then

                    EmailRecipient = Registry.LocalMachine.OpenSubKey("SOFTWARE\AlriVan", False).GetValue("EmailRecipient")
                    CustomerName = Registry.LocalMachine.OpenSubKey("SOFTWARE\AlriVan", False).GetValue("CustomerName")
                    ExecutionTime = Registry.LocalMachine.OpenSubKey("SOFTWARE\AlriVan", False).GetValue("ExecutionTime")
                    UpdaterEnabled = Registry.LocalMachine.OpenSubKey("SOFTWARE\AlriVan", False).GetValue("UpdaterEnabled")

                Else

                    EmailRecipient = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\AlriVan", False).GetValue("EmailRecipient")
                    CustomerName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\AlriVan", False).GetValue("CustomerName")
                    ExecutionTime = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\AlriVan", False).GetValue("ExecutionTime")
                    UpdaterEnabled = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\AlriVan", False).GetValue("UpdaterEnabled")

                End If

                If Not System.IO.Directory.Exists(LogFolder) Then
                    MkDir(LogFolder)
                End If

                If Not System.IO.File.Exists(Log) Then
                    System.IO.File.Create(Log).Dispose()
                End If

                AddPermissions()

                GetPassword()

                Errors = 0

                FileName = ""

                If LogText = "" Then
                    LogText = My.Computer.FileSystem.ReadAllText(Log, System.Text.Encoding.ASCII)
                End If

                If Not Directory.Exists(BackupFolder) Then
                    MkDir(BackupFolder)
                End If

                If Not Directory.Exists(UpdateFolder) Then
                    MkDir(UpdateFolder)
                End If

                If File.Exists(UpdateFile) Then

                    Thread.Sleep(30000)

                    Dim di As DirectoryInfo = New DirectoryInfo(UpdateFolder)
                    Dim files() As FileInfo = di.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If files.Length > 0 Then
                        DeleteFilesInUpdateFolder()
                    End If

                    Dim files1() As FileInfo = di.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If files1.Length = 0 Then
                        DownloadNewProgramFiles()
                    End If

                    Dim files2() As FileInfo = di.GetFiles("*.zip", SearchOption.TopDirectoryOnly)

                    If files2.Length = 1 Then
                        UnzipNewProgramFiles()
                    End If

                    Dim files3() As FileInfo = di.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If files3.Length > 0 Then
                        CheckWhetherNewVersionIsAvailable()
                    End If

                    Dim files4() As FileInfo = di.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If files4.Length > 0 And ProgramVersion <> NewProgramVersion Then
                        UpdateProgramFiles()
                    End If

                    Dim files5() As FileInfo = di.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If files5.Length > 0 Then
                        DeleteFilesInUpdateFolder()
                    End If

                    Dim files6() As FileInfo = di.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If files6.Length = 0 Then
                        GetVersionsOfAllFiles()
                    End If

                    Dim files7() As FileInfo = di.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    If files7.Length = 0 And ProgramVersion <> NewProgramVersion Then
                        SendUpdateNotificationEmail()
                    End If

                    ProgramVersion = ""
                    NewProgramVersion = ""

                    VersionsText = ""

                    Thread.Sleep(5000)

                    File.Delete(UpdateFile)

                    Thread.Sleep(5000)

                Else

                    Dim di As DirectoryInfo = New DirectoryInfo(BackupFolder)

                    If DateTime.Now.ToString("HH:mm") = ExecutionTime Then

                        BackupDB()

                        Dim files() As FileInfo = di.GetFiles("*.bak", SearchOption.TopDirectoryOnly)

                        If files.Length > 0 Then
                            BackupCreated = 1
                            ZipBakFile()

                            Dim files1() As FileInfo = di.GetFiles("*.zip", SearchOption.TopDirectoryOnly)

                            If files1.Length > 0 Then
                                BackupZipped = 1
                                SendZipToFTP()

                                If FileOnSFTPExists = True Then
                                    BackupUploaded = 1
                                Else
                                    BackupUploaded = 0
                                    Errors = Errors + 1
                                    FinalStatus = FinalStatus + 1
                                End If

                            Else
                                Errors = Errors + 1
                                BackupZipped = 0
                                FinalStatus = FinalStatus + 1
                            End If

                        Else
                            Errors = Errors + 1
                            BackupCreated = 0
                            FinalStatus = FinalStatus + 1
                        End If

                        DeleteBakFiles()

                        Dim files2() As FileInfo = di.GetFiles("*.bak", SearchOption.TopDirectoryOnly)

                        If files2.Length = 0 Then
                            BackupFilesDeleted = 1
                        Else
                            Errors = Errors + 1
                            BackupFilesDeleted = 0
                            FinalStatus = FinalStatus + 1
                        End If

                        DeleteOldZipFiles()

                        If ZipFilesCount = 0 Then
                            ZipFilesDeleted = 1
                        Else
                            If ZipFilesCountDelete > 0 Then
                                ZipFilesDeleted = 1
                            Else
                                Errors = Errors + 1
                                ZipFilesDeleted = 0
                                FinalStatus = FinalStatus + 1
                            End If
                        End If

                        Thread.Sleep(60000)

                        CheckBackupZipFilesStructure()

                        CheckBackupBakFilesStructure()

                        If DetermineLastZipFilesLocal = 1 And DetermineLastBakFilesLocal = 0 Then
                            BackupBakFilesStructure = 1
                            BackupZipFilesStructure = 1
                        Else
                            If DetermineLastBakFilesLocal > 0 Then
                                Errors = Errors + 1
                                BackupBakFilesStructure = 0
                                BackupZipFilesStructure = 1
                                FinalStatus = FinalStatus + 1
                            End If
                            If DetermineLastZipFilesLocal <> 1 Then
                                Errors = Errors + 1
                                BackupBakFilesStructure = 1
                                BackupZipFilesStructure = 0
                                FinalStatus = FinalStatus + 1
                            End If
                        End If

                        If DateTime.Now.ToString("dd") = RefreshDate Then

                            DatabaseCleanedUp = 1
                            ShrinkDB()

                        End If

                        SendNotificationEmail()

                        Database = ""
                        Server = ""
                        User = ""
                        Password = ""
                        PW = ""
                        CustomerName = ""
                        EmailRecipient = ""
                        UpdaterEnabled = ""
                        NotificationText = ""
                        FinalStatus = 0
                        BackupCreated = 0
                        BackupZipped = 0
                        BackupUploaded = 0
                        BackupFilesDeleted = 0
                        ZipFilesDeleted = 0
                        DatabaseCleanedUp = 0
                        BackupZipFilesStructure = 0
                        BackupBakFilesStructure = 0
                        DetermineLastBakFilesLocal = 0
                        DetermineLastZipFilesLocal = 0
                        ZipFilesCountDelete = 0
                        ZipFilesCount = 0
                        WinAuth = ""
                        FileOnSFTPExists = False

                    Else

                        Database = ""
                        Server = ""
                        User = ""
                        Password = ""
                        PW = ""
                        CustomerName = ""
                        EmailRecipient = ""
                        UpdaterEnabled = ""
                        NotificationText = ""
                        FinalStatus = 0
                        BackupCreated = 0
                        BackupZipped = 0
                        BackupUploaded = 0
                        BackupFilesDeleted = 0
                        ZipFilesDeleted = 0
                        DatabaseCleanedUp = 0
                        BackupZipFilesStructure = 0
                        BackupBakFilesStructure = 0
                        DetermineLastBakFilesLocal = 0
                        DetermineLastZipFilesLocal = 0
                        ZipFilesCountDelete = 0
                        ZipFilesCount = 0
                        WinAuth = ""
                        FileOnSFTPExists = False

                    End If

                End If

                Thread.Sleep(60000 - Int(DateTime.Now.TimeOfDay.TotalMilliseconds Mod 60000))

            Catch ep As Exception

                LogText = LogText & "Error " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
                File.WriteAllText(Log, LogText)

                If ep.ToString.Contains("Thread was being aborted") Then

                    LogText = LogText & "Backup services has been restarted = " & System.DateTime.Now & vbCrLf & vbCrLf
                    File.WriteAllText(Log, LogText)

                End If

            End Try

        Loop

    End Sub

    Private Sub SendZipToFTP()

        Try

            Dim x As Integer = My.Computer.FileSystem.GetFiles(BackupFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.zip").Count - 1

            Dim files = New System.IO.DirectoryInfo(BackupFolder).GetFiles("*.zip", System.IO.SearchOption.TopDirectoryOnly) _
                .OrderBy(Function(fi) fi.LastWriteTime)

            Dim FullPathName As String = files.ElementAtOrDefault(x).FullName

            FileName = files.ElementAtOrDefault(x).Name

            Using sftp As New SftpClient("sftp.storage-host.example", 22, "<SFTP_USER>", "<SFTP_PASSWORD>")

                sftp.ConnectionInfo.Timeout = TimeSpan.FromSeconds(30)
                sftp.Connect()

                Try

                    sftp.CreateDirectory("/" & CustomerName.ToString)

                Catch

                End Try

                Try

                    Using fileStream As Stream = System.IO.File.OpenRead(FullPathName)
                        sftp.UploadFile(fileStream, "/" & CustomerName.ToString & "/" & FileName)
                    End Using

                Catch ex As Exception

                    BackupUploaded = 0
                    Errors = Errors + 1

                End Try

                Thread.Sleep(5000)

                FileOnSFTPExists = sftp.Exists("/" & CustomerName.ToString & "/" & FileName)

                sftp.Disconnect()
            End Using

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at SendZipToFTP " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub CheckBackupZipFilesStructure()

        Try

            DetermineLastZipFilesLocal = 0

            Dim di As DirectoryInfo = New DirectoryInfo(BackupFolder)
            Dim Files() As FileInfo = di.GetFiles("*.zip")
            Dim ListT As List(Of FileInfo)

            ListT = Files.Where(Function(item) item.LastWriteTime.Date = Date.Today).ToList()

            For Each File As FileInfo In ListT
                DetermineLastZipFilesLocal = DetermineLastZipFilesLocal + 1
            Next

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at CheckBackupZipFilesStructure " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub CheckBackupBakFilesStructure()

        Try

            DetermineLastBakFilesLocal = 0

            Dim di As DirectoryInfo = New DirectoryInfo(BackupFolder)
            Dim Files() As FileInfo = di.GetFiles("*.bak")
            Dim ListT As List(Of FileInfo)

            ListT = Files.Where(Function(item) item.LastWriteTime.Date = Date.Today).ToList()

            For Each File As FileInfo In ListT
                DetermineLastBakFilesLocal = DetermineLastBakFilesLocal + 1
            Next

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at CheckBackupBakFilesStructure " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub SendNotificationEmail()

        Try

            If BackupCreated = 1 Then
                NotificationText = NotificationText & "<tr><td>Backup has been created</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf BackupCreated = 0 Then
                NotificationText = NotificationText & "<tr><td>Backup has been created</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If BackupZipped = 1 Then
                NotificationText = NotificationText & "<tr><td>Backup has been zipped</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf BackupZipped = 0 Then
                NotificationText = NotificationText & "<tr><td>Backup has been zipped</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If BackupUploaded = 1 Then
                NotificationText = NotificationText & "<tr><td>Backup has been uploaded to the SFTP server</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf BackupUploaded = 0 Then
                NotificationText = NotificationText & "<tr><td>Backup has been uploaded to the SFTP server</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If BackupFilesDeleted = 1 Then
                NotificationText = NotificationText & "<tr><td>All local unzipped backup files (.bak) have been deleted</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf BackupFilesDeleted = 0 Then
                NotificationText = NotificationText & "<tr><td>All local unzipped backup files (.bak) have been deleted</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If ZipFilesDeleted = 1 Then
                NotificationText = NotificationText & "<tr><td>All local zipped backup files (.zip) older than 3 days have been deleted</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf ZipFilesDeleted = 0 Then
                NotificationText = NotificationText & "<tr><td>All local zipped backup files (.zip) older than 3 days have been deleted</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If DatabaseCleanedUp = 1 Then
                NotificationText = NotificationText & "<tr><td>Database has been cleaned up (only on the 15th of a month)</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf DatabaseCleanedUp = 0 Then
                NotificationText = NotificationText & "<tr><td>Database has been cleaned up (only on the 15th of a month)</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If BackupBakFilesStructure = 1 Then
                NotificationText = NotificationText & "<tr><td>The file structure is correct (.bak files [" & DetermineLastBakFilesLocal.ToString & "])</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf BackupBakFilesStructure = 0 Then
                NotificationText = NotificationText & "<tr><td>The file structure is correct (.bak files [" & DetermineLastBakFilesLocal.ToString & "])</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If BackupZipFilesStructure = 1 Then
                NotificationText = NotificationText & "<tr><td>The file structure is correct (.zip files [" & DetermineLastZipFilesLocal.ToString & "])</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf BackupZipFilesStructure = 0 Then
                NotificationText = NotificationText & "<tr><td>The file structure is correct (.zip files [" & DetermineLastZipFilesLocal.ToString & "])</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            If FinalStatus = 0 Then
                NotificationText = NotificationText & "<tr><td>Process done without issues</td><td style=""text-align: center; color:#008000;"">✔</td></tr>"
            ElseIf FinalStatus > 0 Then
                NotificationText = NotificationText & "<tr><td>Process done without issues</td><td style=""text-align: center; color:#FF0000;"">✘</td></tr>"
            End If

            Dim builder As New Limilabs.Mail.MailBuilder()

            builder.From.Add(New MailBox("notifications@mailer-host.example", "BELMEVEX AutoCrib Backups"))

            If Errors = 0 Then

                builder.[To].Add(New Limilabs.Mail.Headers.MailBox("info@service-desk.example"))
                builder.Subject = "Backup creation notification - " & CustomerName.ToString
                builder.Html = "<html>" & vbCrLf &
         "<body>" & vbCrLf &
         "<h3>The backup has been created successfully on " & System.DateTime.Now.ToString("dd/MM/yyyy") & " at the end user " & CustomerName.ToString & ".</h3>" & vbCrLf &
         "<br>" & vbCrLf &
         "<table width=100% border=1 cellspacing=0 cellpadding=0>" & vbCrLf &
         "<tr>" & vbCrLf &
         "<th style=text-align:left>Action:</th>" & vbCrLf &
         "<th style=text-align:left>Status:</th>" & vbCrLf &
         "</tr>" &
         NotificationText &
         "</table>" & vbCrLf &
         "<br><br>" & vbCrLf &
         "<p>The file name of the backup on the SFTP-Sever is " & FileName & vbCrLf &
         "</p>" & vbCrLf &
         "</body>" & vbCrLf &
         "</html>"

            Else

                builder.[To].Add(New Limilabs.Mail.Headers.MailBox(EmailRecipient))
                builder.[Cc].Add(New Limilabs.Mail.Headers.MailBox("info@service-desk.example"))
                builder.Subject = "Backup problems notification - " & CustomerName.ToString

                builder.Html = "<html>" & vbCrLf &
         "<body>" & vbCrLf &
         "<h3>The backup task has had problems on " & System.DateTime.Now.ToString("dd/MM/yyyy") & " at the end user " & CustomerName.ToString & ".</h3>" & vbCrLf &
         "<br>" & vbCrLf &
         "<table width=100% border=1 cellspacing=0 cellpadding=0>" & vbCrLf &
         "<tr>" & vbCrLf &
         "<th style=text-align:left>Action:</th>" & vbCrLf &
         "<th style=text-align:left>Status:</th>" & vbCrLf &
         "</tr>" &
         NotificationText &
         "</table>" & vbCrLf &
         "<br><br>" & vbCrLf &
         "We suggest the following steps to possible fix the issues:" & vbCrLf &
         "<br>" & vbCrLf &
         "1. Please check whether the computer runs a supported OS (Win 7, 10 or 11)." & vbCrLf &
         "<br>" & vbCrLf &
         "2. Stop the Windows Services manually (AlriVanService & QuavaTro)." & vbCrLf &
         "<br>" & vbCrLf &
         "3. Check the log file at (C:\Program Files (x86)\AlriVan\AlriVanService\Logs\AlriVanLog.log)." & vbCrLf &
         "<br>" & vbCrLf &
         "4. Delete manually all <b>.bak</b> files if there are some at (C:\Program Files (x86)\AlriVan\AlriVanService\Backups\)." & vbCrLf &
         "<br>" & vbCrLf &
         "5. Delete manually all <b>.zip</b> files from <b>today</b> if there are some at (C:\Program Files (x86)\AlriVan\AlriVanService\Backups\)." & vbCrLf &
         "<br>" & vbCrLf &
         "6. Please check whether you can ping the SFTP server (CMD command: ping sftp.storage-host.example)." & vbCrLf &
         "<br>" & vbCrLf &
         "7. Please check whether you can connect the SFTP server (CMD command: telnet sftp.storage-host.example 22)" & vbCrLf &
         "<br>" & vbCrLf &
         "8. Please check whether the build in user <b>everyone</b> has full control to the program root (C:\Program Files (x86)\AlriVan)." & vbCrLf &
         "<br>" & vbCrLf &
         "9. Restart the computer and see what will be happening next day." & vbCrLf &
         "<br><br>" & vbCrLf &
         "When the issues still occur on the next day, please contact the app manufacture support." & vbCrLf &
         "</p>" & vbCrLf &
         "</body>" & vbCrLf &
         "</html>"

            End If

            Dim email = builder.Create()

            Using smtpClient = New Smtp()

                smtpClient.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls12
                smtpClient.Connect("mail.agenturserver.de")
                smtpClient.StartTLS()
                smtpClient.UseBestLogin("notifications@mailer-host.example", "<SMTP_PASSWORD>")
                smtpClient.SendMessage(email)
                smtpClient.Close()

            End Using

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at SendNotificationEmail " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub GetPassword()

        Try

            PW = ""

            Dim originalString As String
            originalString = Password.ToString

            For Each ch As Char In originalString

                Select Case ch
                    Case Chr(179)
                        PW = PW & "A"
                    Case Chr(180)
                        PW = PW & "B"
                    Case Chr(181)
                        PW = PW & "C"
                    Case Chr(182)
                        PW = PW & "D"
                    Case Chr(183)
                        PW = PW & "E"
                    Case Chr(184)
                        PW = PW & "F"
                    Case Chr(185)
                        PW = PW & "G"
                    Case Chr(186)
                        PW = PW & "H"
                    Case Chr(187)
                        PW = PW & "I"
                    Case Chr(188)
                        PW = PW & "J"
                    Case Chr(189)
                        PW = PW & "K"
                    Case Chr(190)
                        PW = PW & "L"
                    Case Chr(191)
                        PW = PW & "M"
                    Case Chr(192)
                        PW = PW & "N"
                    Case Chr(193)
                        PW = PW & "O"
                    Case Chr(194)
                        PW = PW & "P"
                    Case Chr(195)
                        PW = PW & "Q"
                    Case Chr(196)
                        PW = PW & "R"
                    Case Chr(197)
                        PW = PW & "S"
                    Case Chr(198)
                        PW = PW & "T"
                    Case Chr(199)
                        PW = PW & "U"
                    Case Chr(200)
                        PW = PW & "V"
                    Case Chr(201)
                        PW = PW & "W"
                    Case Chr(202)
                        PW = PW & "X"
                    Case Chr(203)
                        PW = PW & "Y"
                    Case Chr(204)
                        PW = PW & "Z"
                    Case Chr(211)
                        PW = PW & "a"
                    Case Chr(212)
                        PW = PW & "b"
                    Case Chr(213)
                        PW = PW & "c"
                    Case Chr(214)
                        PW = PW & "d"
                    Case Chr(215)
                        PW = PW & "e"
                    Case Chr(216)
                        PW = PW & "f"
                    Case Chr(217)
                        PW = PW & "g"
                    Case Chr(218)
                        PW = PW & "h"
                    Case Chr(219)
                        PW = PW & "i"
                    Case Chr(220)
                        PW = PW & "j"
                    Case Chr(221)
                        PW = PW & "k"
                    Case Chr(222)
                        PW = PW & "l"
                    Case Chr(223)
                        PW = PW & "m"
                    Case Chr(224)
                        PW = PW & "n"
                    Case Chr(225)
                        PW = PW & "o"
                    Case Chr(226)
                        PW = PW & "p"
                    Case Chr(227)
                        PW = PW & "q"
                    Case Chr(228)
                        PW = PW & "r"
                    Case Chr(229)
                        PW = PW & "s"
                    Case Chr(230)
                        PW = PW & "t"
                    Case Chr(231)
                        PW = PW & "u"
                    Case Chr(232)
                        PW = PW & "v"
                    Case Chr(233)
                        PW = PW & "w"
                    Case Chr(234)
                        PW = PW & "x"
                    Case Chr(235)
                        PW = PW & "y"
                    Case Chr(236)
                        PW = PW & "z"
                    Case Chr(162)
                        PW = PW & "0"
                    Case Chr(163)
                        PW = PW & "1"
                    Case Chr(164)
                        PW = PW & "2"
                    Case Chr(165)
                        PW = PW & "3"
                    Case Chr(166)
                        PW = PW & "4"
                    Case Chr(167)
                        PW = PW & "5"
                    Case Chr(168)
                        PW = PW & "6"
                    Case Chr(169)
                        PW = PW & "7"
                    Case Chr(170)
                        PW = PW & "8"
                    Case Chr(171)
                        PW = PW & "9"
                    Case Chr(208)
                        PW = PW & "^"
                    Case Chr(148)
                        PW = PW & """"
                    Case Chr(25)
                        PW = PW & Chr(167)
                    Case Chr(150)
                        PW = PW & "$"
                    Case Chr(151)
                        PW = PW & "%"
                    Case Chr(152)
                        PW = PW & "&"
                    Case Chr(161)
                        PW = PW & "/"
                    Case Chr(154)
                        PW = PW & "("
                    Case Chr(155)
                        PW = PW & ")"
                    Case Chr(175)
                        PW = PW & "="
                    Case Chr(177)
                        PW = PW & "?"
                    Case Chr(147)
                        PW = PW & "!"
                    Case Chr(210)
                        PW = PW & "`"
                    Case Chr(158)
                        PW = PW & ","
                    Case Chr(160)
                        PW = PW & "."
                    Case Chr(172)
                        PW = PW & ":"
                    Case Chr(209)
                        PW = PW & "_"
                    Case Chr(159)
                        PW = PW & "-"
                    Case Chr(153)
                        PW = PW & "("
                    Case Chr(149)
                        PW = PW & "#"
                    Case " "
                        PW = PW & "+"
                    Case Chr(156)
                        PW = PW & "*"
                    Case Chr(240)
                        PW = PW & "~"
                    Case "$"
                        PW = PW & Chr(178)
                    Case "%"
                        PW = PW & Chr(179)
                    Case Chr(237)
                        PW = PW & "{"
                    Case Chr(239)
                        PW = PW & "}"
                    Case Chr(205)
                        PW = PW & "["
                    Case Chr(207)
                        PW = PW & "]"
                    Case Chr(206)
                        PW = PW & "\"
                    Case "&"
                        PW = PW & Chr(180)
                    Case Chr(238)
                        PW = PW & "|"
                    Case Chr(174)
                        PW = PW & "<"
                    Case Chr(176)
                        PW = PW & ">"
                    Case """"c
                        PW = PW & Chr(176)
                End Select

            Next

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at GetPassword " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub BackupDB()

        Try

            If WinAuth = "0" Then

                Using Con1 = New System.Data.SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=""" & Database & """;Persist Security Info=True;User ID=" & User & ";Password=" & PW & "")
                    Con1.Open()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@DatabaseName", Database.ToString)
                    cmd.Parameters.AddWithValue("@BackupFile", BackupFolder & "\" & Database.ToString & "_" & System.DateTime.Now.ToString("dd.MM.yyyy_HH-mm") & ".bak")
                    cmd.CommandText = "BACKUP DATABASE @DatabaseName To  DISK = @BackupFile WITH NOFORMAT, INIT, NAME = N'Backup AutoCrib DB', SKIP, NOREWIND, NOUNLOAD"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.Dispose()

                    Con1.Close()
                End Using

            ElseIf WinAuth = "1" Then

                Using Con1 = New System.Data.SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=""" & Database & """;Persist Security Info=True;Integrated Security=SSPI")
                    Con1.Open()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@DatabaseName", Database.ToString)
                    cmd.Parameters.AddWithValue("@BackupFile", BackupFolder & "\" & Database.ToString & "_" & System.DateTime.Now.ToString("dd.MM.yyyy_HH-mm") & ".bak")
                    cmd.CommandText = "BACKUP DATABASE @DatabaseName To  DISK = @BackupFile WITH NOFORMAT, INIT, NAME = N'Backup AutoCrib DB', SKIP, NOREWIND, NOUNLOAD"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.Dispose()

                    Con1.Close()
                End Using

            End If

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at BackupDB " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub ZipBakFile()

        Try

            Using zip As ZipFile = New ZipFile

                Dim x As Integer = My.Computer.FileSystem.GetFiles(BackupFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.bak").Count - 1

                Dim files = New System.IO.DirectoryInfo(BackupFolder).GetFiles("*.bak", System.IO.SearchOption.TopDirectoryOnly) _
                .OrderBy(Function(fi) fi.LastWriteTime)

                Dim FullPathName As String = files.ElementAtOrDefault(x).FullName

                zip.UseZip64WhenSaving = Zip64Option.AsNecessary

                zip.AddFile(FullPathName, "")
                zip.Save(BackupFolder & "\" & Database & "_" & System.DateTime.Now.ToString("dd.MM.yyyy_HH-mm") & ".zip")
                zip.Dispose()

            End Using

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at ZipBakFile " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub DeleteOldZipFiles()

        Dim di As DirectoryInfo
        Dim fi As FileInfo

        Try

            di = New DirectoryInfo(BackupFolder)

            For Each fi In di.GetFiles("*.zip")

                If (Now - fi.LastWriteTime).Days >= IntDays Then
                    ZipFilesCount = ZipFilesCount + 1
                End If

            Next

            If ZipFilesCount > 0 Then

                di = New DirectoryInfo(BackupFolder)

                For Each fi In di.GetFiles("*.zip")

                    If (Now - fi.LastWriteTime).Days >= IntDays Then
                        fi.Delete()
                        ZipFilesCountDelete = ZipFilesCountDelete + 1
                    End If

                Next

            End If

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at DeleteOldZipFiles " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub DeleteBakFiles()

        Try

            Dim files As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(BackupFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.bak")
            Dim index, size As Integer
            size = files.Count - 1

            For index = 0 To size
                My.Computer.FileSystem.DeleteFile(files(index))
            Next

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at DeleteBakFiles " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub ShrinkDB()

        Try

            If WinAuth = "0" Then

                Using Con1 = New System.Data.SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=""" & Database & """;Persist Security Info=True;User ID=" & User & ";Password=" & PW & "")
                    Con1.Open()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.CommandText = "TRUNCATE TABLE LocalSyncOutBox"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.CommandText = "TRUNCATE TABLE ComPort"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.CommandText = "DBCC SHRINKDATABASE(N'" & Database.Replace("'", "''") & "')"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.Dispose()

                    Con1.Close()
                End Using

            ElseIf WinAuth = "1" Then

                Using Con1 = New System.Data.SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=""" & Database & """;Persist Security Info=True;Integrated Security=SSPI")
                    Con1.Open()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.CommandText = "TRUNCATE TABLE LocalSyncOutBox"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.CommandText = "TRUNCATE TABLE ComPort"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.CommandType = Data.CommandType.Text
                    cmd.CommandText = "DBCC SHRINKDATABASE(N'" & Database.Replace("'", "''") & "')"

                    cmd.Connection = Con1
                    cmd.CommandTimeout = 240
                    cmd.ExecuteNonQuery()

                    cmd.Dispose()

                    Con1.Close()
                End Using

            End If

            Me.Dispose()

        Catch ep As Exception

            DatabaseCleanedUp = 0

            LogText = LogText & "Error at ShrinkDB " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub AddPermissions()

        Try

            EveryoneAccount = Sid.Translate(GetType(NTAccount)).ToString

            Dim dInfo As New DirectoryInfo(My.Application.Info.DirectoryPath)
            Dim dSecurity As New DirectorySecurity()

            dSecurity.AddAccessRule(New FileSystemAccessRule(EveryoneAccount, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit _
                                        , PropagationFlags.None, AccessControlType.Allow))

            dInfo.SetAccessControl(dSecurity)

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at AddPermissions " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub UpdateProgramFiles()

        Try

            Dim services1() As ServiceController
            services1 = ServiceController.GetServices

            Dim Service As System.ServiceProcess.ServiceController = (From svc In services1 Where (svc.ServiceName = "AlriVanServiceUpdater")).ToArray()(0)

            If Service.Status = ServiceControllerStatus.Running Then

                Service.Stop()
                Service.WaitForStatus(ServiceControllerStatus.Stopped)
                Thread.Sleep(15000)
                CopyNewProgramFiles()

            ElseIf Service.Status = ServiceControllerStatus.Stopped Then

                Thread.Sleep(15000)
                CopyNewProgramFiles()

            End If

            Thread.Sleep(15000)

            If Service.Status = ServiceControllerStatus.Stopped Then
                Service.Start()
                Service.WaitForStatus(ServiceControllerStatus.Running)
            End If

            Thread.Sleep(5000)

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at UpdateProgramFiles " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub CopyNewProgramFiles()

        Try

            For Each newPath As String In System.IO.Directory.GetFiles(UpdateFolder, "*.*", System.IO.SearchOption.AllDirectories)
                Dim fi As New FileInfo(newPath)
                Dim root As String = My.Application.Info.DirectoryPath
                Dim filePath = Path.Combine(root, fi.Name)
                File.Copy(newPath, filePath, True)
            Next

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at CopyNewProgramFiles " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub DeleteFilesInUpdateFolder()

        Try

            Dim di As New DirectoryInfo(UpdateFolder)
            Dim fi As FileInfo

            For Each fi In di.GetFiles("*.*")
                fi.Delete()
            Next

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at DeleteFilesInUpdateFolder " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub UnzipNewProgramFiles()

        Try

            Using zip As ZipFile = ZipFile.Read(NewProgramFiles)
                Dim e As ZipEntry
                For Each e In zip
                    e.Extract(UpdateFolder, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

            Thread.Sleep(5000)

            Dim di As New DirectoryInfo(UpdateFolder)
            Dim fi As FileInfo

            For Each fi In di.GetFiles("*.zip")
                fi.Delete()
            Next

            Thread.Sleep(5000)

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at UnzipNewProgramFiles " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub DownloadNewProgramFiles()

        Try

            Using sftp As New SftpClient("sftp.storage-host.example", 22, "<SFTP_USER>", "<SFTP_PASSWORD>")

                sftp.ConnectionInfo.Timeout = TimeSpan.FromSeconds(30)
                sftp.Connect()

                Try

                    Using fileStream As Stream = System.IO.File.Create(NewProgramFiles)
                        sftp.DownloadFile("/UpdatesDoNotDelete/QuavaTro/QuavaTro.zip", fileStream)
                    End Using

                Catch

                    File.Delete(NewProgramFiles)
                    Throw

                End Try

                sftp.Disconnect()
            End Using

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at DownloadNewProgramFiles " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub CheckWhetherNewVersionIsAvailable()

        Try

            If System.IO.File.Exists(ProgramFile) Then
                Dim FVI1 As FileVersionInfo = FileVersionInfo.GetVersionInfo(ProgramFile)
                ProgramVersion = FVI1.FileVersion.Split(" ")(0)
            End If

            If System.IO.File.Exists(NewProgramFile) Then
                Dim FVI2 As FileVersionInfo = FileVersionInfo.GetVersionInfo(NewProgramFile)
                NewProgramVersion = FVI2.FileVersion.Split(" ")(0)
            End If

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at CheckWhetherNewVersionIsAvailable " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub SendUpdateNotificationEmail()

        Try

            Dim builder As New Limilabs.Mail.MailBuilder()
            builder.From.Add(New Limilabs.Mail.Headers.MailBox("notifications@mailer-host.example", "BELMEVEX AutoCrib Backups"))
            builder.[To].Add(New Limilabs.Mail.Headers.MailBox("info@service-desk.example"))
            builder.Subject = "AlriVanServiceUpdater has been updated - " & CustomerName.ToString
            builder.Html = "<html>" & vbCrLf &
         "<body>" & vbCrLf &
         "<h3>The AlriVanServiceUpdater has been updated to version " & NewProgramVersion & " at the end user " & CustomerName.ToString & ".</h3>" & vbCrLf &
         "<br>" & vbCrLf &
         "<table width=100% border=1 cellspacing=0 cellpadding=0>" & vbCrLf &
         "<tr>" & vbCrLf &
         "<th style=text-align:left>File:</th>" & vbCrLf &
         "<th style=text-align:left>Version:</th>" & vbCrLf &
         "</tr>" &
         VersionsText &
         "</table>" & vbCrLf &
         "</body>" & vbCrLf &
         "</html>"

            Dim email = builder.Create()
            Using smtpClient = New Smtp()

                smtpClient.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls12
                smtpClient.Connect("mail.agenturserver.de")
                smtpClient.StartTLS()
                smtpClient.UseBestLogin("notifications@mailer-host.example", "<SMTP_PASSWORD>")
                smtpClient.SendMessage(email)
                smtpClient.Close()

            End Using

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at SendNotificationEmail " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    Private Sub GetVersionsOfAllFiles()

        Try

            Dim di As New DirectoryInfo(My.Application.Info.DirectoryPath)
            Dim aryFi As FileInfo() = di.GetFiles("*.exe")
            Dim fi As FileInfo

            For Each fi In aryFi

                FileNameVersions = fi.FullName
                FileNameVersionsBlank = fi.Name
                Dim FVI2 As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileNameVersions)
                VersionsOfTheFile = FVI2.FileVersion.Split(" ")(0)
                VersionsText = VersionsText & "<tr><td>" & FileNameVersionsBlank & "</td><td style=""text-align: center;"">" & VersionsOfTheFile & "</td></tr>"

            Next

            Dim aryFi1 As FileInfo() = di.GetFiles("*.dll")
            Dim fi1 As FileInfo

            For Each fi1 In aryFi1
                FileNameVersions = fi1.FullName
                FileNameVersionsBlank = fi1.Name
                Dim FVI3 As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileNameVersions)
                VersionsOfTheFile = FVI3.FileVersion.Split(" ")(0)
                VersionsText = VersionsText & "<tr><td>" & FileNameVersionsBlank & "</td><td style=""text-align: center;"">" & VersionsOfTheFile & "</td></tr>"
            Next

            Me.Dispose()

        Catch ep As Exception

            LogText = LogText & "Error at GetVersionsOfAllFiles " & ep.ToString & " = " & System.DateTime.Now & vbCrLf & vbCrLf
            File.WriteAllText(Log, LogText)

        End Try

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        Try
            If (disposing AndAlso (Not components Is Nothing)) Then
                components.Dispose()
            End If

        Finally
            MyBase.Dispose(disposing)

        End Try

    End Sub

    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New AlriVanService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "AlriVanService"
    End Sub

End Class
