Imports Ionic.Zip
Imports MimeKit

<Collection("stand-ins")>
Public Class UpdateTests

    ''' <summary>Puts an update zip where the services download it from, on the SFTP stand-in.</summary>
    Private Shared Sub PublishUpdate(program As String, files As IEnumerable(Of String))
        Dim folder = Directory.CreateDirectory(Path.Combine(StandIns.SftpRoot, "UpdatesDoNotDelete", program)).FullName
        Using zip As New ZipFile()
            zip.AddFiles(files, "")
            zip.Save(Path.Combine(folder, program & ".zip"))
        End Using
    End Sub

    ''' <summary>The same program built with a higher Version (Tests.vbproj builds it).</summary>
    Private Shared Function NewerBuild(program As String) As String()
        Return Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update", program))
    End Function

    Private Shared Sub AssertEveryFileListed(service As ServiceFolder, mail As MimeMessage)
        For Each programFile In Directory.GetFiles(service.Folder, "*.exe").Concat(Directory.GetFiles(service.Folder, "*.dll"))
            Dim version = FileVersionInfo.GetVersionInfo(programFile).FileVersion.Split(" "c)(0)
            Assert.Contains("<tr><td>" & Path.GetFileName(programFile) & "</td><td style=""text-align: center;"">" & version & "</td></tr>", mail.HtmlBody)
        Next
    End Sub

    <Fact>
    Public Sub UpdaterFindsANewerAlriVanAndHandsOnUpdateTxt()
        StandIns.ClearMail()
        Dim service As New ServiceFolder()
        PublishUpdate("AlriVan", NewerBuild("AlriVan"))
        service.Start("QuavaTro.exe")
        Dim mail = StandIns.WaitForMail("AlriVanService has been updated - ExampleCustomer", 180)
        service.Stop()

        Assert.Equal("info@updates.example", mail.To.Mailboxes.Single().Address)
        Assert.Contains("updated to version 1.0.1.0 at the end user ExampleCustomer.", mail.HtmlBody)
        Assert.True(File.Exists(service.FilePath("Update.txt")))
        Assert.Empty(Directory.GetFiles(service.FilePath("AlriVanUpdate")))
        AssertEveryFileListed(service, mail)
    End Sub

    <Fact>
    Public Sub ServiceConsumesUpdateTxtAndFindsANewerUpdater()
        StandIns.ClearMail()
        Dim service As New ServiceFolder()
        PublishUpdate("QuavaTro", NewerBuild("QuavaTro"))
        File.Create(service.FilePath("Update.txt")).Dispose()
        service.Start("AlriVan.exe")
        Dim mail = StandIns.WaitForMail("AlriVanServiceUpdater has been updated - ExampleCustomer", 180)
        StandIns.WaitUntil(Function() Not File.Exists(service.FilePath("Update.txt")), 60, "Update.txt to be deleted")
        service.Stop()

        Assert.Equal("info@service-desk.example", mail.To.Mailboxes.Single().Address)
        Assert.Contains("updated to version 1.0.1.0 at the end user ExampleCustomer.", mail.HtmlBody)
        Assert.Empty(Directory.GetFiles(service.FilePath("QuavaTroUpdate")))
        AssertEveryFileListed(service, mail)
    End Sub

    <Fact>
    Public Sub SameVersionSendsNoMail()
        StandIns.ClearMail()
        Dim service As New ServiceFolder()
        PublishUpdate("QuavaTro", {service.FilePath("QuavaTro.exe")})
        File.Create(service.FilePath("Update.txt")).Dispose()
        service.Start("AlriVan.exe")
        StandIns.WaitUntil(Function() Not File.Exists(service.FilePath("Update.txt")), 120, "Update.txt to be deleted")
        service.Stop()

        Assert.Empty(StandIns.Mails())
        Assert.Empty(Directory.GetFiles(service.FilePath("QuavaTroUpdate")))
    End Sub

    <Fact>
    Public Sub CopyNewProgramFilesCopiesTheUpdateOverTheProgramFolder()
        For Each service As Object In {New AlriVan.AlriVanService(), New QuavaTro.AlriVanServiceUpdater()}
            Dim programFolder = Path.GetDirectoryName(service.GetType().Assembly.Location)
            Dim updateFolder = Directory.CreateDirectory(Path.Combine(StandIns.Folder, "update-" & Guid.NewGuid().ToString("N"))).FullName
            Dim probe = "CopyNewProgramFiles-" & service.GetType().Name & ".txt"
            File.WriteAllText(Path.Combine(programFolder, probe), "old")
            File.WriteAllText(Path.Combine(updateFolder, probe), "new")
            StandIns.SetField(service, "UpdateFolder", updateFolder)
            StandIns.Invoke(service, "CopyNewProgramFiles")

            Assert.Equal("new", File.ReadAllText(Path.Combine(programFolder, probe)))
            File.Delete(Path.Combine(programFolder, probe))
        Next
    End Sub

End Class
