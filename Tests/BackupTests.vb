Imports Ionic.Zip

<Collection("stand-ins")>
Public Class BackupTests

    Private Const Paths As String = "SOFTWARE\Autocrib\Paths"

    <Fact>
    Public Sub DailyBackupIsUploadedCheckedAndReported()
        StandIns.ClearMail()
        Dim service As New ServiceFolder()
        service.StartAtExecutionTime()
        Dim report = StandIns.WaitForMail("Backup creation notification - ExampleCustomer", 180)
        service.Stop()

        Dim zips = Directory.GetFiles(Path.Combine(StandIns.SftpRoot, "ExampleCustomer"), "AutoCrib_*.zip")
        Assert.Single(zips)
        Dim extracted = Path.Combine(service.Folder, "extracted")
        Using zip = ZipFile.Read(zips(0))
            Assert.Single(zip.Entries)
            zip.ExtractAll(extracted)
        End Using
        Dim bak = Directory.GetFiles(extracted, "AutoCrib_*.bak").Single()
        Assert.Equal(3, StandIns.Rows(bak, "Item"))
        Assert.Equal(2, StandIns.Rows(bak, "ComPort"))
        Assert.Empty(Directory.GetFiles(service.FilePath("Backups"), "*.bak"))

        Assert.Equal("info@service-desk.example", report.To.Mailboxes.Single().Address)
        Assert.Empty(report.Cc)
        For Each action In {"Backup has been created", "Backup has been zipped", "Backup has been uploaded to the SFTP server",
                            "All local unzipped backup files (.bak) have been deleted", "The file structure is correct (.bak files [0])",
                            "The file structure is correct (.zip files [1])", "Process done without issues"}
            Assert.Equal("✔", StandIns.Mark(report.HtmlBody, action))
        Next
        Assert.Equal(If(DateTime.Now.Day = 15, "✔", "✘"), StandIns.Mark(report.HtmlBody, "Database has been cleaned up (only on the 15th of a month)"))
        Assert.Contains(Path.GetFileName(zips(0)), report.HtmlBody)
    End Sub

    <Fact>
    Public Sub WrongPasswordMailsProblemsToTheRecipientAndLogsTheError()
        StandIns.ClearMail()
        Dim service As New ServiceFolder()
        service.SetValue(Paths, "PASSWORD", "´ÓÕÝçâ")
        service.StartAtExecutionTime()
        Dim report = StandIns.WaitForMail("Backup problems notification - ExampleCustomer", 180)
        service.Stop()

        Assert.Equal("admin@customer.example", report.To.Mailboxes.Single().Address)
        Assert.Equal("info@service-desk.example", report.Cc.Mailboxes.Single().Address)
        Assert.Equal("✘", StandIns.Mark(report.HtmlBody, "Backup has been created"))
        Assert.Equal("✘", StandIns.Mark(report.HtmlBody, "Process done without issues"))
        Assert.Equal("✘", StandIns.Mark(report.HtmlBody, "Database has been cleaned up (only on the 15th of a month)"))
        Dim log = File.ReadAllText(service.FilePath("Logs/AlriVanLog.log"))
        Assert.Contains("Error at BackupDB System.Data.SqlClient.SqlException", log)
        Assert.Contains("Login failed for user 'backup'.", log)
    End Sub

    <Fact>
    Public Sub StoppingTheServiceLogsTheRestart()
        Dim service As New ServiceFolder()
        service.Start("AlriVan.exe")
        StandIns.WaitUntil(Function() File.Exists(service.FilePath("Logs/AlriVanLog.log")) AndAlso New FileInfo(service.FilePath("Logs/AlriVanLog.log")).Length > 0, 60, "the log")
        service.Stop()

        Assert.Contains("Backup services has been restarted = ", File.ReadAllText(service.FilePath("Logs/AlriVanLog.log")))
    End Sub

    <Fact>
    Public Sub GetPasswordDecodesTheRegistryEncoding()
        Dim service As New AlriVan.AlriVanService()
        StandIns.SetField(service, "Password", "´ÓÕÝçâ¤¢¤¦ Ò")
        StandIns.Invoke(service, "GetPassword")

        Assert.Equal("Backup2024+`", StandIns.Field(service, "PW"))
    End Sub

    <Fact>
    Public Sub ZipsThreeDaysOldOrOlderAreDeletedAndNewerKept()
        Dim folder = Directory.CreateDirectory(Path.Combine(StandIns.Folder, "zips-" & Guid.NewGuid().ToString("N"))).FullName
        Dim ages = New Dictionary(Of String, Double) From {{"old.zip", 3.01}, {"older.zip", 10}, {"recent.zip", 2.99}, {"today.zip", 0}}
        For Each age In ages
            File.WriteAllText(Path.Combine(folder, age.Key), "zip")
            File.SetLastWriteTime(Path.Combine(folder, age.Key), DateTime.Now.AddDays(-age.Value))
        Next
        Dim service As New AlriVan.AlriVanService()
        StandIns.SetField(service, "BackupFolder", folder)
        StandIns.Invoke(service, "DeleteOldZipFiles")

        Assert.Equal({"recent.zip", "today.zip"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(2, StandIns.Field(service, "ZipFilesCountDelete"))
    End Sub

    <Fact>
    Public Sub ShrinkDBEmptiesLocalSyncOutBoxAndComPort()
        Dim database = Path.Combine(StandIns.DataFolder, "ShrinkTest.db")
        File.Copy(Path.Combine(StandIns.Root, "stubs", "databases", "AutoCrib.db"), database, True)
        Dim service As New AlriVan.AlriVanService()
        For Each setting In {({"WinAuth", "0"}), ({"Server", "(local)"}), ({"Database", "ShrinkTest"}), ({"User", "backup"}), ({"PW", "Backup2024"})}
            StandIns.SetField(service, setting(0), setting(1))
        Next
        StandIns.Invoke(service, "ShrinkDB")

        Assert.Equal(0, StandIns.Rows(database, "LocalSyncOutBox"))
        Assert.Equal(0, StandIns.Rows(database, "ComPort"))
        Assert.Equal(3, StandIns.Rows(database, "Item"))
    End Sub

End Class
