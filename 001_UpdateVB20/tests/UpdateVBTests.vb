''' <summary>
''' Drives the update control on a shown form against the local test server, whose version.txt
''' always reads 2.0. Only a current version other than 2.0 should reveal the download button.
''' Failures are read from the message box that the control shows.
''' </summary>
Public Class UpdateVBTests
    Inherits ControlTests

    ''' <summary>
    ''' Both URLs are built on the server's random port; passing missing.exe as update makes the
    ''' later download get a 404.
    ''' </summary>
    Private Sub Check(currentVersion As String, Optional update As String = "update.exe")
        updater.checkforupdate(server.Url & "version.txt", currentVersion, server.Url & update)
    End Sub

    <Fact>
    Public Sub LoadHidesButtonAndProgress()
        Assert.False(Part("btn_download").Visible)
        Assert.False(Part("progress").Visible)
    End Sub

    <Fact>
    Public Sub CheckShowsButtonOnlyForAnotherVersion()
        Check("2.0")
        Assert.False(Part("btn_download").Visible)
        Check("1.0")
        Assert.True(Part("btn_download").Visible)
    End Sub

    <Fact>
    Public Sub CheckReportsUnreachableVersionFile()
        Dim message = TestServer.MessageOf(Sub() updater.checkforupdate(server.Url & "missing.txt", "1.0", server.Url & "update.exe"))
        Assert.StartsWith("Error with Updater, ", message)
        Assert.False(Part("btn_download").Visible)
    End Sub

    <Fact>
    Public Sub ClickDownloadsAndRunsUpdate()
        Check("1.0")
        Assert.Null(ClickDownload())
        updater.timer_tick()
        Assert.Equal(1000, CType(Part("progress"), ProgressBar).Value)
        Assert.True(TestServer.UpdateRan())
    End Sub

    <Fact>
    Public Sub ClickReportsFailedDownload()
        Check("1.0", "missing.exe")
        Dim message = ClickDownload()
        Assert.StartsWith("Error with Downloading Update, ", message)
    End Sub
End Class
