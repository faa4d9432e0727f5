Imports System.IO
Imports Xunit

''' <summary>The Updater's rules and error paths, run as in JobTests.</summary>
<Collection("updater")>
Public Class RuleTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveRoots()
    End Sub

    <Theory>
    <InlineData("tmp", "paymentform", "Unable to update.")>
    <InlineData("Install/Updater", "nosuch", "Unable to Update.")>
    <InlineData("tmp", "paymentform nightly Install", "Invalid Argument: nightly")>
    <InlineData("tmp", "unregister paymentform", "Invalid argument paymentform")>
    Public Sub WrongStartsEndWithAMessage(Folder As String, Args As String, Message As String)
        Dim Root = NewRoot()
        Directory.CreateDirectory(Path.Combine(Root, "Install"))
        Dim Seen = Run(Root, Path.Combine(Root, Folder), Args.Split(" "c).Select(Function(A) If(A = "Install", Path.Combine(Root, A), A)).ToArray, "msg:OK")
        Assert.Contains(Message, Seen.Single)
        Assert.False(File.Exists(Path.Combine(Root, "Install", "version.txt")))
    End Sub

    <Fact>
    Public Sub DalsafenRMSNeedsRMSInstalled()
        Dim Root = NewRoot()
        Reg("delete", "HKLM\" & Hooks)
        Try
            Dim Seen = Run(Root, Path.Combine(Root, "FPS_RMS_Plugin", "Updater"), {"dalsafenrms"}, "msg:OK")
            Assert.Equal({"msg: RMS doesn't seem to be installed. Please install and try again."}, Seen)
        Finally
            ResetHooks()
        End Try
    End Sub

    <Fact>
    Public Sub RMSSetupNeedsAnOptionAndCanBeSkipped()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "FPS_RMS_Plugin")
        ResetHooks()
        Dim Seen = Run(Root, Path.Combine(Install, "Updater"), {"dalsafenrms"},
                       "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn", "DownloadingPanel.StartDownloadBtn", "DownloadingPanel.NextBtn",
                       "SetupRMSPanel.RegisterRMSCB=off", "SetupRMSPanel.HooksCB=off", "SetupRMSPanel.ReportsCB=off", "SetupRMSPanel.StatusCB=off",
                       "SetupRMSPanel.StartRetrySetupBtn", "msg:OK", "SetupRMSPanel.SkipBtn", "msg:Yes",
                       "InstallationCompletedPanel.RunProgramChkBox=off", "InstallationCompletedPanel.CancelFinishBtn=Finish")
        Assert.Equal({"msg: Nothing selected.", "msg: Are you sure you want to skip this step?"}, Seen)
        Assert.Equal("0", Reg("get", "HKLM\" & Hooks, "Count"))
        Assert.True(File.Exists(Path.Combine(Install, "DalsafenRMS.dll")))
    End Sub

End Class
