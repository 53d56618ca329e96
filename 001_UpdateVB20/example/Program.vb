' The control on a form: Example.exe VERSION_URL CURRENT_VERSION UPDATE_URL
Module Program
    Sub Main(args As String())
        Dim window As New Form With {.Text = "UpdateVB example", .Width = 420, .Height = 80}
        Dim updater As New UpdateVB_2._0.UpdateVB
        window.Controls.Add(updater)
        AddHandler window.Shown, Sub() updater.checkforupdate(args(0), args(1), args(2))
        Application.Run(window)
    End Sub
End Module
