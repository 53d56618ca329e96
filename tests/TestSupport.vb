' For the Visual Basic parts' tests: the control on a shown form, a web server on 127.0.0.1 serving
' version.txt and update.exe (FakeUpdate.exe, which leaves update.ran beside itself), and the text of a message box.
Public MustInherit Class ControlTests
    Implements IDisposable

    Protected ReadOnly server As New TestServer
    Protected ReadOnly window As New Form
    Protected ReadOnly updater As New UpdateVB_2._0.UpdateVB

    Protected Sub New()
        IO.File.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update.ran"))
        window.Controls.Add(updater)
        window.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        window.Dispose()
        server.Dispose()
    End Sub

    Protected Function Part(name As String) As Control
        Return updater.Controls(name)
    End Function

    ' Clicks the download button and returns the text of the message box that the click shows, if any.
    Protected Function ClickDownload() As String
        Return TestServer.MessageOf(Sub() CType(Part("btn_download"), Button).PerformClick())
    End Function
End Class

Public Class TestServer
    Implements IDisposable

    Private ReadOnly listener As New Net.HttpListener
    Public ReadOnly Url As String
    Public User As String
    Public Password As String

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        probe.Stop()
        listener.Prefixes.Add(Url)
        listener.AuthenticationSchemeSelectorDelegate =
            Function(request) If(User IsNot Nothing AndAlso request.Url.AbsolutePath = "/update.exe", Net.AuthenticationSchemes.Basic, Net.AuthenticationSchemes.Anonymous)
        listener.Start()
        Threading.Tasks.Task.Run(AddressOf Serve)
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim context = listener.GetContext()
            Dim body As Byte() = Nothing
            Select Case context.Request.Url.AbsolutePath
                Case "/version.txt"
                    body = Text.Encoding.UTF8.GetBytes("2.0")
                Case "/update.exe"
                    Dim identity = TryCast(context.User?.Identity, Net.HttpListenerBasicIdentity)
                    If User Is Nothing OrElse (identity?.Name = User AndAlso identity.Password = Password) Then
                        body = IO.File.ReadAllBytes(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FakeUpdate.exe"))
                    Else
                        context.Response.StatusCode = 401
                    End If
                Case Else
                    context.Response.StatusCode = 404
            End Select
            If body IsNot Nothing Then context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

    ' Waits, 20 s at most, for update.ran beside the program.
    Public Shared Function UpdateRan() As Boolean
        Dim mark = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update.ran")
        Dim deadline = Date.Now.AddSeconds(20)
        While Not IO.File.Exists(mark) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Return IO.File.Exists(mark)
    End Function

    ' Runs action and returns the text of the message box that it shows (Mono's MessageBoxForm keeps it in msgbox_text), closing the box.
    Public Shared Function MessageOf(action As Action) As String
        Dim text As String = Nothing
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                        text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        action()
        closer.Dispose()
        Return text
    End Function
End Class
