' Stand-in for one member of Visual Basic's run-time library: Network.DownloadFile with showUI True,
' whose progress dialog throws NullReferenceException under Mono. With showUI True it shows its own
' progress window while it downloads (overwriting the file, with no connection timeout); with showUI False it hands on to the run-time library.
Namespace My
    Partial Friend Class MyComputer
        Private ReadOnly progressNetwork As New ProgressNetwork

        Public Shadows ReadOnly Property Network As ProgressNetwork
            Get
                Return progressNetwork
            End Get
        End Property
    End Class

    Friend Class ProgressNetwork
        Inherits Microsoft.VisualBasic.Devices.Network

        Public Overloads Sub DownloadFile(address As String, destinationFileName As String, userName As String, password As String, showUI As Boolean, connectionTimeout As Integer, overwrite As Boolean)
            If Not showUI Then
                MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite)
                Return
            End If
            Dim failure As Exception = Nothing
            Using client As New Net.WebClient With {.Credentials = New Net.NetworkCredential(userName, password)},
                  window As New Form With {.Text = "Downloading " & address, .Width = 400, .Height = 80},
                  bar As New ProgressBar With {.Dock = DockStyle.Fill}
                window.Controls.Add(bar)
                AddHandler client.DownloadProgressChanged, Sub(sender, e) bar.Value = e.ProgressPercentage
                AddHandler client.DownloadFileCompleted, Sub(sender, e)
                                                             failure = e.Error
                                                             window.BeginInvoke(New MethodInvoker(AddressOf window.Close))
                                                         End Sub
                AddHandler window.Shown, Sub() client.DownloadFileAsync(New Uri(address), destinationFileName)
                window.ShowDialog()
            End Using
            If failure IsNot Nothing Then
                IO.File.Delete(destinationFileName)
                Throw failure
            End If
        End Sub
    End Class
End Namespace
