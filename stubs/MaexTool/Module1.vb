' Stand-in for a tool of the Maex host application (MaexNotifications.exe, MaexMessages.exe):
' it appends the argument line it was started with to calls.txt beside itself. Tools may run at
' once, so the append is done while holding calls.lock, which only one process can create.
Module Module1
    Sub Main()
        Dim folder = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        Do
            Try
                Using lock As New System.IO.FileStream(System.IO.Path.Combine(folder, "calls.lock"), System.IO.FileMode.CreateNew,
                                                       System.IO.FileAccess.Write, System.IO.FileShare.None, 1, System.IO.FileOptions.DeleteOnClose)
                    System.IO.File.AppendAllText(System.IO.Path.Combine(folder, "calls.txt"),
                                                 Microsoft.VisualBasic.Interaction.Command() & Environment.NewLine)
                End Using
                Exit Do
            Catch ex As System.IO.IOException
                Threading.Thread.Sleep(10)
            End Try
        Loop
    End Sub
End Module
