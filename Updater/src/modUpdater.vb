' Drives an updater and installer that picks a program key from the command line, the executable's
' own name or a prompt. It then runs one of four routes: relaunching itself from the temp folder,
' unregistering, a silent download-and-extract update, or an interactive install shown in
' frmInstaller with per-program start and finish hooks. The module fields BaseUrl and Program are
' shared state: Application_Startup sets BaseUrl before any download, and both the interactive
' route and UpdateSilent replace Program. Option Compare Text makes the = and Select Case string
' tests in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports Ionic.Zip
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32
Imports System.Security
Imports TaskScheduler
Imports xCore
Imports xCore.xGateway


Module modUpdater
    ''' <summary>
    ''' Current ProgramInfo; the interactive route fills it with name, friendly name, paths and
    ''' files, while UpdateSilent overwrites it with one holding only InstallDirectory.
    ''' </summary>
    Friend Program As ProgramInfo
    ''' <summary>
    ''' Bit flags that can be combined: CreateOrUpdate is 2 Or 4 = 6, and CreateButIgnoreTrigger is
    ''' 16 Or 4 = 20, so it also carries the UpdateOnly bit.
    ''' </summary>
    Public Enum CreateType
        ValidateOnly = 1
        CreateOnly = 2
        UpdateOnly = 4
        CreateOrUpdate = CreateOnly Or UpdateOnly
        DisableTask = 8
        CreateButIgnoreTrigger = 16 Or UpdateOnly
    End Enum
    ''' <summary>
    ''' Download root passed to every Utilities.Download call in this module; it is assigned at the
    ''' top of Application_Startup, so UpdateSilent and UpdatePOS depend on that having run first.
    ''' </summary>
    Friend BaseUrl As String
    Friend SilentMode As Boolean

    ''' <summary>
    ''' Entry point that routes on the argument count: zero arguments either relaunch from temp or
    ''' bootstrap a per-program updater, "unregister" unregisters, three or more run a silent
    ''' update, and one or two run the interactive installer. InUpdaterDirectory tells whether this
    ''' copy runs from a program's Updater subfolder; every failure ends in the Catch below as a
    ''' logged message box.
    ''' </summary>
    Public Sub Application_Startup(ByVal e As ApplicationServices.StartupEventArgs, ByVal InUpdaterDirectory As Boolean)
        Logger.Log("Enter")
        Logger.CustomMsgBox = Sub(message) MsgBox(message)
        BaseUrl = Url(eHost.CDN, "dl/")
        Dim updaterdirectory As String = My.Application.Info.DirectoryPath
        ' The install folder is the parent of the updater's folder, e.g. C:\PaymentForm\Updater
        ' gives C:\PaymentForm.
        Dim installdirectory As String = Directory.GetParent(updaterdirectory).ToString()
        ' Used only by the Catch, which deletes a leftover archive after a failure.
        Dim updateZipFilePath As String = Path.Combine(updaterdirectory, "Update.zip")

        Try
            If Not Utilities.CLR4Installed() Then
                Throw New Exception("Installation failed." & vbCrLf & ".NET 4.0 or above is required.")
            End If
            ' With no arguments inside the updater folder, the executable copies itself to the
            ' temp folder under a lower-cased name and starts the copy, so this process no longer
            ' holds the updater folder's executable open.
            If e.CommandLine.Count = 0 AndAlso InUpdaterDirectory Then
                Dim temppath As String = Path.Combine(Path.GetTempPath(), Path.GetFileName(Application.ExecutablePath).ToLower())
                File.Copy(Application.ExecutablePath, temppath, True)
                Process.Start(temppath)
                Environment.Exit(0)
            End If
            ' Option Compare Text lets any casing of "unregister" match; the whole argument list
            ' is handed over.
            If e.CommandLine.Count > 0 AndAlso e.CommandLine(0) = "unregister" Then
                Utilities.Unregister(e.CommandLine)
                Exit Sub
            End If
            ' Silent route arguments: (0) program key, (1) "beta" or "stable", (2) target folder,
            ' e.g. paymentform stable "C:\PaymentForm".
            If e.CommandLine.Count > 2 Then
                If InUpdaterDirectory Then
                    Dim temppath As String = Path.Combine(Path.GetTempPath(), Path.GetFileName(Application.ExecutablePath).ToLower())
                    File.Copy(Application.ExecutablePath, temppath, True)
                    ' Each argument is re-quoted for the relaunch; a trailing backslash is doubled
                    ' so it is not read as escaping the closing quote, e.g. C:\App\ becomes
                    ' "C:\App\\".
                    Process.Start(temppath, e.CommandLine.Select(Function(a) """" & a & If(a.EndsWith("\"), "\", "") & """").ToArray.ToJoin(" "))
                    Environment.Exit(0)
                End If
                ' The raw key is passed here, so Case Else in GetFilesToDownload keeps its casing,
                ' e.g. PaymentForm gives PaymentForm.zip.
                Dim filesToDownload = GetFilesToDownload(e.CommandLine(0))
                ' Each archive's base name doubles as a process name (paymentengineext.zip checks
                ' paymentengineext); if any is running, the update is skipped with only a log
                ' entry.
                For Each downloadFile As String In filesToDownload
                    Dim filename As String = Path.GetFileNameWithoutExtension(downloadFile)
                    If ProcessRunning(filename) Then
                        Logger.LogException_LogOnly(New Exception("Instance of " & filename & " running"), "")
                        Exit Sub
                    End If
                Next
                ' Throws for anything but beta or stable, which lands in the Catch message box
                ' before any file is touched.
                Dim stableRelease As Boolean = IsStableRelease(e.CommandLine(1))
                UpdateSilent(filesToDownload, stableRelease, e.CommandLine(2))
                ' After the silent update, the target's Updater folder is created if needed and
                ' updater.exe there is refreshed from the same channel.
                Dim updateDir As String = Path.Combine(e.CommandLine(2), "Updater")
                If Not Directory.Exists(updateDir) Then
                    Directory.CreateDirectory(updateDir)
                End If
                Utilities.Download(BaseUrl, "updater.exe", Path.Combine(updateDir, "updater.exe"), stableRelease)
                Exit Sub
            End If
            Dim software As String = ""
            Dim steps As StepPanels.StepPanel()
            If e.CommandLine.Count = 0 Then
                ' Keeps only letters and dots of the file name and restores a lower-case
                ' extension, e.g. "PaymentForm (2).EXE" becomes "PaymentForm.exe".
                Dim name = Regex.Replace(Path.GetFileName(Application.ExecutablePath), "[^a-zA-Z.]*", "").Replace("EXE", "exe")
                ' String.Contains is ordinal, so this test is case-sensitive despite Option
                ' Compare Text; a match takes the key from the base name with non-letters removed,
                ' e.g. "bbpos(1)" gives "bbpos".
                If name.Contains("bbpos") OrElse name.Contains("emvzero") OrElse name.Contains("dalsafenrms") Then software = Regex.Replace(Path.GetFileNameWithoutExtension(Application.ExecutablePath).Trim().ToLower(), "[^a-zA-Z]*", "")
                Dim installDir As String = ""
                Dim retryCount As Integer = 0
                ' Prompts until a known key is entered; cancelling InputBox yields "" and exits.
                ' Tracing retryCount 0, 1, 2 and 3, the fourth invalid entry throws.
                Do
                    If software = "" Then software = InputBox("Software:", "Updater", "Software Name").Trim.ToLower()
                    Select Case software
                        Case "paymentform"
                            installDir = "C:\PaymentForm"
                        Case "dalsafenpos"
                            installDir = "C:\DalsafenPOS"
                        Case "dalsafenrms"
                            installDir = "C:\FPS_RMS_Plugin"
                        ' The "permh" alias is rewritten to the full key, so the launched updater
                        ' receives "paymentenginermh".
                        Case "permh", "paymentenginermh"
                            software = "paymentenginermh"
                            installDir = "C:\Program Files (x86)\Retail Hero\RMH POS\Extensions\PaymentEngineRMH"
                        Case "x", "pc", "pc_inp", "pc_ip", "bbpos"
                            installDir = "C:\PaymentEngineExt"
                        Case "emvzero"
                            installDir = "C:\PaymentEngineEmvZero"
                        Case "paymentenginesettings"
                            installDir = "C:\PaymentEngineSettingsManager"
                        ' This key leaves installDir empty, so the Updater folder below resolves
                        ' relative to the current working directory.
                        Case "paymentengine" 'specificly not on purpose
                        Case "" 'exit
                            Exit Sub
                        Case Else
                            MsgBox($"Invalid Input ({software})")
                            If retryCount >= 3 Then Throw New Exception($"Invalid Input ({software})")
                            Logger.Log("Retrying #" & retryCount)
                            retryCount += 1
                            software = ""
                            Continue Do
                    End Select
                    Exit Do
                Loop
                ' The bootstrap downloads an updater named like this executable into
                ' installDir\Updater, always from the stable channel, and starts it with the key
                ' as its single argument, which sends that copy to the one-argument interactive
                ' route.
                Logger.Log("Installing: " + software)
                Dim updateDir As String = Path.Combine(installDir, "Updater")
                Dim updateFilePath As String = Path.Combine(updateDir, name)
                If Not Directory.Exists(updateDir) Then
                    Directory.CreateDirectory(updateDir)
                End If
                Utilities.Download(BaseUrl, name, updateFilePath, True)
                Dim pList = New solvodexList
                pList.Add(software)
                xIO.Process_Start(updateFilePath, pList.ToJoin(" "), "", 30000, False)
                Exit Sub
            End If
            ' The interactive route only proceeds from inside an Updater folder, because
            ' installdirectory is taken as that folder's parent.
            If Not InUpdaterDirectory Then Throw New Exception("Unable to update.")
            software = e.CommandLine(0).Trim.ToLower()
            Logger.Log("Updating:  " + software)
            ' Removes a copy of updater.exe sitting in the install root.
            If File.Exists(Path.Combine(installdirectory, "updater.exe")) Then xIO.DeleteFile(Path.Combine(installdirectory, "updater.exe"))
            ' FilesToDownload and InstallFileName follow the same key grouping, so several keys
            ' share the paymentengineext install.
            Program = New ProgramInfo() With {
                .Name = software.ToLower,
                .FriendlyName = GetFriendlyName(software.ToLower()),
                .ProgramVersion = "2.26.2106.0824",
                .InstallDirectory = installdirectory,
                .InstallFileName = GetInstallFileName(software.ToLower()),
                .FilesToDownload = GetFilesToDownload(software.ToLower())
            }
            Dim _type As String = software.ToLower
            Select Case _type
                Case "dalsafenpos"
                    ' Captured by both lambdas: OnStartAction sets it when it killed an FQB
                    ' process, and OnFinishAction then restarts through FQBCustom.lnk instead of
                    ' FQB.exe.
                    Dim KillFQB As Boolean = False
                    Program.OnStartAction = Sub()
                                                Logger.Log("FQB Process")
                                                For Each proc As Process In Process.GetProcessesByName("FQB")
                                                    proc.Kill()
                                                    KillFQB = True
                                                Next
                                                Logger.Log("Program Process")
                                                ' Also stops processes named after the key itself,
                                                ' "dalsafenpos", before files are replaced.
                                                For Each proc As Process In Process.GetProcessesByName(software)
                                                    proc.Kill()
                                                Next
                                            End Sub
                    Program.OnFinishAction = Sub()
                                                 Logger.Log("Restarting Process")
                                                 If KillFQB Then
                                                     Process.Start(Path.Combine(installdirectory, "FQBCustom.lnk"))
                                                 Else
                                                     Process.Start(If(InUpdaterDirectory, Path.Combine(installdirectory, "FQB.exe"), Path.Combine(updaterdirectory, "FQB.exe")))
                                                 End If
                                             End Sub
                    steps = InstallerUtilities.GetPaymentFormSteps()
                Case "paymentform"
                    steps = InstallerUtilities.GetPaymentFormSteps()
                Case "dalsafenrms"
                    steps = InstallerUtilities.GetDalsafenRMSSteps()
                    Program.OnStartAction = Sub()
                                                Logger.Log("Enter")
                                                ' Builds the Hooks key path, inserting Wow6432Node
                                                ' on a 64-bit OS; opening it writable and getting
                                                ' Nothing is treated as a missing prerequisite and
                                                ' aborts the start action.
                                                Dim Folder As String = solvodexCore.F("SOFTWARE\{0}Microsoft\Retail Management System\Store Operations\Hooks", If(Environment.Is64BitOperatingSystem, "Wow6432Node\", ""))
                                                Try
                                                    If Registry.LocalMachine.OpenSubKey(Folder, True) Is Nothing Then Throw New Exception("RMS doesn't seem to be installed. Please install and try again.")
                                                Catch ex As Exception
                                                    Throw Logger.LogException_LogOnly(ex, "")
                                                Finally
                                                    Logger.Log("Exit")
                                                End Try
                                            End Sub
                    ' The lambda captures steps, assigned just above; the first
                    ' DownloadSelectionPanel decides the channel: a blank ReleaseType counts as
                    ' stable, and no panel means False. Errors are only logged, so this finish
                    ' step cannot fail the install.
                    Program.OnFinishAction = Sub()
                                                 Try
                                                     Dim BelviLix As Boolean = False
                                                     For Each key In steps
                                                         If TypeOf key Is DownloadSelectionPanel Then
                                                             BelviLix = CType(key, DownloadSelectionPanel).SelectedVersion.ReleaseType.IsNullOrWhiteSpace()
                                                             Exit For
                                                         End If
                                                     Next
                                                     UpdatePOS(BelviLix)
                                                 Catch ex As Exception
                                                     Logger.LogException_LogOnly(ex, "")
                                                 End Try
                                             End Sub
                Case "paymentenginermh"
                    steps = InstallerUtilities.GetPaymentEngineRMHSteps()
                Case "x", "pc", "pc_inp", "pc_ip"
                    steps = InstallerUtilities.GetPCChargeSteps()
                Case "bbpos"
                    ' Installs the certificate and its port bindings before installing; a failure
                    ' is logged and rethrown.
                    Program.OnStartAction = Sub()
                                                Try
                                                    modUpdater.AddBBPCertificate()
                                                Catch ex As Exception
                                                    Throw Logger.LogException_LogOnly(ex, "")
                                                End Try
                                            End Sub
                    ' Adds a desktop shortcut and a scheduled task that keeps PaymentEngineExt.exe
                    ' started; CreateTaskSchedule reports its own errors by message box and does
                    ' not rethrow them.
                    Program.OnFinishAction = Sub()
                                                 Try
                                                     Utilities.CreateShortcut(installdirectory & "\PaymentEngineExt.exe", Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Belvilix", "")
                                                     CreateTaskSchedule("Payment Engine", Path.Combine(installdirectory, "PaymentEngineExt.exe"))
                                                 Catch ex As Exception
                                                     Throw Logger.LogException_LogOnly(ex, "")
                                                 End Try
                                             End Sub
                    steps = InstallerUtilities.GetPCChargeSteps()
                Case "emvzero"
                    ' Uses a fixed path and assigns the Ctrl+Alt+Z hotkey to the desktop shortcut.
                    Program.OnFinishAction = Sub() Utilities.CreateShortcut("C://PaymentEngineEmvZero/PaymentEngineExt.exe", Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Payment Engine", "Ctrl+Alt+Z")
                    steps = InstallerUtilities.GetPCChargeSteps()
                Case "paymentengine"
                    steps = InstallerUtilities.GetBasicSteps()
                Case "paymentenginesettings"
                    steps = InstallerUtilities.GetBasicSteps()
                ' This key is not accepted at the prompt, so it only arrives through the command
                ' line.
                Case "paymentengineext"
                    Program.OnFinishAction = Sub()
                                                 If File.Exists(Path.Combine(installdirectory, "PaymentEngineExt.exe")) Then Process.Start(Path.Combine(installdirectory, "PaymentEngineExt.exe"))
                                             End Sub
                    steps = InstallerUtilities.GetBasicSteps()
                Case Else
                    MsgBox("Unable to Update.")
                    Exit Sub
            End Select
            ' Blocks until the installer form closes, then Startup returns.
            StartInstaller(Program, steps)
            Exit Sub
        Catch ex As Exception
            ' Any failure on every route is logged, the updater folder's Update.zip is deleted,
            ' and the message is shown.
            Logger.LogException(ex, "")
            xIO.DeleteFile(updateZipFilePath)
            MsgBox("The following error occurred:" + Environment.NewLine + Environment.NewLine + ex.Message + Environment.NewLine + Environment.NewLine + "If the issue persists please contact Support for further assistance.")
        Finally
            Logger.Log("Exit")
            ' Runs on every return through this Try, including each Exit Sub, adding a one-second
            ' pause.
            Thread.Sleep(1000)
        End Try
    End Sub
    ''' <summary>
    ''' Maps "beta" to False and "stable" to True regardless of case; anything else throws with the
    ''' argument in the message.
    ''' </summary>
    Private Function IsStableRelease(ByVal CommandLineArg As String) As Boolean
        Select Case CommandLineArg.ToLower
            Case "beta"
                Return False
            Case "stable"
                Return True
            Case Else
                Throw New Exception("Invalid Argument: " & CommandLineArg)
        End Select
    End Function
    ''' <summary>
    ''' Installs from archives without the UI: existing files are backed up, then every archive is
    ''' downloaded into FileLocation before any is extracted, so a failed download throws before
    ''' extraction starts. Exceptions are logged and rethrown to the caller.
    ''' </summary>
    Friend Sub UpdateSilent(ByVal Files As HashSet(Of String), ByVal IsStable As Boolean, ByVal FileLocation As String)
        Try
            Logger.Log("Enter")
            Program = New ProgramInfo
            Program.InstallDirectory = FileLocation
            Utilities.BackupExistingFiles(FileLocation)
            For Each fileToDownload In Files
                Utilities.Download(BaseUrl, fileToDownload, Path.Combine(FileLocation, fileToDownload), IsStable)
            Next
            For Each fileToExtract In Files
                Utilities.ExtractZipFile(Path.Combine(FileLocation, fileToExtract))
            Next
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    ''' <summary>
    ''' Registers, or replaces under the same name via TASK_CREATE_OR_UPDATE, a root-folder task
    ''' that runs Target at the highest run level for the "Users" group. Errors go to a message box
    ''' and are not rethrown.
    ''' </summary>
    Public Sub CreateTaskSchedule(ByVal TaskName As String, ByVal Target As String)
        Try
            Logger.Log("Enter")
            Dim _ru = "Users"
            Dim _service As ITaskService = New TaskScheduler.TaskScheduler()
            _service.Connect()
            Dim rootFolder = "\"
            Dim _folder = _service.GetFolder(rootFolder)
            Dim _taskDefinition = _service.NewTask(0)
            _taskDefinition.Principal.RunLevel = _TASK_RUNLEVEL.TASK_RUNLEVEL_HIGHEST

            _taskDefinition.Principal.Id = _ru
            _taskDefinition.Principal.GroupId = _ru

            _taskDefinition.RegistrationInfo.Description = TaskName

            _taskDefinition.Settings.DisallowStartIfOnBatteries = False
            _taskDefinition.Settings.StopIfGoingOnBatteries = False
            _taskDefinition.Settings.AllowHardTerminate = False
            _taskDefinition.Settings.RunOnlyIfNetworkAvailable = False
            _taskDefinition.Settings.IdleSettings.RestartOnIdle = False
            _taskDefinition.Settings.IdleSettings.StopOnIdleEnd = False
            _taskDefinition.Settings.Enabled = True
            _taskDefinition.Settings.Hidden = False
            _taskDefinition.Settings.RunOnlyIfIdle = False
            _taskDefinition.Settings.WakeToRun = False

            ' XmlConvert turns zero minutes into "PT0S", which Task Scheduler reads as no run-time
            ' limit.
            _taskDefinition.Settings.ExecutionTimeLimit = XmlConvert.ToString(TimeSpan.FromMinutes(0))
            _taskDefinition.Settings.Priority = 7 'Default Is 7
            _taskDefinition.Settings.AllowDemandStart = True
            _taskDefinition.Settings.StartWhenAvailable = True
            ' After a failure, up to 3 restarts are attempted, "PT1H" (60 minutes) apart.
            _taskDefinition.Settings.RestartCount = 3
            _taskDefinition.Settings.RestartInterval = XmlConvert.ToString(TimeSpan.FromMinutes(60))
            ' With new instances ignored, the one-minute repetitions below start Target only when
            ' no instance of the task is running.
            _taskDefinition.Settings.MultipleInstances = _TASK_INSTANCES_POLICY.TASK_INSTANCES_IGNORE_NEW

            Dim triggers = _taskDefinition.Triggers
            ' Despite its variable name, this is a registration trigger: it fires when the task is
            ' registered, then repeats every "PT1M" with no end.
            Dim timeTrigger = CType(triggers.Create(_TASK_TRIGGER_TYPE2.TASK_TRIGGER_REGISTRATION), IRegistrationTrigger)
            timeTrigger.Enabled = True
            timeTrigger.Repetition.Interval = XmlConvert.ToString(TimeSpan.FromSeconds(60))
            timeTrigger.Repetition.StopAtDurationEnd = False

            ' Fires "PT30S" after boot, then also repeats every minute.
            Dim bootTrigger = CType(triggers.Create(_TASK_TRIGGER_TYPE2.TASK_TRIGGER_BOOT), IBootTrigger)
            bootTrigger.Enabled = True
            bootTrigger.Delay = XmlConvert.ToString(TimeSpan.FromSeconds(30))
            bootTrigger.Repetition.Interval = XmlConvert.ToString(TimeSpan.FromSeconds(60))
            bootTrigger.Repetition.StopAtDurationEnd = False

            Dim execaction = CType(_taskDefinition.Actions.Create(_TASK_ACTION_TYPE.TASK_ACTION_EXEC), IExecAction)

            execaction.Path = Target

            ' Registered for the "Users" group with group logon and no password.
            _folder.RegisterTaskDefinition(TaskName, _taskDefinition, CInt(_TASK_CREATION.TASK_CREATE_OR_UPDATE), _ru,
                                           Nothing, _TASK_LOGON_TYPE.TASK_LOGON_GROUP)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub


#Region "BBPOS"
    ''' <summary>
    ''' Password for the PFX bytes from BB_PFX, used both when adding and when removing the
    ''' certificate.
    ''' </summary>
    Private Const PFX As String = "PFX_PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Download BBPOS Certificate
    ''' </summary>
    Friend Function BB_PFX() As Byte()
        ' A Static local, so the PFX is downloaded on the first call only and the same bytes are
        ' reused for the process lifetime; the download runs outside the Try below.
        Static cert As Byte() = xWeb.DownloadData(Url(eHost.CDN, "pe/bbpos/localemv.pfx"), "", 60000, "", "", "", False)
        Try
            Logger.Log("Enter")
            Return cert
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Friend Sub AddBBPCertificate()
        Try
            Logger.Log("Enter")
            Dim cert As New X509Certificate2(BB_PFX(), PFX, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)
            Dim store As New X509Store(StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            store.Add(cert)
            store.Close()
            Dim res As String = xIO.Process_Start("netsh", "http delete sslcert ipport=0.0.0.0:8887", "", 30000, False)
            Logger.Log("removed certificate for 0.0.0.0:8887 " & res)
            res = xIO.Process_Start("netsh", "http add sslcert ipport=0.0.0.0:8887 certhash=" & cert.Thumbprint & " appid={7109f26b-4eb3-4f44-b56b-3db8198c5de4}", "", 30000, False)
            Logger.Log("added certificate for 0.0.0.0:8887 " & res)
            res = xIO.Process_Start("netsh", "http delete sslcert ipport=127.0.0.1:8887", "", 30000, False)
            Logger.Log("removed certificate for 127.0.0.1:8887 " & res)
            res = xIO.Process_Start("netsh", "http add sslcert ipport=127.0.0.1:8887 certhash=" & cert.Thumbprint & " appid={7109f26b-4eb3-4f44-b56b-3db8198c5de4}", "", 30000, False)
            Logger.Log("added certificate for 127.0.0.1:8887 " & res)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Removes the matching certificate from the LocalMachine store; the netsh port bindings are
    ''' left as they are, and exceptions reach the caller unlogged.
    ''' </summary>
    Friend Sub RemoveBBPCertificate()
        Dim cert As New X509Certificate2(BB_PFX(), PFX, X509KeyStorageFlags.MachineKeySet)
        Dim store As New X509Store(StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadWrite)
        store.Remove(cert)
        store.Close()
    End Sub

#End Region

#Region "Dalsafen POS"
    ''' <summary>
    ''' Refreshes a fixed folder from dalsafenpos.zip on the channel given by Stable. It returns
    ''' quietly when the folder is absent, otherwise backs up, downloads as Update.zip and extracts
    ''' it; the local Program shadows the module field.
    ''' </summary>
    Friend Sub UpdatePOS(ByVal Stable As Boolean)
        Try
            Logger.Log("Enter")
            Dim Program As String = "C:\DalsafenPOS"
            If Not Directory.Exists(Program) Then Exit Sub
            Utilities.BackupExistingFiles(Program)
            Dim UpdateFile As String = Path.Combine(Program, "Update.zip")
            Utilities.Download(BaseUrl, "dalsafenpos.zip", UpdateFile, Stable)
            Utilities.ExtractZipFile(UpdateFile)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Display name per key; an unknown key returns "".
    ''' </summary>
    Friend Function GetFriendlyName(ByVal Name As String) As String
        Select Case Name
            Case "dalsafenpos"
                Return "Dalsafen POS"
            Case "paymentform"
                Return "Payment Form"
            Case "dalsafenrms"
                Return "Dalsafen RMS"
            Case "paymentenginermh"
                Return "Payment Engine RMH"
            Case "paymentengine"
                Return "Payment Engine"
            Case "x"
                Return "X Charge Emulator"
            Case "pc"
                Return "PC Charge Emulator INX"
            Case "pc_inp"
                Return "PC Charge Emulator INP"
            Case "pc_ip"
                Return "PC Charge Emulator IP"
            Case "bbpos"
                Return "Browser Based POS"
            Case "emvzero"
                Return "Zero Integration EMV"
            Case "paymentengineext"
                Return "Payment Engine Ext."
            Case "paymentenginesettings"
                Return "Payment Engine Settings Manager"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Always returns one archive name: the grouped keys share paymentengineext.zip, e.g. "pc_ip",
    ''' while any other key gets its own name, e.g. "paymentform" gives paymentform.zip.
    ''' </summary>
    Friend Function GetFilesToDownload(ByVal Program As String) As HashSet(Of String)
        Select Case Program
            Case "x", "pc", "pc_inp", "pc_ip", "bbpos", "emvzero", "paymentengineext"
                Return New HashSet(Of String) From {
                    "paymentengineext.zip"
                }
            Case Else
                Return New HashSet(Of String) From {
                    $"{Program}.zip"
                }
        End Select
    End Function

    ''' <summary>
    ''' Mirrors GetFilesToDownload's grouping, so grouped keys install as "paymentengineext" and the
    ''' rest keep their key.
    ''' </summary>
    Private Function GetInstallFileName(ByVal Program As String) As String
        Select Case Program
            Case "x", "pc", "pc_inp", "pc_ip", "bbpos", "emvzero", "paymentengineext"
                Return "paymentengineext"
            Case Else
                Return Program
        End Select
    End Function

    Private Sub StartInstaller(ByVal ProgramInfo As ProgramInfo, ByVal Steps As StepPanels.StepPanel())
        Dim UpdaterForm = New frmInstaller(ProgramInfo, Steps)
        UpdaterForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Returns False when the process is not running; Retry re-checks recursively, and Cancel
    ''' returns True, meaning the user gave up while the process still runs.
    ''' </summary>
    Friend Function CloseIfRunning(ByVal ProcessName As String) As Boolean
        If Not ProcessRunning(ProcessName) Then Return False
        If MsgBox($"An instance of {ProcessName} is currently runnning.{vbCrLf}Please close {ProcessName} and try again.", MsgBoxStyle.RetryCancel, "Updater") = MsgBoxResult.Retry Then
            Return CloseIfRunning(ProcessName)
        Else
            Logger.Log("Canceled by user")
            Return True
        End If
    End Function

    Private Function ProcessRunning(ByVal ProcessName As String) As Boolean
        ' Matches by process name without extension; any instance on the local machine counts.
        Dim processes() As Process = Process.GetProcessesByName(ProcessName)
        Return processes.Length > 0
    End Function

End Module
