Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32

Public Class BraleRenTests

    Shared Sub New()
        ' The checker reads HKEY_LOCAL_MACHINE, which Mono keeps in files: this run gets a folder of its own.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "braleren-registry-" & Guid.NewGuid().ToString("N")))
    End Sub

    ''' <summary>Opens Form1 as the program does and clicks "Run Compatibility Test" with the given settings (no Autocrib key for server Nothing).</summary>
    Private Shared Function RunCheck(server As String, dotNetVersion As String, ParamArray listeningPorts() As Integer) As Form
        If server Is Nothing Then
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Autocrib", False)
        Else
            Registry.LocalMachine.CreateSubKey("SOFTWARE\Autocrib\Paths").SetValue("SERVER", server)
        End If
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full").SetValue("Version", dotNetVersion)
        Dim listeners = listeningPorts.Select(Function(port) New TcpListener(IPAddress.Loopback, port)).ToList()
        listeners.ForEach(Sub(listener) listener.Start())
        Dim form As New BraleRen.Form1()
        form.Show()
        CType(form.Controls("Button2"), Button).PerformClick()
        listeners.ForEach(Sub(listener) listener.Stop())
        Return form
    End Function

    Private Shared Function Mark(form As Form, label As String) As String
        Dim control = form.Controls(label)
        Return If(control.ForeColor = Color.Green, "green ", If(control.ForeColor = Color.Red, "red ", "")) & control.Text
    End Function

    <Fact>
    Public Sub RunCompatibilityTestMarksEveryCheck()
        Using form = RunCheck("(local)", "4.8.04084", 443, 587)
            Assert.Equal("green ✔", Mark(form, "Label5"))
            Assert.Equal("green ✔", Mark(form, "Label6"))
            Assert.Equal("green ✔", Mark(form, "Label8"))
            Assert.Equal("green ✔", Mark(form, "Label7"))
            ' This machine runs Linux, which is not a supported OS.
            Assert.Equal("red ✘", Mark(form, "Label10"))
        End Using
    End Sub

    <Fact>
    Public Sub LocalDBServerMarkComparesTheHostBeforeTheInstance()
        Dim host = Dns.GetHostName()
        For Each server In {"(local)", host & "\SQLEXPRESS", host.ToLower() & "/SQLEXPRESS"}
            Using form = RunCheck(server, "4.8.04084")
                Assert.Equal("green ✔", Mark(form, "Label5"))
            End Using
        Next
        Using form = RunCheck("OTHERHOST\SQLEXPRESS", "4.8.04084")
            Assert.Equal("red ✘", Mark(form, "Label5"))
        End Using
        ' Without the application's key there is no server to compare: a cross, not a crash.
        Using form = RunCheck(Nothing, "4.8.04084")
            Assert.Equal("red ✘", Mark(form, "Label5"))
        End Using
    End Sub

    <Fact>
    Public Sub DotNetMarkNeedsVersion48()
        Using form = RunCheck("(local)", "4.8.09032")
            Assert.Equal("green ✔", Mark(form, "Label6"))
        End Using
        Using form = RunCheck("(local)", "4.7.03062")
            Assert.Equal("red ✘", Mark(form, "Label6"))
        End Using
    End Sub

    <Fact>
    Public Sub ServerMarksAreCrossesWhenNothingListens()
        Using form = RunCheck("(local)", "4.8.04084")
            Assert.Equal("red ✘", Mark(form, "Label8"))
            Assert.Equal("red ✘", Mark(form, "Label7"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadingClearsTheMarksAndCloseClosesTheForm()
        Dim form As New BraleRen.Form1()
        form.Show()
        For Each label In {"Label5", "Label6", "Label7", "Label8", "Label10"}
            Assert.Equal("", form.Controls(label).Text)
        Next
        CType(form.Controls("Button1"), Button).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

End Class
