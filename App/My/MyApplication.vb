Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Opens the project folder (the first argument, else the program's folder) in the host, signs
        ''' a user in and shows the host's main window; the program ends when no one signs in.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Dim folder = If(CommandLineArgs.Count > 0, CommandLineArgs(0), Windows.Forms.Application.StartupPath)
            MainForm = Foxtable.Host.Start(folder, GetType(UserCode))
            If MainForm Is Nothing Then End
        End Sub

    End Class

End Namespace
