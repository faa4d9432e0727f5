Imports System.IO
Imports Ionic.Zip
Imports Microsoft.Win32
Imports Xunit

''' <summary>One test per job of the Updater, each run as its users run it, stand-ins up.</summary>
<Collection("updater")>
Public Class JobTests
    Implements IDisposable

    ' What the registration steps show when RegAsm refuses.
    Private Const Unregister As String = "msg: Unable to unregister" & vbNewLine & "Continue?", NextOff As String = "NextBtn: Enabled=False Visible=True Text=Next"

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveRoots()
    End Sub

    <Fact>
    Public Sub InteractiveInstallDownloadsTheUpdaterIntoTheProgramFolder()
        Dim Root = NewRoot(), Run = Path.Combine(Root, "run")
        Directory.CreateDirectory(Run)
        File.Copy(Path.Combine(Bin, "updater.exe"), Path.Combine(Run, "updater.exe"))
        Using P = StartProcess(Path.Combine(Run, "updater.exe"), "", Root)
            Try
                TypeInto("Updater", "paymentform", "Return")
                ' Starting the download fails here: Mono wants the file executable (a download is not) and "\" read as "/".
                TypeInto("[Uu]pdater", "", "Return")
                Assert.True(P.WaitForExit(30000))
            Finally
                EndProcessesUnder(Root)
            End Try
        End Using
        Assert.Equal(New FileInfo(Path.Combine(Bin, "updater.exe")).Length, New FileInfo(Path.Combine(Root, "C:\PaymentForm", "Updater", "updater.exe")).Length)
        Dim Lines = Log(Run)
        Assert.Contains("Installing: paymentform", Lines)
        Assert.Contains("Full Path: C:\\PaymentForm/Updater/updater.exe", Lines)
        Assert.Contains("Arguments: paymentform", Lines)
    End Sub

    <Fact>
    Public Sub InvalidSoftwareNameIsAskedAgain()
        Dim Root = NewRoot(), Run = Path.Combine(Root, "run")
        Directory.CreateDirectory(Run)
        File.Copy(Path.Combine(Bin, "updater.exe"), Path.Combine(Run, "updater.exe"))
        Using P = StartProcess(Path.Combine(Run, "updater.exe"), "", Root)
            Try
                TypeInto("Updater", "nosuch", "Return")
                TypeInto("[Uu]pdater", "", "Return")
                ' Asked again; an empty answer ends the program.
                TypeInto("Updater", "", "ctrl+a", "BackSpace", "Return")
                Assert.True(P.WaitForExit(30000))
            Finally
                EndProcessesUnder(Root)
            End Try
        End Using
        Assert.Contains("Retrying #0", Log(Run))
        Assert.Equal({"run"}, Directory.GetDirectories(Root).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub RelaunchesFromTheTempFolder()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "Payment Form"), Exe = Path.Combine(Install, "Updater"), Temp = Path.Combine(Root, "tmp")
        Directory.CreateDirectory(Exe)
        Directory.CreateDirectory(Temp)
        File.Copy(Path.Combine(Bin, "updater.exe"), Path.Combine(Exe, "updater.exe"))
        Using P = StartProcess(Path.Combine(Exe, "updater.exe"), $"paymentform stable ""{Install}""", Root, New Dictionary(Of String, String) From {{"TMPDIR", Temp}})
            Assert.True(P.WaitForExit(30000))
            Assert.Equal(0, P.ExitCode)
        End Using
        Assert.True(File.Exists(Path.Combine(Temp, "updater.exe")))
        ' The copy in the temp folder does the silent update and ends.
        Assert.True(WaitFor(Function() ProcessesUnder(Root).Count = 0, 60))
        Assert.True(File.Exists(Path.Combine(Install, "version.txt")))
        Assert.Contains("Arguments: paymentform stable " & Install, Log(Temp))
    End Sub

    <Fact>
    Public Sub WizardUpdatesPaymentFormAndBacksUpTheLastDownload()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "PaymentForm"), Exe = Path.Combine(Install, "Updater")
        Directory.CreateDirectory(Install)
        File.WriteAllText(Path.Combine(Install, "paymentform.exe"), "old")
        SetLastDownloadLocation("paymentform", Install)
        Dim Seen = Run(Root, Exe, {"paymentform"},
                       "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn",
                       "DownloadingPanel.NextBtn?", "DownloadingPanel.StartDownloadBtn", "DownloadingPanel.NextBtn",
                       "InstallationCompletedPanel.BackBtn?", "InstallationCompletedPanel.CancelFinishBtn=Finish")
        Assert.Equal({"NextBtn: Enabled=False Visible=True Text=Next", "BackBtn: Enabled=False Visible=False Text=Back"}, Seen)
        Assert.Equal("2.26.2107.0101_x64_net48", File.ReadAllText(Path.Combine(Install, "version.txt")))
        Assert.Equal(Install, Reg("get", "HKLM\SOFTWARE\Belvilix\paymentform", "LastDownloadLocation"))
        Using Backup = ZipFile.Read(Directory.GetFiles(Path.Combine(Install, "backups"), "*.zip").Single)
            Assert.Equal("old", New StreamReader(Backup.Entries.Single(Function(E) E.FileName.EndsWith("paymentform.exe")).OpenReader).ReadToEnd)
        End Using
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(Install, "ran.txt"))))
        Assert.Equal("paymentform.exe -paymentform", File.ReadAllText(Path.Combine(Install, "ran.txt")).Trim)
    End Sub

    <Fact>
    Public Sub WizardSetsUpDalsafenRMSAndUpdatesThePOS()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "FPS_RMS_Plugin"), Exe = Path.Combine(Install, "Updater")
        Dim Rms = "C:\Program Files" & If(Environment.Is64BitOperatingSystem, " (x86)", "") & "\Microsoft Retail Management System\Store Operations\"
        Directory.CreateDirectory(Path.Combine(Root, Rms & "Reports"))
        Directory.CreateDirectory(Path.Combine(Root, Rms & "HTML"))
        ' UpdatePOS checks "C:\DalsafenPOS" and backs it up as "C:/DalsafenPOS": here two folders, on Windows one.
        Directory.CreateDirectory(Path.Combine(Root, "C:\DalsafenPOS"))
        Directory.CreateDirectory(Path.Combine(Root, "C:", "DalsafenPOS"))
        ResetHooks()
        SetLastDownloadLocation("dalsafenrms", Nothing)
        RefusingRegAsm(Install)
        Dim Seen = Run(Root, Exe, {"dalsafenrms"},
                       "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn", "DownloadingPanel.StartDownloadBtn", "DownloadingPanel.NextBtn",
                       "SetupRMSPanel.StartRetrySetupBtn", "msg:No", "SetupRMSPanel.NextBtn?",
                       "SetupRMSPanel.StartRetrySetupBtn=Retry", "msg:Yes", "msg:OK", "SetupRMSPanel.NextBtn?",
                       "SetupRMSPanel.RegisterRMSCB=off", "SetupRMSPanel.StartRetrySetupBtn=Retry", "SetupRMSPanel.NextBtn",
                       "InstallationCompletedPanel.RunProgramChkBox=off", "InstallationCompletedPanel.CancelFinishBtn=Finish")
        ' Stopping at the failed unregistering, or failing to register, fails the step: Next stays off until it runs without registering.
        Assert.Equal({Unregister, NextOff, Unregister, "msg: Unable to register.", NextOff}, Seen)
        Assert.Equal("3", Reg("get", "HKLM\" & Hooks, "Count"))
        Assert.Equal({"DalsafenRMS.Receipt", "DalsafenRMS.Payment", "DalsafenRMS.InitializeTransaction"},
                     {"000", "001", "002"}.Select(Function(K) Reg("get", $"HKLM\{Hooks}\{K}", "ObjectName")))
        Assert.Equal("15", Reg("get", $"HKLM\{Hooks}\001", "HookType"))
        Assert.True(File.Exists(Path.Combine(Root, Rms & "Reports", "Custom - Belvilix Token Report.qrp")))
        Assert.True(File.Exists(Path.Combine(Root, Rms & "Reports", "Custom - Belvilix Transaction Report.qrp")))
        Assert.True(File.Exists(Path.Combine(Root, Rms & "HTML", "Belvilix Status Update.htm")))
        ' On finish the stable POS is downloaded into C:\DalsafenPOS.
        Assert.StartsWith("3.2.2107.1501_x64", File.ReadAllText(Path.Combine(Root, "C:\DalsafenPOS", "version.txt")))
    End Sub

    <Fact>
    Public Sub SilentUpdateBacksUpDownloadsAndRefreshesTheUpdater()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "PaymentForm")
        Directory.CreateDirectory(Install)
        File.WriteAllText(Path.Combine(Install, "settings.csv"), "kept")
        Dim Seen = Run(Root, Path.Combine(Root, "tmp"), {"paymentform", "stable", Install})
        Assert.Empty(Seen)
        Assert.Equal("2.26.2107.0101_x64_net48", File.ReadAllText(Path.Combine(Install, "version.txt")))
        Assert.True(File.Exists(Path.Combine(Install, "paymentform.exe")))
        Assert.False(File.Exists(Path.Combine(Install, "paymentform.zip")))
        Assert.Equal(New FileInfo(Path.Combine(Bin, "updater.exe")).Length, New FileInfo(Path.Combine(Install, "Updater", "updater.exe")).Length)
        Using Backup = ZipFile.Read(Directory.GetFiles(Path.Combine(Install, "backups"), "*.zip").Single)
            Assert.Contains(Backup.Entries, Function(E) E.FileName.EndsWith("settings.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub UnregisterStopsAtRegAsmWhichIsWindowsOnly()
        Dim Root = NewRoot()
        Dim Seen = Run(Root, Path.Combine(Root, "tmp"), {"unregister", "dalsafenrms", Root}, "msg:OK")
        Assert.Contains("RegAsm", Seen.Single)
    End Sub

    <Fact>
    Public Sub UnregisterRemovesTheTypeLibAndClassKeys()
        Dim TypeLib = "{1CCFE037-6C0E-4E33-92DA-4BC3BE772957}", Clsid = "{AF7BE22D-7B60-4FFD-8A38-254B90469153}"
        Registry.ClassesRoot.CreateSubKey($"TypeLib\{TypeLib}\1.0").SetValue("", "PaymentAppCOM")
        Registry.LocalMachine.CreateSubKey($"SOFTWARE\Classes\TypeLib\{TypeLib}\1.0").SetValue("", "PaymentAppCOM")
        Registry.LocalMachine.CreateSubKey($"SOFTWARE\Classes\CLSID\{Clsid}").SetValue("", "TransactionRequest")
        Utilities.RemoveTLBFromReg(TypeLib)
        Utilities.RemoveComDllFromReg(Clsid)
        Assert.Null(Registry.ClassesRoot.OpenSubKey($"TypeLib\{TypeLib}"))
        Assert.Null(Registry.LocalMachine.OpenSubKey($"SOFTWARE\Classes\TypeLib\{TypeLib}"))
        Assert.Null(Registry.LocalMachine.OpenSubKey($"SOFTWARE\Classes\CLSID\{Clsid}"))
    End Sub

    <Fact>
    Public Sub BBPOSAddsTheCertificateThenStopsAtNetsh()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "PaymentEngineExt")
        Dim Password = CStr(GetType(modUpdater).GetField("PFX", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetRawConstantValue)
        Dim Cert As New Security.Cryptography.X509Certificates.X509Certificate2(New Net.WebClient().DownloadData("https://cdn.belvilix.com/pe/bbpos/localemv.pfx"), Password)
        Dim Store As New Security.Cryptography.X509Certificates.X509Store(Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
        Store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
        Store.Remove(Cert)
        Dim Seen = Run(Root, Path.Combine(Install, "Updater"), {"bbpos"}, "msg:OK")
        Assert.Contains("netsh", Seen.Single)
        Store.Close()
        Store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
        Assert.Contains(Store.Certificates.Cast(Of Security.Cryptography.X509Certificates.X509Certificate2), Function(C) C.Thumbprint = Cert.Thumbprint)
    End Sub

    <Fact>
    Public Sub BBPOSFinishActionsWriteTheShortcutAndTheScheduledTask()
        Dim Root = NewRoot(), Target = Path.Combine(Root, "PaymentEngineExt.exe")
        Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Path.Combine(Root, "Tasks"))
        Utilities.CreateShortcut(Target, Root, "Belvilix", "")
        modUpdater.CreateTaskSchedule("Payment Engine", Target)
        Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Nothing)
        Assert.Contains(Target, Text.Encoding.Default.GetString(File.ReadAllBytes(Path.Combine(Root, "Belvilix.lnk"))))
        Dim Task = XDocument.Load(Path.Combine(Root, "Tasks", "Payment Engine"))
        Dim T As XNamespace = "http://schemas.microsoft.com/windows/2004/02/mit/task"
        Assert.Equal(Target, Task.Descendants(T + "Command").Single.Value)
        Assert.Equal({"RegistrationTrigger", "BootTrigger"}, Task.Descendants(T + "Triggers").Elements.Select(Function(E) E.Name.LocalName))
        Assert.Equal("PT30S", Task.Descendants(T + "Delay").Single.Value)
        Assert.Equal("HighestAvailable", Task.Descendants(T + "RunLevel").Single.Value)
        Assert.Equal("Users", Task.Descendants(T + "GroupId").Single.Value)
    End Sub

    <Fact>
    Public Sub DalsafenPOSStopsThePOSAndStartsFQBAndPaymentFormAfterwards()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "DalsafenPOS")
        File.Copy("/bin/sleep", Path.Combine(Root, "dalsafenpos"))
        Using POS = Process.Start(New ProcessStartInfo("/bin/chmod", $"+x ""{Path.Combine(Root, "dalsafenpos")}"""))
            POS.WaitForExit()
        End Using
        Using POS = Process.Start(New ProcessStartInfo(Path.Combine(Root, "dalsafenpos"), "120") With {.UseShellExecute = False})
            Dim Seen = Run(Root, Path.Combine(Install, "Updater"), {"dalsafenpos"},
                           "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn", "DownloadingPanel.StartDownloadBtn", "DownloadingPanel.NextBtn",
                           "InstallationCompletedPanel.CancelFinishBtn=Finish")
            Try
                Assert.Empty(Seen)
                Assert.True(POS.HasExited)
            Finally
                If Not POS.HasExited Then POS.Kill()
            End Try
        End Using
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(Install, "ran.txt")) AndAlso File.ReadAllLines(Path.Combine(Install, "ran.txt")).Length = 2))
        Assert.Equal({"FQB.exe", "paymentform.exe -dalsafenpos"}, File.ReadAllLines(Path.Combine(Install, "ran.txt")).Select(Function(L) L.Trim).OrderBy(Function(L) L))
    End Sub

    <Fact>
    Public Sub EmvZeroPutsThePaymentEngineShortcutOnTheDesktopAndStartsIt()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "PaymentEngineEmvZero")
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Root)
        Dim Seen = Run(Root, Path.Combine(Install, "Updater"), {"emvzero"},
                       "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn", "DownloadingPanel.StartDownloadBtn", "DownloadingPanel.NextBtn",
                       "InstallationCompletedPanel.CancelFinishBtn=Finish")
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Nothing)
        Assert.Empty(Seen)
        Dim Link = File.ReadAllBytes(Path.Combine(Root, "Payment Engine.lnk"))
        Assert.Equal(&H65A, BitConverter.ToInt16(Link, &H40)) ' Ctrl+Alt (2 | 4) + Z
        Assert.Contains("C://PaymentEngineEmvZero/PaymentEngineExt.exe", Text.Encoding.Default.GetString(Link))
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(Install, "ran.txt"))))
        Assert.Equal("PaymentEngineExt.exe -emvzero", File.ReadAllText(Path.Combine(Install, "ran.txt")).Trim)
    End Sub

    <Fact>
    Public Sub PaymentEngineExtInstallsTheChosenBetaAndStartsIt()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "PaymentEngineExt")
        Dim Seen = Run(Root, Path.Combine(Install, "Updater"), {"paymentengineext"},
                       "WelcomePanel.NextBtn", "DownloadSelectionPanel.ReleaseCmb=Beta", "DownloadSelectionPanel.NextBtn",
                       "DownloadingPanel.ReleaseVersionLbl?", "DownloadingPanel.StartDownloadBtn", "DownloadingPanel.NextBtn",
                       "InstallationCompletedPanel.CancelFinishBtn=Finish")
        Assert.Equal({"ReleaseVersionLbl: Enabled=True Visible=True Text=4.2.2108.0101 (Beta)"}, Seen)
        Assert.Equal("4.2.2108.0101_x64_net48-beta", File.ReadAllText(Path.Combine(Install, "version.txt")))
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(Install, "ran.txt"))))
        Assert.Equal("PaymentEngineExt.exe", File.ReadAllText(Path.Combine(Install, "ran.txt")).Trim)
    End Sub

    <Fact>
    Public Sub PaymentEngineRMHRunsItsPowerShellScriptWhichIsWindowsOnly()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "PaymentEngineRMH")
        Dim Seen = Run(Root, Path.Combine(Install, "Updater"), {"paymentenginermh"},
                       "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn", "DownloadingPanel.StartDownloadBtn", "DownloadingPanel.NextBtn",
                       "InstallationCompletedPanel.CancelFinishBtn=Finish", "msg:OK")
        Assert.Equal("msg: Cannot find the specified file", Seen.Single)
        Assert.True(File.Exists(Path.Combine(Install, "PaymentEngineRMH.ps1")))
    End Sub

    <Fact>
    Public Sub PaymentEngineCOMRegistrationFailsWithoutRegAsm()
        Dim Root = NewRoot()
        Dim Seen = Run(Root, Path.Combine(Root, "PaymentEngine", "Updater"), {"paymentengine"},
                       "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn", "DownloadingPanel.StartDownloadBtn",
                       "DownloadingPanel.StartDownloadBtn?", "DownloadingPanel.NextBtn?",
                       "DownloadingPanel.DownloadInfoTxtBox?", "DownloadingPanel.CancelFinishBtn", "msg:Yes")
        Assert.Equal("StartDownloadBtn: Enabled=True Visible=True Text=Retry", Seen(0))
        Assert.Equal(NextOff, Seen(1))
        Assert.Contains("Error: Unable to register", Seen(2))
        Assert.Equal("msg: Are you sure you want to exit the setup?", Seen(3))

        ' A RegAsm that refuses: stopping at the failed unregistering, or failing to register, fails the step too.
        Root = NewRoot()
        RefusingRegAsm(Path.Combine(Root, "PaymentEngine"))
        Seen = Run(Root, Path.Combine(Root, "PaymentEngine", "Updater"), {"paymentengine"},
                   "WelcomePanel.NextBtn", "DownloadSelectionPanel.NextBtn", "DownloadingPanel.StartDownloadBtn", "msg:No", "DownloadingPanel.NextBtn?",
                   "DownloadingPanel.StartDownloadBtn=Retry", "msg:Yes", "msg:OK", "DownloadingPanel.NextBtn?", "DownloadingPanel.CancelFinishBtn", "msg:Yes")
        Assert.Equal({Unregister, NextOff, Unregister, "msg: Unable to register.", NextOff, "msg: Are you sure you want to exit the setup?"}, Seen)
    End Sub

    <Fact>
    Public Sub ClosingTheRMHWizardZipsItsBackupFolders()
        Dim Root = NewRoot(), Install = Path.Combine(Root, "PaymentEngineRMH"), Old = Path.Combine(Install, "backups", "2021_06_01_10_00_00")
        Directory.CreateDirectory(Old)
        File.WriteAllText(Path.Combine(Old, "PaymentEngineRMH.dll"), "old")
        Dim Seen = Run(Root, Path.Combine(Install, "Updater"), {"paymentenginermh"}, "WelcomePanel.CancelFinishBtn", "msg:Yes")
        Assert.False(Directory.Exists(Old))
        Using Backup = ZipFile.Read(Old & ".zip")
            Assert.Equal("old", New StreamReader(Backup.Entries.Single.OpenReader).ReadToEnd)
        End Using
    End Sub

End Class
