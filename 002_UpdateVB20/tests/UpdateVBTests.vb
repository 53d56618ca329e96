''' <summary>
''' Tests the credentialed overload of the update control against the local test server, which here
''' demands Basic authentication as user with password secret for update.exe alone, while
''' version.txt stays anonymous. A check compares the current version with the served 2.0. A
''' download must send matching credentials, and after a click and one direct timer_tick call the
''' test waits for the fake update's marker file. A wrong password must give an error message box
''' and leave no update.exe beside the program.
''' </summary>
Public Class UpdateVBTests
    Inherits ControlTests

    Public Sub New()
        server.User = "user"
        server.Password = "secret"
    End Sub

    Private Sub Check(currentVersion As String, password As String, showUI As Boolean)
        updater.checkforupdate(server.Url & "version.txt", currentVersion, server.Url & "update.exe", "user", password, showUI)
    End Sub

    <Fact>
    Public Sub LoadHidesButtonAndProgress()
        Assert.False(Part("btn_download").Visible)
        Assert.False(Part("progress").Visible)
    End Sub

    <Fact>
    Public Sub CheckShowsButtonOnlyForAnotherVersion()
        Check("2.0", "secret", False)
        Assert.False(Part("btn_download").Visible)
        Check("1.0", "secret", False)
        Assert.True(Part("btn_download").Visible)
    End Sub

    <Fact>
    Public Sub FiveArgumentFormChecksAndDownloadsWithUserAlone()
        ' The five-argument call passes no password, so the server is set to expect an empty one
        ' for the download to be accepted.
        server.Password = ""
        updater.checkforupdate(server.Url & "version.txt", "2.0", server.Url & "update.exe", "user", False)
        Assert.False(Part("btn_download").Visible)
        updater.checkforupdate(server.Url & "version.txt", "1.0", server.Url & "update.exe", "user", False)
        Assert.Null(ClickDownload())
        updater.timer_tick(updater.timer, EventArgs.Empty)
        Assert.True(TestServer.UpdateRan())
    End Sub

    <Fact>
    Public Sub CheckReportsUnreachableVersionFile()
        Dim message = TestServer.MessageOf(Sub() updater.checkforupdate(server.Url & "missing.txt", "1.0", server.Url & "update.exe", "user", "secret", False))
        Assert.StartsWith("Error with Updater, ", message)
        Assert.False(Part("btn_download").Visible)
    End Sub

    <Fact>
    Public Sub ClickDownloadsWithCredentialsAndRunsUpdate()
        Check("1.0", "secret", True)
        Assert.Null(ClickDownload())
        updater.timer_tick(updater.timer, EventArgs.Empty)
        Assert.Equal(1000, CType(Part("progress"), ProgressBar).Value)
        Assert.True(TestServer.UpdateRan())
    End Sub

    <Fact>
    Public Sub ClickReportsWrongPassword()
        Check("1.0", "wrong", False)
        Dim message = ClickDownload()
        Assert.StartsWith("Error with Downloading Update, ", message)
        Assert.False(IO.File.Exists(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update.exe")))
    End Sub
End Class
