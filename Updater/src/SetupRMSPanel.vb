' Runs a wizard panel that installs the ticked integration items: COM registration of the
' program's assembly through RegAsm, hook entries in the registry, and copies of report and status
' files into the RMS install folders. The Start/Retry button calls Start, which counts the ticked
' options, locks the panel with PreStart, runs each ticked item in turn and unlocks it again with
' PostStart. Each item reports through AddSetupInfo and UpdateSetupProgress, which scales its step
' sizes by Selections divided by Selected. Items log and rethrow their failures so Start can mark
' the run as failed, and only a run with no exception sets SetupComplete, which enables Next.
#Region "Imports"

Imports System.Threading
Imports System.IO
Imports Microsoft.Win32
Imports xCore

#End Region

Public Class SetupRMSPanel

#Region "Variables"

    ''' <summary>
    ''' Set only after a run with no exception, and read by DisableNextButton to decide whether Next
    ''' is enabled.
    ''' </summary>
    Private SetupComplete As Boolean = False

    ''' <summary>
    ''' Total number of options, used to size the progress bar and to scale each step by Selections
    ''' / Selected.
    ''' </summary>
    Private Selections As Integer = 4
    ''' <summary>
    ''' Number of ticked options, recounted on each Start before any progress update divides by it.
    ''' </summary>
    Private Selected As Integer
#End Region

    Sub New()
        InitializeComponent()

        SetupHeaderLbl.Text = SetupHeaderLbl.Text.Replace("{PROGRAM}", Program.FriendlyName)

        DisableBackReason = "You cannot go back at this stage."
        DisableNextReason = "Setup is not complete."

    End Sub

    Public Overrides Function Setup() As Boolean

        ' Setup resets the bar to 0 of 400 (4 × 100), clears the log and leaves the panel unlocked
        ' for the user to choose options.
        SkipNext = 0

        SetupProgressBar.Maximum = Selections * 100
        SetupInfoTxtBox.Text = ""
        SetupProgressBar.Value = 0

        PostStart()

        Return True

    End Function

    Public Overrides Sub CleanUp()

    End Sub

    Private Sub Start()

        ' With nothing ticked the run stops here, before PreStart, so the panel stays unlocked.
        Selected = 0
        If RegisterRMSCB.Checked Then Selected += 1
        If HooksCB.Checked Then Selected += 1
        If StatusCB.Checked Then Selected += 1
        If ReportsCB.Checked Then Selected += 1

        If Selected = 0 Then
            MessageBox.Show("Nothing selected.", "Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Exit Sub
        End If

        PreStart()

        Try
            If RegisterRMSCB.Checked Then RegisterRMS(Program.InstallDirectory)
            If HooksCB.Checked Then AddRMSHooks()
            If ReportsCB.Checked Then AddRmsReports(Program.InstallDirectory)
            If StatusCB.Checked Then AddRmsStatus(Program.InstallDirectory)

            ' Maximum + 1 is scaled and added to the current value, then clamped to Maximum, so
            ' the bar always ends full on success.
            UpdateSetupProgress(SetupProgressBar.Maximum + 1, "Setup Complete")
            SetupComplete = True
            StartRetrySetupBtn.Text = "Retry"
            PostStart()

            ' Set after PostStart, because PostStart turns skipping back on.
            AllowSkip = False

        Catch ex As Exception
            ' The inner exception's message is shown when there is one, otherwise the exception's
            ' own message.
            AddSetupInfo("Setup Failed: " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))

            ' Minimum - 1 stays negative after scaling, so UpdateSetupProgress resets the bar to
            ' Minimum.
            UpdateSetupProgress(SetupProgressBar.Minimum - 1, "Setup Failed")
            StartRetrySetupBtn.Text = "Retry"
            SetupInfoTxtBox.AppendText("-" & Environment.NewLine)
            PostStart()

        End Try

    End Sub

    Private Sub PostStart()

        StartRetrySetupBtn.Enabled = True

        AllowSkip = True
        AllowBack = True


        For Each Ctrl As Control In OptionsGB.Controls
            Ctrl.Enabled = True
        Next

    End Sub

    Private Sub PreStart()

        StartRetrySetupBtn.Enabled = False

        AllowSkip = False
        AllowBack = False

        For Each Ctrl As Control In OptionsGB.Controls
            Ctrl.Enabled = False
        Next

    End Sub

#Region "Setup Items"

#Region "Add COM Registration"
    Private Sub RegisterRMS(ByVal Location As String)

        Try

            Logger.Log("Enter")

            UpdateSetupProgress(33, "Unregistering...")
            ' Unregisters first so the registration that follows starts from a clean state, and
            ' success is judged by searching the returned output text.
            Dim UO As String = xIO.Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm", "/nologo /u /verbose               ""DalsafenRMS.dll""", Location, 30000, False)
            Thread.Sleep(250)

            If UO.Contains("Types un-registered successfully") Then
                AddSetupInfo("Types unregistered successfully")
            Else
                AddSetupInfo("Error: Unable to unregister")
                ' An unregister failure can be waved through by the user. Answering No throws,
                ' which ends the whole run.
                If MessageBox.Show("Unable to unregister" & vbNewLine & "Continue?", "Updater", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.No Then
                    Throw New Exception("Unable to unregister")
                End If
            End If

            UpdateSetupProgress(33, "Registering...")
            Dim R As String = xIO.Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm", "/nologo /Codebase /tlb /verbose  ""DalsafenRMS.dll""", Location, 30000, False)
            Thread.Sleep(250)

            ' A failed registration always throws, unlike the unregister step.
            If R.Contains("Types registered successfully") Then
                AddSetupInfo("Types registered in: " & Location)
                UpdateSetupProgress(33, "Types registered successfully")
            Else
                MessageBox.Show("Unable to register.", "Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
                AddSetupInfo("Error: Unable to register.")
                UpdateSetupProgress(33, "Error: Unable to register.")
                Throw New Exception("Unable to register.")
            End If
            Thread.Sleep(250)

        Catch ex As Exception
            Logger.LogException(ex, "")

            AddSetupInfo("Error: Unable to register")
            UpdateSetupProgress(0, " ")
            ' Rethrows so Start's handler reports the run as failed.
            Throw
        Finally
            Logger.Log("Exit")

        End Try

    End Sub
#End Region

#Region "Add RMS Hook"
    Private Sub AddRMSHooks()
        UpdateSetupProgress(33, "Adding DalsafenRMS.Receipt...")
        AddRMSHook("1", "DalsafenRMS.Receipt", "1")
        Thread.Sleep(100)

        UpdateSetupProgress(33, "Adding DalsafenRMS.Payment...")
        AddRMSHook("15", "DalsafenRMS.Payment", "1")
        Thread.Sleep(100)

        UpdateSetupProgress(33, "Adding DalsafenRMS.InitializeTransaction...")
        AddRMSHook("6", "DalsafenRMS.InitializeTransaction", "1")
        Thread.Sleep(100)
    End Sub

    Private Sub AddRMSHook(ByVal HookType As String, ByVal ObjectName As String, ByVal Parameter As String)

        Try

            Logger.Log("Enter")

            ' On a 64-bit OS the path goes through Wow6432Node, the 32-bit registry view.
            Dim Path As String = F("SOFTWARE\{0}Microsoft\Retail Management System\Store Operations\Hooks", If(Environment.Is64BitOperatingSystem, "Wow6432Node\", ""))
            Dim Location As String

            ' Skips the add when any existing hook subkey already has the same ObjectName, leaving
            ' Count unchanged. Exit Sub still runs the Finally block.
            For Each Subkey As String In Registry.LocalMachine.OpenSubKey(Path, True).GetSubKeyNames
                Location = Path & "\" & Subkey
                If Registry.LocalMachine.OpenSubKey(Location).GetValue("ObjectName").Equals(ObjectName) Then
                    AddSetupInfo("Hook for " & ObjectName & " already added")
                    Exit Sub
                End If
            Next

            Dim Hooks As RegistryKey = Registry.LocalMachine.OpenSubKey(Path, True)
            ' Count is stored as a string. With Count "7", the new hook goes in subkey "007" and
            ' Count becomes "8".
            Dim HookCount As Integer = NzInt(Hooks.GetValue("Count"), 0)

            Hooks.SetValue("Count", CStr(HookCount + 1), RegistryValueKind.String)
            Dim Hook As RegistryKey = Registry.LocalMachine.CreateSubKey(Path & "\" & HookCount.ToString("000"))
            Hook.SetValue("HookType", HookType)
            Hook.SetValue("ObjectName", ObjectName)
            Hook.SetValue("Parameter", Parameter)

            AddSetupInfo("Hook for " & ObjectName & " added")

        Catch ex As Exception
            Logger.LogException(ex, "")

            AddSetupInfo("Error: Could not add hook for " + ObjectName)
            UpdateSetupProgress(0, " ")
            Throw
        Finally
            Logger.Log("Exit")

        End Try

    End Sub

    Private Sub RemoveRMSHook(ByVal HookType As String, ByVal ObjectName As String, ByVal Parameter As String)

    End Sub
#End Region

#Region "Configure RMS"
    Private Sub UpdateRMSReceipt()
    End Sub

#End Region

#Region "Add RMS Reports"
    Private Sub AddRmsReports(ByVal parentDirectory As String)

        Try

            Logger.Log("Enter")

            UpdateSetupProgress(33, "Adding custom reports to RMS Reports...")
            ' On a 64-bit OS the folder sits under "Program Files (x86)".
            Dim rmsReportDirectory As String = F("C:\Program Files{0}\Microsoft Retail Management System\Store Operations\Reports", If(Environment.Is64BitOperatingSystem, " (x86)", ""))
            Thread.Sleep(100)

            UpdateSetupProgress(33, "Adding custom reports to RMS Token Reports...")
            ' Passing True overwrites any copy already in the reports folder, so a retry can run
            ' again.
            File.Copy(Path.Combine(parentDirectory, "Reports", "Custom - Belvilix Token Report.qrp"), Path.Combine(rmsReportDirectory, "Custom - Belvilix Token Report.qrp"), True)
            Thread.Sleep(100)

            File.Copy(Path.Combine(parentDirectory, "Reports", "Custom - Belvilix Transaction Report.qrp"), Path.Combine(rmsReportDirectory, "Custom - Belvilix Transaction Report.qrp"), True)

            UpdateSetupProgress(33, "Adding custom reports to RMS Transaction Reports...")
            Thread.Sleep(100)

        Catch ex As Exception
            Logger.LogException(ex, "")

            AddSetupInfo("Error: Could not add custom reports")
            UpdateSetupProgress(50, " ")
            Throw
        Finally
            Logger.Log("Exit")

        End Try

    End Sub
#End Region

#Region "Add RMS Status"
    Private Sub AddRmsStatus(ByVal parentDirectory As String)

        Try

            Logger.Log("Enter")

            UpdateSetupProgress(33, "Adding custom info to RMS Status...")
            Dim rmsStatusDirectory As String = F("C:\Program Files{0}\Microsoft Retail Management System\Store Operations\HTML", If(Environment.Is64BitOperatingSystem, " (x86)", ""))
            Thread.Sleep(100)

            ' Overwrites any existing status page in the HTML folder.
            File.Copy(Path.Combine(parentDirectory, "Status", "Belvilix Status Update.htm"), Path.Combine(rmsStatusDirectory, "Belvilix Status Update.htm"), True)

            UpdateSetupProgress(33, "Adding Update.html to RMS Status...")
            Thread.Sleep(100)

            AddSetupInfo("Belvilix Status Update.htm added")

            UpdateSetupProgress(33, "Adding Report.qrp to RMS Status...")
            Thread.Sleep(250)

            AddSetupInfo("Belvilix Transaction Report.qrp added")

        Catch ex As Exception
            Logger.LogException(ex, "")

            AddSetupInfo("Error: Could not add custom info to RMS Status")
            UpdateSetupProgress(50, " ")
            Throw
        Finally
            Logger.Log("Exit")

        End Try

    End Sub
#End Region
#End Region

#Region "Buttons"
    Private Sub StartRetryBtn_Click(sender As Object, e As EventArgs) Handles StartRetrySetupBtn.Click
        Start()
    End Sub
#End Region

#Region "Panel Properties"
    Public Overrides Function DisableBackButton() As Boolean
        Return True
    End Function

    Public Overrides Function DisableNextButton() As Boolean
        Return Not SetupComplete
    End Function

    Public Overrides Sub Skip()
        ' Skipping asks the wizard to jump straight to its last step.
        GoToLastStep = True
    End Sub
#End Region

#Region "Setup Progress"

    Private Sub AddSetupInfo(ByVal message As String)
        SetupInfoTxtBox.AppendText(message & Environment.NewLine)
    End Sub

    Private Sub UpdateSetupProgress(ByVal progress As Integer, Optional ByVal message As String = Nothing)

        If message IsNot Nothing Then SetupProgressLbl.Text = message
        ' Scales the step by Selections / Selected, rounded by CInt. With 2 ticked the factor is
        ' 2, so 33 becomes 66. With 3 ticked, 4 / 3 rounds to 1, so 33 stays 33.
        progress *= CInt(Selections / Selected)

        If progress < SetupProgressBar.Minimum Then
            SetupProgressBar.Value = SetupProgressBar.Minimum
        Else
            ' Progress adds to the current value rather than replacing it, and is clamped to
            ' Maximum.
            progress += SetupProgressBar.Value
            SetupProgressBar.Value = Math.Min(progress, SetupProgressBar.Maximum)

        End If

        ' Lets the form repaint between steps, because the setup work runs on the UI thread.
        Application.DoEvents()

    End Sub

#End Region

    Private Sub Button_EnabledChanged(ByVal Sender As System.Object, ByVal E As System.EventArgs) Handles StartRetrySetupBtn.EnabledChanged
        Dim B As Button = DirectCast(Sender, Button)

        If B.Enabled Then
            ' Colours the Start/Retry button by its enabled state, so the locking done by PreStart
            ' and PostStart is visible.
            B.BackColor = Color.FromArgb(229, 22, 70)
        Else
            B.BackColor = Color.FromArgb(201, 207, 213)

        End If
    End Sub
End Class
