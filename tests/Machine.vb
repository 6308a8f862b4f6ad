Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: a working folder that plays drive C:, the settings files, the update server,
' the SQL Server stand-in, the program's own start and its message boxes.
Module Machine
    Private ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Machine).Assembly.Location), "../../../../stubs"))
    Private ReadOnly Answered As New HashSet(Of Form)
    Private SqlServerPort As Integer
    Private ReadOnly UiWork As Concurrent.BlockingCollection(Of Action) = StartUiThread()

    ' The updater's End ends the process with exit code 0: inside the test run that fails the run, not passes it.
    Sub New()
        AddHandler AppDomain.CurrentDomain.ProcessExit,
            Sub() If Environment.StackTrace.Contains("EndApp") AndAlso Assembly.GetEntryAssembly() IsNot GetType(Machine).Assembly Then Process.GetCurrentProcess().Kill()
    End Sub

    ' A new working folder, made current: the settings files live there under their Windows names, and the
    ' folder that the tar line names without its backslashes (see README) leads to the code's temp folder.
    Public Function NewDriveC() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "update-rest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        Process.Start("ln", "-s ""C:\MySettingRESTAURANT\Update\Update_Exe\TempExtract"" C:MySettingRESTAURANTUpdateUpdate_ExeTempExtract").WaitForExit()
        Return folder
    End Function

    Public Sub WriteUpdateTxt(url As String, latest As String, current As String)
        File.WriteAllLines("C:\MySettingRESTAURANT\Update\Update.txt",
                           {"url=" & url, "appName=restapp", "Latest_Version=" & latest, "Current_Version=" & current})
    End Sub

    ' Info.txt with every folder under the working folder and the database server on this machine.
    Public Sub WriteInfoTxt(database As String)
        Dim folder = Environment.CurrentDirectory
        File.WriteAllLines("C:\MySettingRESTAURANT\Update\Info.txt", {
            $"ConnectionString=Data Source=127.0.0.1,{StartSqlServer()};User ID=sa;Password=stand-in",
            $"Speedoo_Location={folder}/program", $"destinationPath={folder}/download/package.zip",
            $"Compress_Location={folder}/backup/", $"Db_Location={folder}/database/",
            "DATABASE_NAME=" & database, "Ping_Host=127.0.0.1"})
    End Sub

    Public Sub WriteFile(filePath As String, text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, text)
    End Sub

    ' A package as the update server holds it: a zip with one inner folder, laid out like the program folder.
    Public Function MakePackage(sqlttt As String, sqlvvv As String) As Byte()
        Dim inner = Path.Combine(Environment.CurrentDirectory, "package", "SPEEDOO-REST")
        WriteFile(inner & "/new.txt", "from the package")
        WriteFile(inner & "/MySettingRESTAURANT/DATA/sqlttt.sql", sqlttt)
        WriteFile(inner & "/MySettingRESTAURANT/DATA/sqlvvv.sql", sqlvvv)
        ZipFile.CreateFromDirectory(inner, inner & ".zip", CompressionLevel.Optimal, True)
        Return File.ReadAllBytes(inner & ".zip")
    End Function

    Private Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ' Serves bodies over HTTP on 127.0.0.1 with their Content-Length, as the update server does: one a request
    ' in turn, the last one from then on. Returns the url.
    Public Function Serve(ParamArray bodies As Byte()()) As String
        Dim listener As New HttpListener()
        Dim url = $"http://127.0.0.1:{FreePort()}/"
        listener.Prefixes.Add(url)
        listener.Start()
        Dim served = 0
        Dim server As New Thread(Sub()
                                     Do
                                         Dim context = listener.GetContext()
                                         Dim bytes = bodies(Math.Min(served, bodies.Length - 1))
                                         served += 1
                                         Try
                                             context.Response.ContentLength64 = bytes.Length
                                             context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                             context.Response.Close()
                                         Catch ex As Exception ' the size request stops reading after the headers
                                         End Try
                                     Loop
                                 End Sub) With {.IsBackground = True}
        server.Start()
        Return url & "package.zip"
    End Function

    ' Starts stubs/sqlserver.py once for the run; stubs/sqlcmd finds its databases through SQLSTUB_DATA.
    Private Function StartSqlServer() As Integer
        If SqlServerPort = 0 Then
            SqlServerPort = FreePort()
            Environment.SetEnvironmentVariable("SQLSTUB_DATA", Path.Combine(Path.GetTempPath(), "update-rest-sql-" & SqlServerPort))
            Environment.SetEnvironmentVariable("SQLSTUB_PORT", SqlServerPort.ToString())
            Dim server = Process.Start("python3", $"""{Stubs}/sqlserver.py""")
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() server.Kill()
            Assert.True(WaitFor(Function() Connects(SqlServerPort)), "the SQL Server stand-in did not start")
        End If
        Return SqlServerPort
    End Function

    Private Function Connects(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ' Makes a database holding a row of text through the program's own sqlcmd call.
    Public Sub MakeDatabase(name As String, rowText As String)
        WriteFile(Path.GetFullPath("make.sql"), $"CREATE DATABASE [{name}]" & vbLf & "GO" & vbLf & $"USE [{name}]" & vbLf &
                  "CREATE TABLE items (name TEXT);" & vbLf & $"INSERT INTO items VALUES ('{rowText}');")
        Module1.RunSQLQueryViaCmd(Path.GetFullPath("make.sql"))
    End Sub

    ' How often text stands in a database file (a SQLite file keeps short rows as plain text).
    Public Function CountIn(filePath As String, text As String) As Integer
        Dim content = System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(filePath))
        Return (content.Length - content.Replace(text, "").Length) \ text.Length
    End Function

    Public Function DatabaseFile(name As String) As String
        Return Path.Combine(Environment.GetEnvironmentVariable("SQLSTUB_DATA"), name & ".db")
    End Function

    ' Calls one of Module1's private steps, as StartInstall calls it.
    Public Function CallStep(name As String) As Object
        Return GetType(Module1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Function

    ' Waits while this thread's messages are handled; False when a minute passes first.
    Public Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.Now.AddMinutes(1)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Function OpenForms() As List(Of Form)
        Try
            Return Application.OpenForms.Cast(Of Form)().ToList()
        Catch ex As InvalidOperationException ' a form opened or closed on another thread meanwhile
            Return New List(Of Form)
        End Try
    End Function

    Public Function BoxText(box As Form) As String
        Return CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
    End Function

    ' Waits for a message box whose text starts with text; nothing answers a box under Xvfb, so the test does.
    Public Function WaitForBox(text As String) As Form
        Dim box As Form = Nothing
        Assert.True(WaitFor(Function()
                                box = OpenForms().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso
                                                                     Not Answered.Contains(f) AndAlso BoxText(f).StartsWith(text))
                                Return box IsNot Nothing
                            End Function), "no message box: " & text)
        Return box
    End Function

    Public Sub Answer(box As Form, result As DialogResult)
        Answered.Add(box)
        box.Invoke(Sub() box.DialogResult = result)
    End Sub

    ' Mono posts the forms' asynchronous work (BackgroundWorker progress among it) to the thread that first
    ' used Windows Forms; so that thread is made as this module starts, before any form, and runs each start.
    Private Function StartUiThread() As Concurrent.BlockingCollection(Of Action)
        Dim work As New Concurrent.BlockingCollection(Of Action)
        Dim ready As New ManualResetEventSlim()
        Dim ui As New Thread(Sub()
                                 SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                 ready.Set()
                                 For Each action In work.GetConsumingEnumerable()
                                     action()
                                 Next
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.Wait()
        Return work
    End Function

    ' Runs the program's own start (My.Application) on that thread; returns the window it shows.
    Public Function StartProgram() As FRM_UPDATE
        UiWork.Add(Sub() GetType(FRM_UPDATE).Assembly.EntryPoint.Invoke(Nothing, {New String() {}}))
        Dim window As FRM_UPDATE = Nothing
        Assert.True(WaitFor(Function()
                                window = OpenForms().OfType(Of FRM_UPDATE)().FirstOrDefault(Function(f) f.Visible)
                                Return window IsNot Nothing
                            End Function), "the program showed no window")
        Return window
    End Function

    Public Sub CloseProgram(window As FRM_UPDATE)
        window.Invoke(Sub() window.Close())
    End Sub

    ' The tests' own program, run by a test in the working folder it prepared: the update through the Update
    ' button, to the success message and the End that follows it, which ends this process and no test run.
    Public Sub Main()
        Dim window = StartProgram()
        Answer(WaitForBox("يوجد تحديث متوفر"), DialogResult.Yes)
        Assert.True(WaitFor(Function() window.B_UPDATE.Enabled))
        window.Invoke(Sub() window.B_UPDATE.PerformClick())
        Answer(WaitForBox("Files copied successfully."), DialogResult.OK)
        Dim success = WaitForBox("اكتمل التحديث بنجاح!")
        Assert.True(WaitFor(Function() window.ProgressBarUpdate.Value = 100))
        Assert.Equal("اكتمل التحديث بنجاح!", window.LabelStatus.Text)
        Console.WriteLine("Progress shown: " & window.ProgressBarUpdate.Value)
        Answer(success, DialogResult.OK)
        Thread.Sleep(TimeSpan.FromMinutes(1))
        Environment.Exit(1) ' the updater did not end
    End Sub
End Module
