' Stand-in for the add-in's installer: reports that it ran (on the console and in the temporary folder's installers-ran.log), with its own path and arguments.
Module Program
    Sub Main(args As String())
        Dim report = "ran: " & Reflection.Assembly.GetEntryAssembly().Location & " " & String.Join(" ", args)
        Console.WriteLine(report)
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "installers-ran.log"), report & vbLf)
    End Sub
End Module
