Imports xCore

Namespace My
    ''' <summary>
    ''' The start of updater.exe: the compiler supplies Main (MyType WindowsForms), which raises Startup.
    ''' There is no main form; every mode runs from Startup and the application ends with it.
    ''' </summary>
    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' This first use of xCore's Logger creates it (logs\<date>.log beside the exe).
            Logger.Log("Arguments: " & String.Join(" ", e.CommandLine))
            Dim InUpdaterDirectory As Boolean = IO.Path.GetFileName(Info.DirectoryPath).Equals("Updater", StringComparison.OrdinalIgnoreCase)
            modUpdater.Application_Startup(e, InUpdaterDirectory)
            e.Cancel = True
        End Sub

    End Class
End Namespace
