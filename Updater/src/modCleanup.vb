' Compresses the RMH flavour's backup folders, turning each one into a zip beside it. Option
' Compare Text makes the Program.Name check case-insensitive.
Option Compare Text

Imports System.IO
Imports xCore

Module modCleanup
''' <summary>
''' Clear up backups
''' </summary>
Public Sub Cleanup()
    Try
        Logger.Log("Enter")

        If Program.Name = "paymentenginermh" Then
            CleanupRMH()
        End If

    Catch ex As Exception
        Logger.LogException_LogOnly(ex, "")
        Throw
    Finally
        Logger.Log("Exit")
    End Try
End Sub

Public Sub CleanupRMH()
    Try
        Logger.Log("Enter")

        If Not Directory.Exists(Path.Combine(Program.InstallDirectory, "backups")) Then Return

        For Each backupDir In Directory.GetDirectories(Path.Combine(Program.InstallDirectory, "backups"), "*", SearchOption.TopDirectoryOnly)
            ' The zip is written before the folder is deleted, so a failed zip leaves the folder
            ' in place. An existing zip of the same name is overwritten.
            File.WriteAllBytes(backupDir & ".zip", Utilities.ZipFiles(backupDir))
            Directory.Delete(backupDir, True)
        Next

    Catch ex As Exception
        Logger.LogException_LogOnly(ex, "")
        ' Errors are logged and then rethrown, so the caller still sees them.
        Throw
    Finally
        Logger.Log("Exit")
    End Try
End Sub
End Module
