' Stand-in for the .NET Framework 4 installer: records Release in the registry key that the
' web installer reads, as the real one does, and reports that it ran (on the console and in the temporary folder's installers-ran.log).
Imports Microsoft.Win32

Module Program
    Sub Main(args As String())
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\1041")
            key.SetValue("Release", 528040)
        End Using
        Dim report = "ran: " & Reflection.Assembly.GetEntryAssembly().Location & " " & String.Join(" ", args)
        Console.WriteLine(report)
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "installers-ran.log"), report & vbLf)
    End Sub
End Module
