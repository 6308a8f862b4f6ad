' Job 3 (fetch the update and ask) and job 4 a, b, d, f (install it, on the Update button).
Public Class UpdateTests
    ''' <summary>
    ''' This runs before the constructor, so Info.txt below is written into this test's own working
    ''' folder.
    ''' </summary>
    Private ReadOnly DriveC As String = NewDriveC()

    Public Sub New()
        ' The settings point at REST_UPDATE, which only the full-install test creates.
        WriteInfoTxt("REST_UPDATE")
    End Sub

    <Fact>
    Public Sub NewerVersionIsDownloadedAndTheUserAsked()
        ' The scripts are empty because this test ends before any install step could run them.
        Dim package = MakePackage("", "")
        ' 2.0.1 is newer than 2.0.0 in its last part, so Check downloads the served package and
        ' asks.
        WriteUpdateTxt(Serve(package), "2.0.1", "2.0.0")
        Dim window = StartProgram()
        Dim question = WaitForBox("يوجد تحديث متوفر")
        ' The download is already complete when the question appears, and the Update button stays
        ' disabled until the question is answered.
        Assert.Equal(package, File.ReadAllBytes(DriveC & "/download/package.zip"))
        Assert.False(window.B_UPDATE.Enabled)
        Answer(question, DialogResult.Yes)
        ' After Yes, the window becomes fully opaque, shows in the taskbar, and enables the Update
        ' button.
        Assert.True(WaitFor(Function() window.B_UPDATE.Enabled AndAlso window.Opacity = 1 AndAlso window.ShowInTaskbar))
        Assert.True(WaitFor(Function() window.LabelStatus.Text = "DownloadFinished..." AndAlso window.ProgressBarUpdate.Value = 18))
        CloseProgram(window)
    End Sub

    <Fact>
    Public Sub AFileAlreadyThereIsReusedOnlyWhenComplete()
        Dim package = MakePackage("", "")
        ' This file has the package's exact length but other content. It must survive untouched,
        ' which shows an existing file is reused when its size matches.
        Dim complete = New String("x"c, package.Length)
        WriteFile(DriveC & "/download/package.zip", complete)
        WriteUpdateTxt(Serve(package), "2.0.1", "2.0.0")
        Module1.Check()
        Answer(WaitForBox("يوجد تحديث متوفر"), DialogResult.Yes)
        Assert.Equal(complete, File.ReadAllText(DriveC & "/download/package.zip"))
        ' one left short by an interrupted download; the server answers the size request, then a download
        ' that comes out short, then the whole package
        WriteFile(DriveC & "/download/package.zip", "left by an interrupted download")
        ' The 100-byte body is shorter than the size the first answer reported, so the short
        ' download cannot stand and the third, whole body must replace it.
        WriteUpdateTxt(Serve(package, package.Take(100).ToArray(), package), "2.0.1", "2.0.0")
        Module1.Check()
        Answer(WaitForBox("يوجد تحديث متوفر"), DialogResult.Yes)
        Assert.Equal(package, File.ReadAllBytes(DriveC & "/download/package.zip"))
    End Sub

    <Fact>
    Public Sub CloseApplicationEndsTheProgramNamedAppName()
        ' sleep is copied under the appName written by WriteUpdateTxt, "restapp", so a process of
        ' that name runs for 600 seconds.
        File.Copy("/bin/sleep", "restapp")
        Process.Start("chmod", "+x restapp").WaitForExit()
        Dim running = Process.Start(Path.GetFullPath("restapp"), "600")
        ' CloseApplication finds the process by the appName read here, and the process must be
        ' gone within five seconds.
        ReadTheSettings()
        CallStep("CloseApplication")
        Assert.True(running.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub CompressFolderZipsTheProgramFolder()
        ' GetVariables rereads Info.txt after the file exists, so Speedoo_Location is this test's
        ' program folder.
        WriteFile(DriveC & "/program/menu/items.txt", "burger")
        Module1.GetVariables()
        CallStep("CompressFolder")
        Dim backup = Directory.GetFiles(DriveC & "/backup", "SPEEDOO_REST_*.zip").Single()
        Using zip = IO.Compression.ZipFile.OpenRead(backup)
            ' Only entries with content are compared, so folder entries do not count. The path is
            ' relative to the program folder, without that folder's own name.
            Assert.Equal({"menu/items.txt"}, zip.Entries.Where(Function(e) e.Length > 0).Select(Function(e) e.FullName))
        End Using
    End Sub

    ' The settings read as before the Update button: the install's steps report their progress.
    Private Sub ReadTheSettings()
        ' The versions are equal, so Check reads Update.txt but downloads nothing.
        WriteUpdateTxt("http://127.0.0.1:9/package.zip", "1.0", "1.0")
        Module1.Check()
        Module1.GetVariables()
    End Sub

    <Fact>
    Public Sub AnArchiveThatFailsStopsTheInstall()
        Directory.CreateDirectory(DriveC & "/program") ' empty: Compress-Archive finds nothing to pack
        ReadTheSettings()
        ' StartInstall runs on a worker because each failure shows a box that blocks it until
        ' answered.
        Dim install = Task.Run(Function() CallStep("StartInstall"))
        Answer(WaitForBox("An error occurred: 0002111 Error creating ZIP archive"), DialogResult.OK)
        ' Boxes come in this order: the archive's own error, then the general one that stops the
        ' install.
        Answer(WaitForBox("THERE IS PROBLEM WITH CODE"), DialogResult.OK)
        Assert.True(install.Wait(60000))
        ' The backup that would follow writes into Db_Location, so the missing folder shows the
        ' install stopped after the archive.
        Assert.False(Directory.Exists(DriveC & "/database")) ' no step after it ran
    End Sub

    <Fact>
    Public Sub TheInstallWaitsForTheDatabaseBackup()
        WriteFile(DriveC & "/program/old.txt", "kept")
        ' Info.txt is rewritten after the constructor, so the backup meets a database that does
        ' not exist and stops on its error box.
        WriteInfoTxt("NO_SUCH_DATABASE")
        ReadTheSettings()
        Dim install = Task.Run(Function() CallStep("StartInstall"))
        Dim backupFailed = WaitForBox("An error occurred: 000066")
        ' For three seconds the backup's box stays open. If TempExtract appeared meanwhile,
        ' extraction would not be waiting for the backup to finish.
        Thread.Sleep(3000)
        Assert.False(Directory.Exists("C:\MySettingRESTAURANT\Update\Update_Exe\TempExtract"), "the package was extracted meanwhile")
        Answer(backupFailed, DialogResult.OK)
        ' Nothing was downloaded, so the extraction that follows fails with its own box.
        Answer(WaitForBox("Error extracting file"), DialogResult.OK) ' no package was downloaded
        Assert.True(install.Wait(60000))
    End Sub

    <Fact>
    Public Sub ACopyThatFailsKeepsThePackage()
        ReadTheSettings()
        ' a zip with no inner folder
        WriteFile(DriveC & "/flat/new.txt", "from the package")
        Directory.CreateDirectory(DriveC & "/download")
        ' This overload leaves out the base folder, so new.txt sits at the zip's root with no
        ' inner folder.
        IO.Compression.ZipFile.CreateFromDirectory(DriveC & "/flat", DriveC & "/download/package.zip")
        Dim copy = Task.Run(Function() CallStep("ExtractAndCopyData"))
        Answer(WaitForBox("No inner directory found in TempExtract."), DialogResult.OK)
        ' ExtractAndCopyData returns False, and the downloaded package must still be there.
        Assert.True(copy.Wait(10000) AndAlso Not CBool(copy.Result))
        Assert.True(File.Exists(DriveC & "/download/package.zip"))
        ' robocopy fails: the program folder holds a file where the package has a folder
        File.WriteAllBytes(DriveC & "/download/package.zip", MakePackage("", ""))
        ' A plain file takes the name of the package's MySettingRESTAURANT folder, so the folder
        ' cannot be copied over it.
        WriteFile(DriveC & "/program/MySettingRESTAURANT", "a file")
        copy = Task.Run(Function() CallStep("ExtractAndCopyData"))
        Assert.True(copy.Wait(20000) AndAlso Not CBool(copy.Result), "the copy was reported done")
        Assert.True(File.Exists(DriveC & "/download/package.zip"))
    End Sub

    <Fact>
    Public Sub UpdateButtonInstallsThePackageAndEnds()
        WriteFile(DriveC & "/program/old.txt", "kept")
        MakeDatabase("REST_UPDATE", "burger-row")
        WriteUpdateTxt(Serve(MakePackage("SELECT 1;", "SELECT 2;")), "2.0.1", "2.0.0")
        ' The test assembly runs as its own program under mono. Its Main drives the update, so the
        ' updater's End ends that child process rather than this test run.
        Dim run = Process.Start(New ProcessStartInfo("mono", $"""{GetType(Machine).Assembly.Location}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = run.StandardOutput.ReadToEnd()
        run.WaitForExit()
        ' Exit code 0 comes only from the updater's End, because Main exits with 1 if the process
        ' is still alive a minute after the last box.
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Progress shown: 100", output)
        ' new.txt comes from the package, while old.txt survives, so the copy adds to the program
        ' folder instead of replacing it.
        Assert.Equal("from the package", File.ReadAllText(DriveC & "/program/new.txt"))
        Assert.True(File.Exists(DriveC & "/program/old.txt"))
        Dim rights = Process.Start(New ProcessStartInfo("stat", $"-c %A ""{DriveC}/program/old.txt""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' In stat's mode string, index 8 is the write bit for other users.
        Assert.Equal("-", rights.StandardOutput.ReadToEnd()(8)) ' full rights went to this account, not to every user
        ' After the install, both the extraction folder and the downloaded package are removed.
        Assert.False(Directory.Exists("C:\MySettingRESTAURANT\Update\Update_Exe\TempExtract"))
        Assert.False(File.Exists(DriveC & "/download/package.zip"))
    End Sub
End Class
