Imports System.IO

''' <summary>
''' Form that downloads a version text file, compares it with the running version, and on a mismatch
''' offers a button that downloads update.exe into the application folder and launches it.
''' </summary>
Public Class UpdateVB
    Public url As String
    Public timer As New Timer
    Public updatetextfileurlstring As String
    ''' <summary>
    ''' The delegate is stored once so that RemoveHandler and AddHandler in downloadupdate refer to
    ''' the same instance, which keeps repeated downloads from subscribing it to Tick more than
    ''' once.
    ''' </summary>
    Private ReadOnly tickhandler As EventHandler = AddressOf timer_tick


    Private Sub UpdateVB_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Turns off the check that would otherwise throw when controls are accessed from a thread
        ' other than the one that created them.
        CheckForIllegalCrossThreadCalls = False
        ' The button and progress bar stay hidden until checkforupdate finds a version that
        ' differs from the current one.
        btn_download.Visible = False
        progress.Visible = False
    End Sub


    Public Sub checkforupdate(updatetextfileurl As String, currentversion As String, updaterexecutableurl As String)
        '' Checks if version.txtdat and update.exe exist and deletes them
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") = True Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/version.txtdat")
        End If
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") = True Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/update.exe")
        End If
        Try
            '' Downloads the version.txtdat file and checks if it was downloaded
            My.Computer.Network.DownloadFile(updatetextfileurl, My.Application.Info.DirectoryPath & "/version.txtdat")
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") = True Then
                '' Gets the version number in the downloaded version.txtdat file
                Dim sr As StreamReader = New StreamReader(My.Application.Info.DirectoryPath & "/version.txtdat")
                Dim line = sr.ReadToEnd()
                sr.Close()
                ' The comparison is an exact string match after trimming, so a file containing
                ' "1.2" plus a newline matches "1.2". Any difference, older or newer, shows the
                ' button.
                If line.Trim() <> currentversion Then ' checks if the version.txtdat version differs from the current version 
                    url = updaterexecutableurl
                    btn_download.Visible = True
                    AddHandler btn_download.Click, Sub() btn_click() ' starts the btn_click procedure
                Else
                    '' Nothing happens because our current version is the latest version
                End If
            Else
                ' When the file is absent after the download, the whole check is retried with the
                ' same arguments.
                checkforupdate(updatetextfileurl, currentversion, updaterexecutableurl)
            End If
        Catch ex As Exception
            MsgBox("Error with Updater, " & ex.Message)
        End Try

    End Sub
    Public Sub btn_click()
        '' Deletes version.txtdat and update.exe if they exist
        Try
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") = True Then
                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/version.txtdat")
            End If

            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") = True Then
                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/update.exe")
            End If
            ' The button is hidden before the download starts, so it cannot be clicked again while
            ' the update is being fetched.
            btn_download.Visible = False
            progress.Visible = True
            downloadupdate(url) ' downloads update
        Catch ex As Exception
            MsgBox("Error : " & ex.Message)
        End Try
    End Sub

    Public Sub downloadupdate(updaterexecuteableurl As String)
        Try
            ' DownloadFile blocks until the transfer finishes, so the progress animation below
            ' runs only after update.exe is already on disk.
            My.Computer.Network.DownloadFile(updaterexecuteableurl, My.Application.Info.DirectoryPath & "/update.exe")
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") = True Then
                ' The Maximum of 1000 matches the target value that timer_tick fills the bar to.
                timer.Interval = 10
                progress.Maximum = 1000
                timer.Enabled = True
                timer.Start()
                RemoveHandler timer.Tick, tickhandler
                AddHandler timer.Tick, tickhandler 'starts timer_tick procedure if update.exe downloads successfully
            Else
                downloadupdate(updaterexecuteableurl)
            End If
        Catch ex As Exception
            MsgBox("Error with Downloading Update, " & ex.Message)
        End Try
    End Sub

    Public Sub timer_tick()
        Try
            ' The bar is filled from its current value to 1000 within a single tick, so the check
            ' below is always true when the loop completes.
            While progress.Value <> 1000
                progress.Value += 1
            End While

            If progress.Value = 1000 Then
                If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") = True Then
                    ' The timer is stopped right after launching the updater, so update.exe is
                    ' started once per download.
                    Shell(My.Application.Info.DirectoryPath & "/update.exe", AppWinStyle.MinimizedFocus)
                    timer.Stop()
                    timer.Enabled = False
                Else
                    downloadupdate(url)
                End If
            End If

        Catch ex As Exception
            ' An exception whose message contains "not" still launches update.exe and stops the
            ' timer. Any other exception stops the timer and shows its message.
            If ex.Message.Contains("not") Then
                Shell(My.Application.Info.DirectoryPath & "/update.exe", AppWinStyle.MinimizedFocus)
                timer.Stop()
                timer.Enabled = False
            Else
                timer.Stop()
                timer.Enabled = False
                MsgBox("Error with Updater, " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This handler is empty. Download clicks are handled by the lambda that checkforupdate
    ''' attaches.
    ''' </summary>
    Private Sub btn_download_Click(sender As Object, e As EventArgs) Handles btn_download.Click

    End Sub


    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

    End Sub
End Class
