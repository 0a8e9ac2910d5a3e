' Stand-in for a tool of the Maex host application (MaexNotifications.exe, MaexMessages.exe):
' it appends the argument line it was started with to calls.txt beside itself.
Module Module1
    Sub Main()
        Dim folder = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        System.IO.File.AppendAllText(System.IO.Path.Combine(folder, "calls.txt"),
                                     Microsoft.VisualBasic.Interaction.Command() & Environment.NewLine)
    End Sub
End Module
