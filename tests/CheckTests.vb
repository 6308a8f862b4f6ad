' Jobs 1 and 2: the program's start, and the check for a newer version.
Public Class CheckTests
    ''' <summary>
    ''' Each test starts in a fresh working folder made current. AC_NAME is cleared first, so a
    ''' later assertion that it is still empty shows GetVariables was never reached.
    ''' </summary>
    Public Sub New()
        NewDriveC()
        Module1.AC_NAME = ""
    End Sub

    <Fact>
    Public Sub StartShowsFrmUpdateWithTheLatestVersion()
        ' The latest and current versions are equal, so the window should show that version with
        ' the Update button disabled, and nothing is downloaded from the url.
        WriteUpdateTxt("http://127.0.0.1:9/package.zip", "3.4.5", "3.4.5")
        Dim window = StartProgram()
        Assert.Equal("3.4.5", window.TXT_VIRSION.Text)
        Assert.False(window.B_UPDATE.Enabled)
        CloseProgram(window)
    End Sub

    <Fact>
    Public Sub NoNewerVersionStopsAfterTheCheck()
        WriteUpdateTxt("http://127.0.0.1:9/package.zip", "1.2.3", "1.2.3")
        ' Check returns False when the latest version is not newer than the current one.
        Assert.False(Module1.Check())
        Assert.Equal("", Module1.AC_NAME) ' GetVariables did not run
    End Sub

    <Fact>
    Public Sub AGreaterEarlierPartIsNoUpdate()
        ' This passes only if the parts are compared as numbers. Both first parts are 1, and 9 is
        ' less than 10, whereas as text "1.9.5" sorts after "1.10.0".
        WriteUpdateTxt("http://127.0.0.1:9/package.zip", "1.9.5", "1.10.0")
        Assert.False(Module1.Check())
        Assert.Equal("", Module1.AC_NAME)
    End Sub

    <Fact>
    Public Sub NoUpdateTxtStopsAfterTheMessage()
        ' as the program starts: no version read yet
        GetType(Module1).GetField("Current_Version", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        ' Check runs on a worker because its message box blocks until the test answers it, and its
        ' result is read only after that.
        Dim check = Task.Run(Function() Module1.Check())
        Answer(WaitForBox("File does not exist."), DialogResult.OK)
        Assert.False(check.Result)
    End Sub
End Class
