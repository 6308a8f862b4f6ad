' Jobs 4c and 4e: the database backup and the update scripts, on the SQL Server stand-in.
Public Class DatabaseTests
    ''' <summary>
    ''' Field initializers run before the constructor body, so this test's working folder is current
    ''' when Info.txt is written into it.
    ''' </summary>
    Private ReadOnly DriveC As String = NewDriveC()
    ''' <summary>
    ''' A unique name per test keeps each test's database apart on the database server, which
    ''' Machine starts only once for the whole run.
    ''' </summary>
    Private ReadOnly Database As String = "REST_" & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' The settings name this test's database, which starts with one "burger-row", and GetVariables
    ''' then loads those settings for the steps called below.
    ''' </summary>
    Public Sub New()
        WriteInfoTxt(Database)
        MakeDatabase(Database, "burger-row")
        Module1.GetVariables()
    End Sub

    Private Sub WriteScript(name As String, statement As String)
        ' The scripts go under Speedoo_Location's MySettingRESTAURANT/DATA, and each begins with
        ' USE of this test's database so its inserts land there.
        WriteFile($"{DriveC}/program/MySettingRESTAURANT/DATA/{name}.sql", $"USE [{Database}]" & vbLf & statement)
    End Sub

    <Fact>
    Public Sub BackupDatabaseWritesTheDatabaseIntoDbLocation()
        ' BackupDatabase returns a Task, which is waited on. The single .bak file it leaves must
        ' hold the row text exactly once.
        CType(CallStep("BackupDatabase"), Task).Wait()
        Dim backup = Directory.GetFiles(DriveC & "/database", "SPEEDOO_REST_*.bak").Single()
        Assert.Equal(1, CountIn(backup, "burger-row"))
    End Sub

    <Fact>
    Public Sub BackupOfAnUnknownDatabaseShowsSqlServersMessage()
        ' Info.txt is rewritten and reread, so the backup targets a database that was never made.
        WriteInfoTxt("NO_SUCH_DATABASE")
        Module1.GetVariables()
        Dim backup = CType(CallStep("BackupDatabase"), Task)
        Dim box = WaitForBox("An error occurred: 000066")
        Assert.Contains("Database 'NO_SUCH_DATABASE' does not exist.", BoxText(box))
        Answer(box, DialogResult.OK)
        ' The backup's task cannot finish while its box is open, so this Wait succeeds only after
        ' the Answer above.
        Assert.True(backup.Wait(60000))
    End Sub

    <Fact>
    Public Sub SqltttAndSqlvvvChangeTheDatabase()
        WriteScript("sqlttt", "INSERT INTO items VALUES ('ttt-row');")
        WriteScript("sqlvvv", "INSERT INTO items VALUES ('vvv-row');")
        ' This runs on the test thread because, when both scripts succeed, no box is expected to
        ' block it.
        Module1.ExecuteQueriesWithRetry()
        Assert.Equal(1, CountIn(DatabaseFile(Database), "ttt-row"))
        Assert.Equal(1, CountIn(DatabaseFile(Database), "vvv-row"))
    End Sub

    <Fact>
    Public Sub AScriptThatReportsAnErrorRunsAgainAfterSqlcheck()
        ' The table's name puts "error" into sqlcmd's message, which is what the code looks for.
        WriteScript("sqlttt", "INSERT INTO error_log VALUES ('ttt-row');")
        WriteScript("sqlvvv", "INSERT INTO items VALUES ('vvv-row');")
        WriteScript("sqlcheck", "CREATE TABLE error_log (note TEXT);")
        ' The run goes on a background thread so the test thread stays free to answer its error
        ' box.
        Dim run As New Thread(AddressOf Module1.ExecuteQueriesWithRetry) With {.IsBackground = True}
        run.Start()
        Answer(WaitForBox("Error: Error executing SQL query"), DialogResult.OK)
        Assert.True(run.Join(60000))
        ' sqlttt fails until sqlcheck creates error_log, so its row is written only by the retry.
        Assert.Equal(1, CountIn(DatabaseFile(Database), "ttt-row"))
        Assert.Equal(2, CountIn(DatabaseFile(Database), "vvv-row")) ' once in the retry, once in the second round
    End Sub

    <Fact>
    Public Sub AScriptThatStillFailsAfterSqlcheckIsTriedOnceMore()
        WriteScript("sqlttt", "INSERT INTO error_log VALUES ('ttt-row');")
        WriteScript("sqlvvv", "INSERT INTO items VALUES ('vvv-row');")
        WriteScript("sqlcheck", "SELECT 1;")
        Dim run = Task.Run(Sub() Module1.ExecuteQueriesWithRetry())
        Answer(WaitForBox("Error: Error executing SQL query"), DialogResult.OK)
        Answer(WaitForBox("Error: Error executing SQL query"), DialogResult.OK)
        ' Two error boxes appear: the first attempt and the one after sqlcheck. The run then
        ' faults instead of returning, and WaitFor watches for that.
        Assert.True(WaitFor(Function() run.IsFaulted), "the scripts ran again")
    End Sub
End Class
