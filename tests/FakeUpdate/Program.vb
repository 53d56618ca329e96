' The update.exe that the tests serve: it leaves update.ran beside itself, so a test sees that it ran.
Module Program
    Sub Main()
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update.ran"), "")
    End Sub
End Module
