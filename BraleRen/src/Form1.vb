Imports Microsoft.Win32
Imports System.Net
Public Class Form1
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
    Dim strHostName As String
    Dim strIPAddress As String
    Dim Server As String
    Dim pos As Integer
    Dim ServerHost As String
    Dim DotNetVersion As String
    ''' <summary>
    ''' Runs every check in one pass. Each check writes a green tick or a red cross into its own
    ''' label: whether the server is this machine, the .NET version, reachability of two hosts, and
    ''' the OS.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim keyRead As RegistryKey
        ' Whether the 32-bit registry view key exists decides which of the two paths the SERVER
        ' value is read from.
        keyRead = Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Autocrib\Paths")
        If keyRead Is Nothing Then
            ' The value is upper-cased so that later comparisons with the upper-cased host name
            ' and IP address ignore case.
            Server = UCase(Registry.LocalMachine.OpenSubKey("SOFTWARE\Autocrib\Paths", False)?.GetValue("SERVER"))
        Else
            Server = UCase(Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Autocrib\Paths", False)?.GetValue("SERVER"))
        End If
        ' Reads the installed version string of the .NET Framework 4.x full profile.
        DotNetVersion = (Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", False).GetValue("Version")).ToUpper
        ' The host is the text before the first backslash, or failing that before the first slash,
        ' so "SRV01\DATA" gives "SRV01". A value with neither separator is used whole.
        If Server.Contains("\") = True Then
            Try
                pos = Server.IndexOf("\")
                ServerHost = Server.Substring(0, pos)
            Catch
            End Try
        ElseIf Server.Contains("/") = True Then
            Try
                pos = Server.IndexOf("/")
                ServerHost = Server.Substring(0, pos)
            Catch
            End Try
        Else
            ServerHost = Server
        End If
        ' If this lookup fails, the values from an earlier click stay in the fields. Only the
        ' first address in the list is used.
        Try
            strHostName = Dns.GetHostName()
            strIPAddress = Dns.GetHostByName(strHostName).AddressList(0).ToString
        Catch
        End Try
        ' The server counts as local when its host equals the machine name, the first IP address
        ' or the literal "(LOCAL)".
        If ServerHost.Equals(strHostName?.ToUpper) Or ServerHost.Equals(strIPAddress?.ToUpper) Or ServerHost = "(local)".ToUpper Then
            Label5.ForeColor = Color.Green
            Label5.Text = "✔"
        Else
            Label5.ForeColor = Color.Red
            Label5.Text = "✘"
        End If
        ' Only a version containing "4.8." passes, so "4.8.09032" passes and "4.7.03062" fails.
        If DotNetVersion.Contains("4.8.") = True Then
            Label6.ForeColor = Color.Green
            Label6.Text = "✔"
        Else
            Label6.ForeColor = Color.Red
            Label6.Text = "✘"
        End If
        Dim tcpclientSFTP As Net.Sockets.TcpClient
        Dim hostnameSFTP As String
        Dim portSFTP As Integer
        Dim tcpclientSMTP As Net.Sockets.TcpClient
        Dim hostnameSMTP As String
        Dim portSMTP As Integer
        ' Only a completed TCP connect is tested, and it is closed at once. Any exception, from
        ' name resolution or a refused connection, shows the cross.
        Try
            hostnameSFTP = "backup-server.example" 'DNS name of the server
            portSFTP = 443 'port to connect
            tcpclientSFTP = New Net.Sockets.TcpClient(hostnameSFTP, portSFTP)
            tcpclientSFTP.Close()
            Label8.ForeColor = Color.Green
            Label8.Text = "✔"
        Catch ex As Exception
            Label8.ForeColor = Color.Red
            Label8.Text = "✘"
        End Try
        Try
            hostnameSMTP = "mail.agenturserver.de" 'DNS name of the server
            portSMTP = 587 'port to connect
            tcpclientSMTP = New Net.Sockets.TcpClient(hostnameSMTP, portSMTP)
            tcpclientSMTP.Close()
            Label7.ForeColor = Color.Green
            Label7.Text = "✔"
        Catch ex As Exception
            Label7.ForeColor = Color.Red
            Label7.Text = "✘"
        End Try
        Dim CurrentOS As String
        CurrentOS = My.Computer.Info.OSFullName
        ' The OS is matched by substring of its full name.
        If CurrentOS.Contains("Windows 7") = True Or CurrentOS.Contains("Windows 10") = True Or CurrentOS.Contains("Windows 11") = True Then
            Label10.ForeColor = Color.Green
            Label10.Text = "✔"
        Else
            Label10.ForeColor = Color.Red
            Label10.Text = "✘"
        End If
    End Sub

    ''' <summary>
    ''' Clears the result labels so that no mark shows until the check button is pressed.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Label5.Text = ""
        Label6.Text = ""
        Label7.Text = ""
        Label8.Text = ""
        Label10.Text = ""
    End Sub
End Class
