Imports System.Net.Sockets
Imports System.Reflection
Imports System.Xml.Linq
Imports MimeKit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the SQL Server, SFTP and SMTP stand-ins from stubs/ for the tests, each on its own folder.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)

    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "alrivan-tests-" & Guid.NewGuid().ToString("N"))

    Public Shared ReadOnly SftpRoot As String = Path.Combine(Folder, "sftp")

    Public Shared ReadOnly MailFolder As String = Path.Combine(Folder, "mail")

    Public Shared ReadOnly DataFolder As String = Path.Combine(Folder, "data")

    Private ReadOnly Servers As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(SftpRoot)
        Directory.CreateDirectory(MailFolder)
        Directory.CreateDirectory(DataFolder)
        File.Copy(Path.Combine(Root, "stubs", "databases", "AutoCrib.db"), Path.Combine(DataFolder, "AutoCrib.db"))
        Servers.Add(Start("/usr/bin/python3", Path.Combine(Root, "stubs", "sql_server.py"), "--data", DataFolder, "--login", "backup:Backup2024"))
        Servers.Add(Start("/usr/bin/python3", Path.Combine(Root, "stubs", "sftp_server.py"), "--root", SftpRoot,
                          "--user", "<SFTP_USER>:<SFTP_PASSWORD>", "--user", "SFTP_USER:SFTP_PASSWORD"))
        Servers.Add(Start("/usr/bin/python3", Path.Combine(Root, "stubs", "smtp_server.py"), "--out", MailFolder, "--port", "25",
                          "--user", "notifications@mailer-host.example:<SMTP_PASSWORD>", "--user", "backup-notify@mail.example:SMTP_PASSWORD"))
        For Each port In {1433, 22, 25}
            WaitUntil(Function() Listens(port), 30, "a stand-in listening on port " & port)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server In Servers
            If Not server.HasExited Then server.Kill()
        Next
        Directory.Delete(Folder, True)
    End Sub

    Public Shared Function Start(program As String, ParamArray args() As String) As Process
        Return Process.Start(New ProcessStartInfo(program, Quote(args)) With {.UseShellExecute = False})
    End Function

    Public Shared Function Quote(ParamArray args() As String) As String
        Return String.Join(" ", args.Select(Function(a) """" & a & """"))
    End Function

    Public Shared Sub WaitUntil(condition As Func(Of Boolean), seconds As Integer, what As String)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Throw New TimeoutException("Waited " & seconds & " s for " & what)
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Public Shared Function Listens(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Shared Function Mails() As List(Of MimeMessage)
        Return Directory.GetFiles(MailFolder, "*.eml").OrderBy(Function(f) f).Select(Function(f) MimeMessage.Load(f)).ToList()
    End Function

    Public Shared Sub ClearMail()
        For Each f In Directory.GetFiles(MailFolder)
            File.Delete(f)
        Next
    End Sub

    Public Shared Function WaitForMail(subject As String, seconds As Integer) As MimeMessage
        WaitUntil(Function() Mails().Any(Function(m) m.Subject = subject), seconds, "the mail """ & subject & """")
        Return Mails().First(Function(m) m.Subject = subject)
    End Function

    ''' <summary>The status mark (✔ or ✘) of one action row in a report's HTML table.</summary>
    Public Shared Function Mark(html As String, action As String) As String
        Dim row = Global.System.Text.RegularExpressions.Regex.Match(html, "<tr><td>" & Global.System.Text.RegularExpressions.Regex.Escape(action) & "</td><td[^>]*>(.)</td></tr>")
        Return If(row.Success, row.Groups(1).Value, "no row")
    End Function

    Public Shared Function Rows(database As String, table As String) As Integer
        Dim info As New ProcessStartInfo("/usr/bin/python3", Quote("-c", "import sqlite3,sys; print(sqlite3.connect(sys.argv[1]).execute('SELECT COUNT(*) FROM ' + sys.argv[2]).fetchone()[0])", database, table)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using python = Process.Start(info)
            Return Integer.Parse(python.StandardOutput.ReadToEnd().Trim())
        End Using
    End Function

    Public Shared Function Invoke(target As Object, method As String) As Object
        Return target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, Nothing)
    End Function

    Public Shared Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Public Shared Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub

    Private Shared Function FindRoot(folder As String) As String
        Do Until Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

End Class

<CollectionDefinition("stand-ins")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandIns)
End Class

''' <summary>
''' A program folder laid out as installed: both services side by side, with the example registry from stubs/.
''' </summary>
Public Class ServiceFolder

    Public ReadOnly Folder As String = Path.Combine(StandIns.Folder, "svc-" & Guid.NewGuid().ToString("N"))

    Public ReadOnly Registry As String = Path.Combine(StandIns.Folder, "reg-" & Guid.NewGuid().ToString("N"))

    Private Service As Process

    Public Sub New()
        Dim output = AppDomain.CurrentDomain.BaseDirectory
        For Each programFile In Directory.GetFiles(Path.Combine(output, "update", "AlriVan")).Concat(Directory.GetFiles(Path.Combine(output, "update", "QuavaTro")))
            Directory.CreateDirectory(Folder)
            File.Copy(Path.Combine(output, Path.GetFileName(programFile)), Path.Combine(Folder, Path.GetFileName(programFile)), True)
        Next
        For Each valuesFile In Directory.GetFiles(Path.Combine(StandIns.Root, "stubs", "registry"), "values.xml", SearchOption.AllDirectories)
            Dim target = Registry & valuesFile.Substring(Path.Combine(StandIns.Root, "stubs", "registry").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(valuesFile, target)
        Next
    End Sub

    Public Function FilePath(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Sub SetValue(key As String, name As String, value As String)
        Dim valuesFile = Path.Combine(Registry, "LocalMachine", key.ToLower().Replace("\", "/"), "values.xml")
        Dim values = XDocument.Load(valuesFile)
        values.Root.Elements("value").First(Function(v) v.Attribute("name").Value = name).Value = value
        values.Save(valuesFile)
    End Sub

    ''' <summary>Starts a service as a user does: mono-service in the program folder's environment.</summary>
    Public Sub Start(program As String)
        Dim info As New ProcessStartInfo("mono-service", "--debug " & StandIns.Quote("-l:" & FilePath(program & ".lock"), FilePath(program))) With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Registry
        Service = Process.Start(info)
    End Sub

    ''' <summary>Starts AlriVanService with ExecutionTime set to the minute its first loop runs in.</summary>
    Public Sub StartAtExecutionTime()
        If DateTime.Now.TimeOfDay >= New TimeSpan(23, 58, 0) Then Threading.Thread.Sleep(DateTime.Today.AddDays(1).AddSeconds(1) - DateTime.Now)
        If DateTime.Now.Second > 45 Then Threading.Thread.Sleep((61 - DateTime.Now.Second) * 1000)
        SetValue("SOFTWARE\AlriVan", "ExecutionTime", DateTime.Now.ToString("HH:mm"))
        Start("AlriVan.exe")
    End Sub

    ''' <summary>Stops the service as the service manager does: SIGTERM to mono-service, which calls OnStop.</summary>
    Public Sub [Stop]()
        If Not Service.HasExited Then
            Process.Start("kill", "-TERM " & Service.Id).WaitForExit()
            Service.WaitForExit(30000)
        End If
    End Sub

End Class
