Imports System.IO
Public Class UpdateVB
    Public url As String
    Public strUsername As String
    Public strPassword As String
    Public bool_showUI As Boolean
    ''' <summary>
    ''' Drives the progress animation and the launch of the downloaded update; it is only started,
    ''' and given its Tick handler, by downloadupdate.
    ''' </summary>
    Public timer As New Timer
    ''' <summary>
    ''' Not read or written anywhere in this class; the version file URL is passed straight to
    ''' checkforupdate instead.
    ''' </summary>
    Public updatetextfileurlstring As String


    Private Sub UpdateVB_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Turns off the check that makes controls throw when they are touched from a thread other
        ' than the one that created them.
        Control.CheckForIllegalCrossThreadCalls = False
        ' The download button stays hidden until a checkforupdate call finds a differing version,
        ' and the progress bar until the download starts.
        btn_download.Visible = False
        progress.Visible = False
    End Sub


    ''' <summary>
    ''' Deletes any leftover version.txtdat and update.exe in the application folder, downloads a
    ''' fresh version file, and shows the download button if the versions differ. It also saves the
    ''' executable URL and credentials in the fields so the button click can use them later.
    ''' </summary>
    Public Sub checkforupdate(ByVal updatetextfileurl As String, ByVal currentversion As String, ByVal updaterexecutableurl As String, ByVal fileUsername As String, ByVal filePassword As String, ByVal showUI As Boolean)

        'If the current version text file exists, delete it
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/version.txtdat")
        End If

        'If the current update file exists, delete it
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/update.exe")
        End If
        Try


            'Download the update text file and Try again if it failed
            My.Computer.Network.DownloadFile(updatetextfileurl, My.Application.Info.DirectoryPath & "/version.txtdat")
            ' If the file is missing after the download, the method calls itself again with the
            ' same arguments, repeating the whole cleanup and download.
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") Then
                Dim updatetextfile As New StreamReader(My.Application.Info.DirectoryPath & "/version.txtdat")
                Dim str_updatertext As String = updatetextfile.ReadToEnd
                updatetextfile.Close()
                ' This is an exact string comparison after trimming, so any difference shows the
                ' button, not just a higher number. For example, a file holding "1.3" plus a
                ' newline against a current version of "1.2" shows the button, while "1.2" plus a
                ' newline does not.
                If Not str_updatertext.Trim() = currentversion Then
                    url = updaterexecutableurl
                    strUsername = fileUsername
                    strPassword = filePassword
                    bool_showUI = showUI
                    btn_download.Visible = True
                End If
            Else
                checkforupdate(updatetextfileurl, currentversion, updaterexecutableurl, fileUsername, filePassword, showUI)
            End If

        Catch ex As Exception
            MsgBox("Error with Updater, " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Overload for checks without a password. It leaves strPassword unchanged, so a later download
    ''' uses whatever value the field already held.
    ''' </summary>
    Public Sub checkforupdate(ByVal updatetextfileurl As String, ByVal currentversion As String, ByVal updaterexecutableurl As String, ByVal fileUsername As String, ByVal showUI As Boolean)

        'If the current version text file exists, delete it
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/version.txtdat")
        End If

        'If the current update file exists, delete it
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/update.exe")
        End If
        Try


            'Download the update text file and Try again if it failed
            My.Computer.Network.DownloadFile(updatetextfileurl, My.Application.Info.DirectoryPath & "/version.txtdat")
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") Then
                Dim updatetextfile As New StreamReader(My.Application.Info.DirectoryPath & "/version.txtdat")
                Dim str_updatertext As String = updatetextfile.ReadToEnd
                updatetextfile.Close()
                If Not str_updatertext.Trim() = currentversion Then
                    url = updaterexecutableurl
                    strUsername = fileUsername
                    bool_showUI = showUI
                    btn_download.Visible = True
                End If
            Else
                ' A retry goes through the six-argument overload with an empty password, which
                ' does set strPassword.
                checkforupdate(updatetextfileurl, currentversion, updaterexecutableurl, fileUsername, "", showUI)
            End If

        Catch ex As Exception
            MsgBox("Error with Updater, " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Clears stale files and switches the UI from the button to the progress bar, then downloads
    ''' using the values checkforupdate stored in the fields.
    ''' </summary>
    Public Sub btn_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_download.Click
        Try
            'If the current version text file exists, delete it
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/version.txtdat") Then
                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/version.txtdat")
            End If

            'If the current update file exists, delete it
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") Then
                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "/update.exe")
            End If
            btn_download.Visible = False
            progress.Visible = True
            downloadupdate(url, strUsername, strPassword, bool_showUI)
        Catch ex As Exception
            MsgBox("Error : " & ex.Message)
        End Try
    End Sub


    Public Sub downloadupdate(ByVal updaterexecuteableurl As String, ByVal username As String, ByVal password As String, ByVal showUI As Boolean)
        Try
            ' Passes a connection timeout of 99999999 milliseconds, and True so any existing
            ' update.exe is overwritten.
            My.Computer.Network.DownloadFile(updaterexecuteableurl, My.Application.Info.DirectoryPath & "/update.exe", username, password, showUI, 99999999, True)
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") Then
                ' Stores the arguments back into the fields so that timer_tick can retry with the
                ' same values.
                url = updaterexecuteableurl
                strUsername = username
                strPassword = password
                bool_showUI = showUI
                ' The timer ticks every 10 ms. The bar's maximum of 1000 matches the value
                ' timer_tick counts up to.
                timer.Interval = 10
                progress.Maximum = 1000
                timer.Enabled = True
                timer.Start()
                ' Removing the handler before adding it keeps timer_tick attached exactly once,
                ' even when downloadupdate runs more than once.
                RemoveHandler timer.Tick, AddressOf timer_tick
                AddHandler timer.Tick, AddressOf timer_tick
            Else
                downloadupdate(updaterexecuteableurl, username, password, showUI)
            End If
        Catch ex As Exception
            MsgBox("Error with Downloading Update, " & ex.Message)
        End Try
    End Sub

    Public Sub timer_tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            ' The whole loop runs within a single tick, so the bar fills at once rather than
            ' across ticks.
            Do Until progress.Value = 1000
                progress.Value += 1
            Loop


            ' After the loop the value is 1000, so this branch runs unless the loop threw.
            If progress.Value = 1000 Then
                If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "/update.exe") Then
                    Shell(My.Application.Info.DirectoryPath & "/update.exe")
                    timer.Stop()
                    timer.Enabled = False
                Else
                    ' If update.exe has disappeared, it is downloaded again while the timer keeps
                    ' running.
                    downloadupdate(url, strUsername, strPassword, bool_showUI)
                End If
            End If
        Catch ex As Exception
            ' When the exception message contains "not", update.exe is still launched and the
            ' timer stopped. Any other message stops the timer and shows the error instead.
            If ex.Message.Contains("not") Then
                Shell(My.Application.Info.DirectoryPath & "/update.exe")
                timer.Stop()
                timer.Enabled = False
            Else
                timer.Stop()
                timer.Enabled = False
                MsgBox("Error with Updater, " & ex.Message)
            End If
        End Try
    End Sub

End Class
