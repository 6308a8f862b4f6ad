Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Data.SqlClient

''' <summary>
''' Holds all update state in module-level fields that every method shares. Check must run before
''' StartInstallInBackground, because Check sets the worker's reporting flag and attaches its
''' handlers. Without them, RunWorkerAsync has no DoWork to run and ReportProgress throws
''' InvalidOperationException.
''' </summary>
Module Module1
    ''' <summary>
    ''' Current step name and percentage. Steps running on the worker, a pool thread or the UI
    ''' thread write them, and ProgressChanged and installWorker_ProgressChanged read them. Each
    ''' step sets both fields before reporting.
    ''' </summary>
    Public AC_NAME As String
    Public AC_PROGRESS As Integer

    ''' <summary>
    ''' These settings stay Nothing until GetVariables reads Info.txt, and Check calls GetVariables
    ''' only when Latest_Version is higher. url is different: Check fills it from Update.txt.
    ''' </summary>
    Private connectionString As String
    Private url As String
    Private Speedoo_Location As String
    Private destinationPath As String
    Private Compress_Location As String
    Private Db_Location As String
    Private DATABASE_NAME As String
    ''' <summary>
    ''' Full paths of the three SQL scripts. GetVariables builds them from Speedoo_Location and
    ''' ExecuteQueriesWithRetry runs them.
    ''' </summary>
    Private sqlttt As String
    Private sqlvvv As String
    Private sqlcheck As String
    ''' <summary>
    ''' Host pinged before the download starts. This default stands unless Info.txt has a Ping_Host
    ''' line.
    ''' </summary>
    Private Ping_Host As String = "www.google.com"


    Private appName As String ' اسم البرنامج
    Private Latest_Version As String ' أحدث إصدار
    Private Current_Version As String ' الإصدار الحالي (يقرؤه البرنامج)
    ''' <summary>
    ''' The one instance is created with the module and reused. Its handlers are attached by
    ''' AddHandler in Check, not through Handles clauses.
    ''' </summary>
    Public WithEvents InstallWorker As New BackgroundWorker ' هذا هو العامل الخلفي

    ''' <summary>
    ''' A second RunWorkerAsync while the worker is running would throw InvalidOperationException,
    ''' so calls made during an install are ignored.
    ''' </summary>
    Public Sub StartInstallInBackground()
        If Not InstallWorker.IsBusy Then
            InstallWorker.RunWorkerAsync()
        End If
    End Sub


    ''' <summary>
    ''' Reads Update.txt, compares the versions and, when a newer one exists, loads Info.txt and
    ''' starts the download. Every path returns False, so the result does not tell the caller
    ''' whether an update was found; the outcome shows through FRM_UPDATE instead.
    ''' </summary>
    Public Function Check() ' دالة للتحقق من التحديثات

        ' ضبط خصائص العامل الخلفي
        InstallWorker.WorkerReportsProgress = True
        InstallWorker.WorkerSupportsCancellation = True

        ' ربط الأحداث
        AddHandler InstallWorker.DoWork, AddressOf installWorker_DoWork
        AddHandler InstallWorker.ProgressChanged, AddressOf installWorker_ProgressChanged
        AddHandler InstallWorker.RunWorkerCompleted, AddressOf installWorker_RunWorkerCompleted

        ' Fixed settings file of key=value lines; keys other than the four below are ignored.
        Dim filePath As String = "C:\MySettingRESTAURANT\Update\Update.txt"

        ' The update button stays disabled until the user accepts the download prompt. That sets
        ' progress 18, which lets ProgressChanged enable the button.
        FRM_UPDATE.B_UPDATE.Enabled = False

        FRM_UPDATE.Opacity = 0

        If File.Exists(filePath) Then
            Dim lines As String() = File.ReadAllLines(filePath)

            For Each line As String In lines
                line = line.Trim()

                ' التحقق من وجود "=" لتجنب الأخطاء
                If line.Contains("=") Then
                    ' Splits on the first "=", so a value may itself contain "=": "a=b=c" gives
                    ' key "a" and value "b=c". If a key appears twice, the later line wins.
                    Dim key As String = line.Substring(0, line.IndexOf("=")).Trim() ' استخراج المفتاح (قبل "=")
                    Dim value As String = line.Substring(line.IndexOf("=") + 1).Trim() ' استخراج القيمة (بعد "=")

                    ' التحقق من المفتاح وتعيين القيمة
                    Select Case key
                        Case "url"
                            url = value
                        Case "appName"
                            appName = value
                        Case "Latest_Version"
                            Latest_Version = value
                        Case "Current_Version"
                            Current_Version = value
                    End Select
                End If
            Next
        Else
            MessageBox.Show("File does not exist.") ' إذا لم يوجد الملف
            Return False
        End If
        ' Both version keys must be present, since a missing one leaves its field Nothing and the
        ' Split below then throws.
        FRM_UPDATE.TXT_VIRSION.Text = Latest_Version

        ' تقسيم الإصدارات إلى أرقام
        Dim currentVersionParts As String() = Current_Version.Split(".")
        Dim latestVersionParts As String() = Latest_Version.Split(".")

        ' مقارنة كل جزء على حدة
        For i As Integer = 0 To Math.Min(currentVersionParts.Length, latestVersionParts.Length) - 1
            Dim currentPart As Integer = Integer.Parse(currentVersionParts(i))
            Dim latestPart As Integer = Integer.Parse(latestVersionParts(i))

            If currentPart < latestPart Then
                ' The download needs destinationPath and the ping needs Ping_Host, both from
                ' Info.txt, so GetVariables must run first.
                GetVariables()
                Return CheckInternetConnection() ' يوجد تحديث
            End If
            If currentPart > latestPart Then Exit For ' the current version is ahead in this part: nothing newer
        Next

        Return False

    End Function

    ''' <summary>
    ''' Loads paths, the connection string and the database name from Info.txt, parsing lines the
    ''' same way Check does. It reports progress 5 on the calling thread. If the file is missing it
    ''' only shows a message and leaves the fields unchanged. It always returns False.
    ''' </summary>
    Public Function GetVariables()
        AC_NAME = "GetVarible..." ' تغيير الاسم الحالي
        AC_PROGRESS = 5 ' تغيير مقدار التقدم
        ProgressChanged() ' تحديث واجهة المستخدم

        Console.WriteLine("GetVarible...")
        Dim filePath As String = "C:\MySettingRESTAURANT\Update\Info.txt"

        If File.Exists(filePath) Then
            Dim lines As String() = File.ReadAllLines(filePath)

            For Each line As String In lines
                line = line.Trim()

                ' التحقق من وجود "=" لتجنب الأخطاء
                If line.Contains("=") Then
                    Dim key As String = line.Substring(0, line.IndexOf("=")).Trim() ' استخراج المفتاح (قبل "=")
                    Dim value As String = line.Substring(line.IndexOf("=") + 1).Trim() ' استخراج القيمة (بعد "=")

                    ' التحقق من المفتاح وتعيين القيمة
                    Select Case key
                        Case "ConnectionString"
                            connectionString = value
                        Case "Speedoo_Location"
                            Speedoo_Location = value
                        Case "destinationPath"
                            destinationPath = value
                        Case "Compress_Location"
                            Compress_Location = value
                        Case "Db_Location"
                            Db_Location = value
                        Case "DATABASE_NAME"
                            DATABASE_NAME = value
                        Case "Ping_Host"
                            Ping_Host = value
                    End Select
                End If
            Next
            ' Built only when Info.txt exists. For example, Speedoo_Location "D:" gives
            ' "D:\MySettingRESTAURANT\DATA\sqlttt.sql".
            sqlttt = Speedoo_Location & "\MySettingRESTAURANT\DATA\sqlttt.sql"
            sqlvvv = Speedoo_Location & "\MySettingRESTAURANT\DATA\sqlvvv.sql"
            sqlcheck = Speedoo_Location & "\MySettingRESTAURANT\DATA\sqlcheck.sql"
        Else
            MessageBox.Show("File does not exist.") ' إذا لم يوجد الملف
        End If

        Return False
    End Function
    ''' <summary>
    ''' Pings Ping_Host and, if Send returns without throwing, starts DownloadUpdate without
    ''' awaiting it. This method therefore returns False at once while the download runs on a pool
    ''' thread. If Send throws, for example when the host cannot be resolved, the error is shown
    ''' here. A reply with a failure status does not throw, and since the status is not read it
    ''' still leads to the download.
    ''' </summary>
    Public Function CheckInternetConnection()


        Try
            ' تهيئة الاسم والتقدم
            AC_NAME = "CheckInternetConnection..." ' تغيير الاسم الحالي
            AC_PROGRESS = 10 ' تغيير مقدار التقدم
            ProgressChanged() ' تحديث واجهة المستخدم

            Using ping As New Ping()
                ping.Send(Ping_Host) ' محاولة الاتصال بموقع خارجي

                ' The returned task is discarded; errors inside it are caught and shown within
                ' DownloadUpdate.
                DownloadUpdate()
            End Using
        Catch ex As Exception
            MessageBox.Show("Error checking internet connection: " & ex.Message)
            Return False ' افترض عدم وجود اتصال بالإنترنت في حالة حدوث خطأ
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Downloads the package at url into destinationPath on a pool thread, then asks the user to
    ''' install. The progress update to 15 runs on the caller's thread, before Task.Run.
    ''' </summary>
    Public Function DownloadUpdate() As Task(Of Boolean) ' دالة لتحميل التحديث
        AC_NAME = "DownloadUpdate..." ' تغيير الاسم الحالي
        AC_PROGRESS = 15 ' تغيير مقدار التقدم
        ProgressChanged() ' تحديث واجهة المستخدم

        Return Task.Run(Async Function()
                            Try
                                ' The target folder must exist before FileStream can create the
                                ' file in it.
                                Dim directoryPath As String = Path.GetDirectoryName(destinationPath)
                                If Not Directory.Exists(directoryPath) Then
                                    Directory.CreateDirectory(directoryPath)
                                End If

                                ' Called outside the retry loop, so a failed size request is not
                                ' retried; it falls to the outer Catch and returns False. If the
                                ' server sends no Content-Length the size is 0, and any existing
                                ' file then counts as complete.
                                Dim updateFileSize As Long = Await GetFileSizeFromUrl(url)
                                ' A local file at least as large as the remote size is taken as
                                ' already downloaded and the transfer is skipped. For example,
                                ' local 10,485,760 bytes against remote 10,485,760 skips it.
                                If File.Exists(destinationPath) Then
                                    Dim localFileInfo As New FileInfo(destinationPath)
                                    If localFileInfo.Length >= updateFileSize Then
                                        ' On Yes the task result is True. If the user declines,
                                        ' End terminates the whole application at once, from this
                                        ' pool thread.
                                        If ShowUpdateDialog() Then
                                            Return True
                                        Else
                                            End
                                        End If
                                    End If
                                End If

                                ' Up to five attempts. Failures before the last are swallowed, and
                                ' the next attempt starts at once with no delay.
                                Dim maxRetries As Integer = 5

                                Using httpClient As New HttpClient()
                                    httpClient.Timeout = TimeSpan.FromMinutes(10)

                                    For retryCount As Integer = 0 To maxRetries - 1
                                        Try
                                            ' ResponseHeadersRead returns as soon as the headers
                                            ' arrive, so the body is streamed straight to disk
                                            ' rather than buffered in memory.
                                            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                                            response.EnsureSuccessStatusCode()

                                            ' FileMode.Create truncates, so each retry overwrites
                                            ' any partial file from the previous attempt.
                                            ' FileShare.None keeps other handles out during the
                                            ' write.
                                            Using streamToWriteTo As New FileStream(destinationPath, FileMode.Create, FileAccess.Write, FileShare.None)
                                                Await response.Content.CopyToAsync(streamToWriteTo)
                                            End Using

                                            Dim downloadedFileInfo As New FileInfo(destinationPath)
                                            ' Same size rule as above. A shorter file throws
                                            ' IOException, which the Catch below treats like any
                                            ' other failed attempt.
                                            If downloadedFileInfo.Length >= updateFileSize Then
                                                If ShowUpdateDialog() Then
                                                    Return True
                                                Else
                                                    End
                                                End If
                                            Else
                                                Throw New IOException("The download ended early.")
                                            End If
                                        Catch ex As Exception
                                            ' Only the fifth failure (retryCount 4) is reported,
                                            ' and the message names only that last exception.
                                            If retryCount = maxRetries - 1 Then
                                                MessageBox.Show("THERE IS A PROBLEM ON DOWNLOAD, PLEASE CHECK: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                Return False
                                            End If
                                        End Try
                                    Next
                                End Using
                            Catch ex As Exception
                                MessageBox.Show("THERE IS A PROBLEM ON DOWNLOAD, PLEASE CHECK: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return False
                            End Try

                            Return False
                        End Function)
    End Function

    ''' <summary>
    ''' Asks the user on whichever thread calls it, here the pool thread. On Yes it sets progress
    ''' 18, which makes ProgressChanged enable the update button. The final 0 passes no
    ''' MessageBoxOptions.
    ''' </summary>
    Private Function ShowUpdateDialog() As Boolean ' عرض مربع حوار التحديث
        Dim Result As DialogResult = MessageBox.Show("يوجد تحديث متوفر هل تريد التحديث؟", "يوجد تحديث", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0)

        If Result = DialogResult.Yes Then
            AC_NAME = "DownloadFinished..." ' تغيير الاسم الحالي
            AC_PROGRESS = 18 ' تغيير مقدار التقدم
            ProgressChanged() ' تحديث واجهة المستخدم
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Kills every process whose name equals appName (a process name has no ".exe"). It waits for
    ''' each to exit so that each has ended before the next step, then calls KillProcess. An
    ''' exception stops the loop and skips KillProcess, but it is only shown, so StartInstall
    ''' carries on. Always returns False.
    ''' </summary>
    Private Function CloseApplication()
        Console.WriteLine("CloseApplication...")
        Try
            ' البحث عن العمليات التي تحمل اسم appName
            Dim processes() As Process = Process.GetProcessesByName(appName)
            If processes.Length > 0 Then
                For Each proc As Process In processes
                    proc.Kill() ' إغلاق العملية
                    proc.WaitForExit() ' الانتظار حتى تنتهي
                Next
            End If
            KillProcess()
        Catch ex As Exception
            MessageBox.Show("Error while trying to close the application: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Ends processes with the fixed names below. On Error Resume Next makes any failing statement,
    ''' such as access denied on Kill, continue with the next one, so this never throws to
    ''' CloseApplication. None of these kills is awaited.
    ''' </summary>
    Public Sub KillProcess()

        On Error Resume Next
        Dim processlist() As Process
        processlist = System.Diagnostics.Process.GetProcesses
        For Each clsprocess As Process In processlist
            ' ProcessName has no ".exe" and is compared with = exactly as written.
            If clsprocess.ProcessName = "alrirex" Then
                clsprocess.Kill()
            End If
            If clsprocess.ProcessName = "NewOrders" Then
                clsprocess.Kill()
            End If
        Next

        Dim processes As Process() = Process.GetProcessesByName("RuntimeBroker")

        For Each proc As Process In processes
            proc.Kill()
            Console.WriteLine("تم إيقاف Runtime Broker بنجاح.")
        Next


        Dim pname As Process() = Process.GetProcessesByName("Spedo_resturants")

        If pname.Length > 0 Then
            ' Each array is a snapshot taken before any kill, so the loop direction does not
            ' change which processes are reached.
            For i As Integer = pname.Length - 1 To 0 Step -1
                pname(i).Kill()

            Next
        End If

        Dim ppname As Process() = Process.GetProcessesByName("app-win")
        If ppname.Length > 0 Then
            For i As Integer = ppname.Length - 1 To 0 Step -1
                ppname(i).Kill()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread from installWorker_DoWork. Steps run strictly in order: close
    ''' processes, zip the install folder, back up the database, set permissions (which in turn
    ''' extracts, copies and runs SQL), then clean up. An exception from any step stops all later
    ''' steps and is shown here rather than passed to the worker.
    ''' </summary>
    Private Function StartInstall()
        Try
            AC_NAME = "StartInstall..." ' تغيير الاسم الحالي
            AC_PROGRESS = 20 ' تغيير مقدار التقدم
            ' ReportProgress posts to the UI thread, and the handler reads AC_NAME and AC_PROGRESS
            ' rather than the passed percentage. The label therefore shows whatever the fields
            ' hold when the handler actually runs.
            InstallWorker.ReportProgress(AC_PROGRESS)
            Console.WriteLine("StartInstall...")

            AC_NAME = "CloseApplication..." ' تغيير الاسم الحالي
            AC_PROGRESS = 25 ' تغيير مقدار التقدم
            InstallWorker.ReportProgress(AC_PROGRESS)
            CloseApplication()

            AC_NAME = "CompressFolder..." ' تغيير الاسم الحالي
            AC_PROGRESS = 30 ' تغيير مقدار التقدم
            InstallWorker.ReportProgress(AC_PROGRESS)
            ' CompressFolder rethrows on failure, so a failed zip stops the install before the
            ' database backup and the file copy.
            CompressFolder()

            AC_NAME = "BackpDatabase..." ' تغيير الاسم الحالي
            AC_PROGRESS = 40 ' تغيير مقدار التقدم
            InstallWorker.ReportProgress(AC_PROGRESS)
            ' Wait blocks the worker until the backup task finishes. The task catches its own
            ' errors, so a failed backup does not stop the install.
            BackupDatabase().Wait()

            AC_NAME = "SetFolderPermissions..." ' تغيير الاسم الحالي
            AC_PROGRESS = 50 ' تغيير مقدار التقدم
            InstallWorker.ReportProgress(AC_PROGRESS)
            SetFolderPermissions()

            ' Reached only when the update did not end the process with End, meaning some step
            ' inside SetFolderPermissions failed.
            DeleteLocal()
        Catch ex As Exception
            MessageBox.Show("THERE IS PROBLEM WITH CODE " & ex.Message)
            Return False
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Zips the contents of sourceFolder, not the folder itself ('{0}\*'), through PowerShell
    ''' Compress-Archive run via cmd; -Force overwrites an existing zip. Paths must not contain a
    ''' single quote, because they sit inside single-quoted PowerShell strings.
    ''' </summary>
    Public Sub ZIP_FILE(sourceFolder As String, destinationZip As String)

        Dim compressCommand As String = String.Format("powershell.exe -Command ""Compress-Archive -Path '{0}\*' -DestinationPath '{1}' -Force""", sourceFolder, destinationZip)

        Try
            Dim process As New Process()
            process.StartInfo.FileName = "cmd.exe"
            process.StartInfo.Arguments = String.Format("/c {0}", compressCommand)
            process.StartInfo.RedirectStandardOutput = True
            process.StartInfo.RedirectStandardError = True
            process.StartInfo.UseShellExecute = False
            process.StartInfo.CreateNoWindow = True

            process.Start()

            ' Any text on standard error counts as failure, whatever the exit code, and the exit
            ' code itself is not checked.
            Dim output As String = process.StandardOutput.ReadToEnd()
            Dim errorOutput As String = process.StandardError.ReadToEnd()
            process.WaitForExit()

            If String.IsNullOrEmpty(errorOutput) Then
                Console.WriteLine("ZIP archive created successfully.")
            Else
                Throw New IOException("Error creating ZIP archive: " & errorOutput)
            End If
        Catch ex As Exception
            Console.WriteLine("An error occurred: " & ex.Message)
            ' Rethrows after logging, so CompressFolder and then StartInstall see the failure.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure Compress_Location exists, then zips Speedoo_Location into it under a timestamped
    ''' name. Always returns False when it does not throw.
    ''' </summary>
    Private Function CompressFolder()

        Console.WriteLine("CompressFolder...")
        If Not Directory.Exists(Compress_Location) Then
            Directory.CreateDirectory(Compress_Location)
        End If

        ' Produces "SPEEDOO_REST_yyyy-MM-dd_HH-mm-ss.zip" from local time at one-second
        ' resolution. Two runs in the same second target the same name, and -Force overwrites.
        Dim zipFileName As String = "SPEEDOO_REST_" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".zip"

        Dim zipFilePath As String = Path.Combine(Compress_Location, zipFileName)

        Try
            ZIP_FILE(Speedoo_Location, zipFilePath)
        Catch ex As Exception
            MsgBox("An error occurred: 0002111 " & ex.Message, MsgBoxStyle.Critical, "Error")
            Throw
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns a Task that backs up DATABASE_NAME through connectionString to a timestamped .bak
    ''' under Db_Location. Errors are shown and swallowed, and the task result is always False.
    ''' </summary>
    Private Function BackupDatabase()
        Console.WriteLine("BackpDatabase...")
        Return Task.Run(Function()

                            ' The folder is created locally, while BACKUP writes to the path as
                            ' the SQL Server instance sees it; the two match only when the server
                            ' runs on this machine.
                            If Not Directory.Exists(Db_Location) Then
                                Directory.CreateDirectory(Db_Location)
                            End If

                            Try
                                Using connection As New SqlConnection(connectionString)
                                    If connection.State = ConnectionState.Closed Then
                                        connection.Open()
                                    End If
                                    ' T-SQL BACKUP accepts variables for both the database name
                                    ' and the disk path, so both can be passed as parameters
                                    ' instead of being joined into the text.
                                    Dim backupSql As String = "USE [master];BACKUP  DATABASE @DatabaseName " &
                                                                   "To DISK = @BackupPath"
                                    Using command As New SqlCommand(backupSql, connection)
                                        command.Parameters.AddWithValue("@DatabaseName", DATABASE_NAME)
                                        command.Parameters.AddWithValue("@BackupPath", Db_Location & "\SPEEDOO_REST_" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".bak")
                                        command.ExecuteNonQuery()
                                    End Using
                                    If connection.State = ConnectionState.Open Then
                                        connection.Close()
                                    End If
                                End Using
                            Catch ex As Exception
                                MsgBox("An error occurred: 000066 " & ex.Message, MsgBoxStyle.Critical, "Error")
                            End Try
                            Return False
                        End Function)
    End Function
    ''' <summary>
    ''' Removes subdirectories of Compress_Location whose names contain "SPEEDOO-REST" (with a
    ''' hyphen), using rmdir /S /Q to delete each tree without prompting. Only directories match, so
    ''' the .zip files CompressFolder writes there are left alone. Output is read but not checked,
    ''' errors are only shown, and the result is always True.
    ''' </summary>
    Private Function DeleteLocal()
        Console.WriteLine("DeleteLocale...")
        Try

            If Directory.Exists(Compress_Location) Then

                Dim directories() As String = Directory.GetDirectories(Compress_Location, "*SPEEDOO-REST*")

                If directories.Length > 0 Then
                    For Each dir As String In directories
                        Dim command As String = String.Format("rmdir /S /Q ""{0}""", dir)

                        Dim process As New Process()
                        process.StartInfo.FileName = "cmd.exe"
                        process.StartInfo.Arguments = "/C " & command
                        process.StartInfo.UseShellExecute = False
                        process.StartInfo.RedirectStandardOutput = True
                        process.StartInfo.RedirectStandardError = True
                        process.StartInfo.CreateNoWindow = True
                        process.Start()

                        process.WaitForExit()
                        Dim output As String = process.StandardOutput.ReadToEnd()
                        Dim errorOutput As String = process.StandardError.ReadToEnd()
                    Next
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("An error occurred during deletion: " & ex.Message)
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Grants the current Windows user (domain\name) full control (F) on Speedoo_Location. The
    ''' grant is inherited by files (OI) and subfolders (CI), and /T applies it to the existing
    ''' contents. Exit code 0 continues to ExtractAndCopyData; any other code stops the chain with a
    ''' message.
    ''' </summary>
    Private Function SetFolderPermissions()
        Console.WriteLine("SetFolderPermissions...")

        Dim command As String = String.Format("icacls ""{0}"" /grant ""{1}\{2}:(OI)(CI)F"" /T", Speedoo_Location, Environment.UserDomainName, Environment.UserName)

        Try
            Dim process As New Process()
            process.StartInfo.FileName = "cmd.exe"
            process.StartInfo.Arguments = "/C " & command
            ' runas with UseShellExecute True asks Windows for elevation. If the user refuses the
            ' prompt, Start throws and the Catch below shows the error, so nothing is extracted.
            ' WindowStyle Hidden keeps the console out of sight.
            process.StartInfo.Verb = "runas"
            process.StartInfo.UseShellExecute = True
            process.StartInfo.CreateNoWindow = True
            process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            process.Start()
            process.WaitForExit()

            If process.ExitCode = 0 Then
                ExtractAndCopyData()
            Else
                MessageBox.Show("Failed to set permissions. Exit code: " & process.ExitCode)
            End If
        Catch ex As Exception
            MsgBox("An error occurred while setting permissions: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Extracts the downloaded zip to a fixed temporary folder and copies its top-level folder over
    ''' Speedoo_Location. It then deletes the temp folder and the zip, runs the SQL scripts and ends
    ''' the application. Each failure returns False with a message and leaves the remaining steps
    ''' undone.
    ''' </summary>
    Private Function ExtractAndCopyData() As Boolean
        AC_NAME = "ExtractAndCopyData..." ' تغيير الاسم الحالي
        AC_PROGRESS = 60 ' تغيير مقدار التقدم
        InstallWorker.ReportProgress(AC_PROGRESS)
        Console.WriteLine("ExtractAndCopyData...")

        Try
            Dim zipFilePath As String = destinationPath ' المسار إلى ملف ZIP بعد التحميل
            Dim destinationFolder As String = Speedoo_Location & "\"
            Dim tempExtractPath As String = "C:\MySettingRESTAURANT\Update\Update_Exe\TempExtract" ' المسار المؤقت للاستخراج

            If Not Directory.Exists(tempExtractPath) Then
                Directory.CreateDirectory(tempExtractPath)
            End If

            ' استخدام tar لفك الضغط
            Dim extractProcessInfo As New ProcessStartInfo()
            ' استخدام cmd.exe لتشغيل الأوامر
            extractProcessInfo.FileName = "cmd.exe"

            ' استخدام "tar" مباشرة بدون تحديد مسار (باستخدام الـ PATH الافتراضي)
            extractProcessInfo.Arguments = $"/c """"tar"" -xf ""{zipFilePath}"" -C ""{tempExtractPath}"""""

            extractProcessInfo.RedirectStandardOutput = True
            extractProcessInfo.RedirectStandardError = True
            extractProcessInfo.UseShellExecute = False
            extractProcessInfo.CreateNoWindow = True

            ' cmd /c strips the outermost pair of quotes when the line starts with one, leaving
            ' "tar" -xf "zip" -C "temp", so paths with spaces stay intact.
            Using extractProcess As Process = Process.Start(extractProcessInfo)

                ' ExitCode below is valid only after WaitForExit has returned.
                extractProcess.WaitForExit()

                ' قراءة الأخطاء والرسائل من العملية
                Dim output As String = extractProcess.StandardOutput.ReadToEnd()
                Dim errors As String = extractProcess.StandardError.ReadToEnd()

                If extractProcess.ExitCode <> 0 Then
                    MessageBox.Show("Error extracting file: " & errors)
                    Return False
                End If
            End Using
            ' Fixed five-second pause before the copy step begins.
            Thread.Sleep(5000)

            AC_NAME = "Copy files ..." ' تغيير الاسم الحالي
            AC_PROGRESS = 70 ' تغيير مقدار التقدم
            InstallWorker.ReportProgress(AC_PROGRESS)

            ' Takes the first subdirectory of TempExtract: the zip must hold one top-level folder,
            ' whose contents become Speedoo_Location. Loose files at the zip root are not copied.
            Dim innerDirectory As String = Directory.GetDirectories(tempExtractPath).FirstOrDefault()

            If innerDirectory IsNot Nothing Then
                If Not Directory.Exists(destinationFolder) Then
                    Directory.CreateDirectory(destinationFolder)
                End If

                ' بناء أمر robocopy
                Dim robocopyArgs As String = $"/C robocopy ""{innerDirectory}"" ""{Speedoo_Location}"" /E /R:0 /W:1"
                Dim startInfo As New ProcessStartInfo() With {
                    .FileName = "cmd.exe",
                    .Arguments = robocopyArgs,
                    .Verb = "runas", ' تشغيل كـ مسؤول
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }

                Try
                    Using process As Process = Process.Start(startInfo)
                        Dim output As String = process.StandardOutput.ReadToEnd()
                        Dim errors As String = process.StandardError.ReadToEnd()

                        ' cmd /C exits with robocopy's own code, so the ExitCode below is
                        ' robocopy's. For example, 1 means files were copied and 3 means files
                        ' were copied and extra files exist at the destination; both pass.
                        process.WaitForExit()

                        ' تحسين إخراج الأخطاء
                        Console.WriteLine("Copy Output: " & output)

                        If process.ExitCode >= 8 Then ' robocopy: below 8 is success, 8 and above a failure
                            Console.WriteLine("Error copying files: " & errors)
                            Return False
                        Else
                            MessageBox.Show("Files copied successfully.")
                        End If
                    End Using
                Catch ex As Exception
                    MessageBox.Show("Error starting process as administrator: " & ex.Message)
                    Return False
                End Try
            Else
                MessageBox.Show("No inner directory found in TempExtract.")
                Return False
            End If

            Console.WriteLine(zipFilePath)
            ' The temp folder and the downloaded zip are removed before the SQL step, so if that
            ' step fails neither remains and a new update needs a new download.
            Directory.Delete(tempExtractPath, True)
            File.Delete(zipFilePath)

            AC_NAME = "Copy ExecuteQueriesWithRetry ..." ' تغيير الاسم الحالي
            AC_PROGRESS = 90 ' تغيير مقدار التقدم
            InstallWorker.ReportProgress(AC_PROGRESS)

            ' Throws if both passes fail. The Catch below then shows the error and returns False,
            ' skipping the success message and End.
            ExecuteQueriesWithRetry()

            AC_NAME = "اكتمل التحديث بنجاح!" ' تغيير الاسم الحالي
            AC_PROGRESS = 100 ' تغيير مقدار التقدم
            InstallWorker.ReportProgress(AC_PROGRESS)
            ' After the message, End terminates the whole application from the worker thread, so
            ' RunWorkerCompleted never runs for a successful install.
            MessageBox.Show("اكتمل التحديث بنجاح!", "تحديث")
            End
            Return True
        Catch ex As Exception
            MessageBox.Show("An error occurred:400 " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs sqlttt and then sqlvvv. If either throws, it runs sqlvvv and sqlcheck, then calls
    ''' itself once with retried True; a failure on that second pass is rethrown. Trace: sqlttt
    ''' fails, then sqlvvv, sqlcheck, sqlttt, sqlvvv run. An error from the two scripts inside the
    ''' Catch is not caught here and propagates at once.
    ''' </summary>
    Public Sub ExecuteQueriesWithRetry(Optional retried As Boolean = False)
        Console.WriteLine("ExecuteQueriesWithRetry...")

        Try
            ' تنفيذ الاستعلام الأول
            RunSQLQueryViaCmd(sqlttt)

            RunSQLQueryViaCmd(sqlvvv)

        Catch ex As Exception
            If retried Then Throw ' the retry failed too
            ' التعامل مع استثناء الاستعلام الأول
            RunSQLQueryViaCmd(sqlvvv)

            RunSQLQueryViaCmd(sqlcheck)
            ExecuteQueriesWithRetry(True) ' إعادة استدعاء الدالة لإعادة محاولة تنفيذ الاستعلامات

        End Try
    End Sub

    ''' <summary>
    ''' Runs one script file with sqlcmd through cmd /C, against the local named instance SALES_DEV
    ''' using SQL authentication. Failure is detected only by the text "error" or "Error" in
    ''' standard output. The exit code is not read, and "ERROR" in capitals would not match.
    ''' </summary>
    Public Sub RunSQLQueryViaCmd(sqlFilePath As String)
        Console.WriteLine("RunSQLQueryViaCmd...")
        Try
            ' إعداد معلومات تشغيل السطر
            Dim startInfo As New ProcessStartInfo() With {
          .FileName = "cmd.exe",
          .Arguments = "/C sqlcmd -S .\SALES_DEV -i """ & sqlFilePath & """ -U sa -P YOUR_SA_PASSWORD",  ' ملف SQL الذي سيتم تنفيذه
          .RedirectStandardInput = False,
          .RedirectStandardOutput = True,
          .UseShellExecute = False,
          .CreateNoWindow = True
      }

            ' بدء عملية تشغيل الأمر
            Dim process As Process = Process.Start(startInfo)

            ' قراءة النتيجة من العملية
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()

            ' التأكد من عدم وجود أخطاء
            If output.Contains("error") Or output.Contains("Error") Then
                Throw New Exception("Error executing SQL query" & output)
            End If

        Catch ex As Exception
            ' Each failure shows its own message here and is then rethrown, so one retry sequence
            ' can show several messages before ExecuteQueriesWithRetry decides.
            MessageBox.Show("Error: " & ex.Message)
            Throw ' إعادة إطلاق الاستثناء إذا حدث خطأ
        End Try
    End Sub
    ''' <summary>
    ''' Sends a GET but returns as soon as the headers arrive; the body is never read and is dropped
    ''' when the client is disposed. A missing Content-Length gives 0. A non-success status throws
    ''' HttpRequestException to DownloadUpdate.
    ''' </summary>
    Private Async Function GetFileSizeFromUrl(url As String) As Task(Of Long)
        Console.WriteLine("GetFileSizeFromUrl...")
        Using httpClient As New HttpClient()
            httpClient.Timeout = TimeSpan.FromSeconds(30)
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
            response.EnsureSuccessStatusCode()
            Return response.Content.Headers.ContentLength.GetValueOrDefault()
        End Using
    End Function

    ''' <summary>
    ''' Runs on the worker's thread. StartInstall catches its own exceptions, so e.Result is set
    ''' only for exceptions that escape it, and RunWorkerCompleted never reads e.Result.
    ''' </summary>
    Private Sub installWorker_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            StartInstall()
        Catch ex As Exception
            e.Result = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the thread that started the worker. e.Error is set only for exceptions leaving
    ''' DoWork, which catches them. e.Cancelled is set only when DoWork sets e.Cancel, which it does
    ''' not. The third message therefore appears whenever the process is still running when the
    ''' worker finishes.
    ''' </summary>
    Private Sub installWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

        If e.Error IsNot Nothing Then
            MessageBox.Show("حدث خطأ: " & e.Error.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf e.Cancelled Then
            MessageBox.Show("تم إلغاء العملية.", "إلغاء", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("تم التحقق بنجاح. ", "تحقق", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Ignores e.ProgressPercentage and reads AC_NAME and AC_PROGRESS instead. A blank name shows
    ''' the waiting text with the bar at 0. Writes go through the FRM_UPDATE default instance.
    ''' </summary>
    Public Sub installWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)

        If AC_NAME.Trim.Length > 0 Then

            FRM_UPDATE.LabelStatus.Text = AC_NAME
            FRM_UPDATE.ProgressBarUpdate.Value = AC_PROGRESS
        Else
            FRM_UPDATE.LabelStatus.Text = "يتم تحميل البيانات .... الرجاء الانتظار"
            FRM_UPDATE.ProgressBarUpdate.Value = 0
        End If

    End Sub

    ''' <summary>
    ''' Updates the form from the shared fields for steps that report without the worker:
    ''' GetVariables, CheckInternetConnection, DownloadUpdate and ShowUpdateDialog.
    ''' </summary>
    Public Sub ProgressChanged() ' دالة لتغيير واجهة المستخدم أثناء التحقق
        Dim frmUpdate As FRM_UPDATE = Application.OpenForms.OfType(Of FRM_UPDATE)().FirstOrDefault()
        If frmUpdate IsNot Nothing AndAlso frmUpdate.InvokeRequired Then ' called on the download's thread: update the window on its own thread
            ' Invoke runs this same method synchronously on the form's thread, and Return keeps
            ' the calling thread from touching controls itself. If no FRM_UPDATE is open, the code
            ' below runs on the current thread.
            frmUpdate.Invoke(New Action(AddressOf ProgressChanged))
            Return
        End If
        If AC_NAME.Trim.Length > 0 Then
            ' Only ShowUpdateDialog sets 18, and only after a Yes, so the button is enabled only
            ' once the user accepts.
            If AC_PROGRESS = 18 Then
                EnableUpdateButton()
            End If
            FRM_UPDATE.LabelStatus.Text = AC_NAME
            FRM_UPDATE.ProgressBarUpdate.Value = AC_PROGRESS
        Else
            FRM_UPDATE.LabelStatus.Text = "يتم تحميل البيانات .... الرجاء الانتظار"
            FRM_UPDATE.ProgressBarUpdate.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no FRM_UPDATE is open.
    ''' </summary>
    Public Sub EnableUpdateButton() ' دالة لتمكين زر التحديث
        Dim frmUpdate As FRM_UPDATE = Application.OpenForms.OfType(Of FRM_UPDATE)().FirstOrDefault()
        If frmUpdate IsNot Nothing Then
            frmUpdate.EnableUpdateButton() ' استخدم الدالة لتمكين الزر
        End If
    End Sub

End Module
