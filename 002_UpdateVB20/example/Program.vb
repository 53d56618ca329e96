' The control on a form: Example.exe VERSION_URL CURRENT_VERSION UPDATE_URL USER [PASSWORD] SHOWUI
Module Program
    Sub Main(args As String())
        Dim window As New Form With {.Text = "UpdateVB example", .Width = 420, .Height = 80}
        Dim updater As New UpdateVB_2._0.UpdateVB
        window.Controls.Add(updater)
        AddHandler window.Shown, Sub()
                                     ' Six arguments carry a password; with five, args(4) is read
                                     ' as showUI and the overload without a password is called.
                                     ' CBool accepts True, False or a number and throws on other
                                     ' text.
                                     If args.Length = 6 Then
                                         updater.checkforupdate(args(0), args(1), args(2), args(3), args(4), CBool(args(5)))
                                     Else
                                         updater.checkforupdate(args(0), args(1), args(2), args(3), CBool(args(4)))
                                     End If
                                 End Sub
        Application.Run(window)
    End Sub
End Module
