' Stand-in for the point-of-sale client Motorcade.exe, which can't be had here: it records the
' arguments it got, one a line, in Motorcade.args.txt beside itself, and exits.
Module Motorcade
    Sub Main(args As String())
        IO.File.WriteAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Motorcade.args.txt"), args)
    End Sub
End Module
