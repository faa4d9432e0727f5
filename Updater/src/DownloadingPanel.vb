' Drives the download step of an update wizard: the user starts the download, then each file in
' Program.FilesToDownload is fetched from the CDN into the install directory. Existing files may
' be backed up, and zip archives are unpacked and deleted. For the "paymentengine" program, a COM
' DLL is then unregistered and re-registered with RegAsm. Everything runs on the UI thread, so
' progress is shown through Application.DoEvents. Two flags, DownloadComplete and
' IsInMiddleOfDownload, decide whether the wizard's Next and Back buttons are disabled. Option
' Compare Text makes the "=" and "<>" string comparisons here case-insensitive, but not the
' EndsWith calls.
Option Compare Text
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Ionic.Zip
Imports xCore
Imports xCore.xIO
Imports xCore.xWeb

Public Class DownloadingPanel
    Inherits StepPanels.StepPanel

#Region "Constants"
    ''' <summary>
    ''' The {PROGRAM} token is replaced with Program.FriendlyName in Setup.
    ''' </summary>
    Private Shared DownloadHeaderText As String = "Downloading '{PROGRAM}'"
    ''' <summary>
    ''' The CDN root that GetDownloadUrl prefixes to every relative file path.
    ''' </summary>
    Private BaseDownloadUrl As String = xCore.xGateway.Url(xCore.xGateway.eHost.CDN, "dl/")
#End Region

    ''' <summary>
    ''' This panel supplies SelectedVersion, whose fields set the labels in Setup and the URL
    ''' segments in GetDownloadUrl.
    ''' </summary>
    Private DownloadSelectionPanel As DownloadSelectionPanel

#Region "Constructors"
    Public Sub New(Optional ByVal DownloadSelectionPanel As DownloadSelectionPanel = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AllowSkip = False
        DisableBackReason = "You cannot go back at this stage."
        DisableNextReason = "Please wait." & vbLf & "Download is not completed."

        ' When no panel is passed in, a fresh one is created and CleanUp is called on it, so
        ' SelectedVersion still has a source.
        If DownloadSelectionPanel Is Nothing Then
            Me.DownloadSelectionPanel = New DownloadSelectionPanel()
            Me.DownloadSelectionPanel.CleanUp()
        Else
            Me.DownloadSelectionPanel = DownloadSelectionPanel
        End If
    End Sub
#End Region

#Region "Functions"
    Public Overrides Sub CleanUp()
    End Sub

    ''' <summary>
    ''' Resets the panel for a new visit: labels come from SelectedVersion, the bar is set to 0 of
    ''' 100, and PostDownload clears the busy flag and re-enables Start. It always returns True.
    ''' </summary>
    Public Overrides Function Setup() As Boolean
        StartDownloadBtn.Text = "Start"
        DownloadComplete = False
        DownloadHeaderLbl.Text = DownloadHeaderText.Replace("{PROGRAM}", Program.FriendlyName)
        OsBitVersionLbl.Text = DownloadSelectionPanel.SelectedVersion.FriendlyOsVersion
        DotNetVersionLbl.Text = DownloadSelectionPanel.SelectedVersion.FriendlyDotNetVersion
        ReleaseVersionLbl.Text = String.Format("{0} ({1})", DownloadSelectionPanel.SelectedVersion.VersionNumber, DownloadSelectionPanel.SelectedVersion.FriendlyReleaseType)
        DownloadProgressBar.Maximum = 100
        DownloadInfoTxtBox.Text = ""
        DownloadProgressLbl.Text = "Click 'Start' To Begin Download"
        StartDownloadBtn.Visible = True
        DownloadProgressBar.Value = 0
        ' A retry or a revisit would otherwise leave the Start button disabled after an earlier
        ' PreDownload.
        PostDownload()

        Return True
    End Function

    Public Overrides Function DisableNextButton() As Boolean
        Return Not DownloadComplete
    End Function

    Public Overrides Function DisableBackButton() As Boolean
        Return IsInMiddleOfDownload
    End Function
#End Region

#Region "Backwork"
    ''' <summary>
    ''' The catch only logs, so a failure leaves DownloadComplete False and Next disabled, with the
    ''' button relabelled "Retry". Finally always re-enables the button.
    ''' </summary>
    Private Sub Start()
        PreDownload()

        Try
            Logger.Log("Enter")
            Download()
            If Program.Name = "paymentengine" Then
                PERoutine()
            End If

            AddDownloadInfo("Files Downloaded Successfully")
            ' Adding Maximum + 1 to the current value is clamped by UpdateDownloadProgress, so the
            ' bar ends full whatever it held before.
            UpdateDownloadProgress(DownloadProgressBar.Maximum + 1, "Download Complete")
            StartDownloadBtn.Visible = False
            DownloadComplete = True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            StartDownloadBtn.Text = "Retry"
            DownloadInfoTxtBox.AppendText("-" & Environment.NewLine)
        Finally
            PostDownload()
            Logger.Log("Exit")
        End Try
    End Sub

    Private DownloadComplete As Boolean = False
    Private IsInMiddleOfDownload As Boolean = False
    ''' <summary>
    ''' The button is disabled here and re-enabled in PostDownload, and each change fires
    ''' Button_EnabledChanged to recolour it.
    ''' </summary>
    Private Sub PreDownload()
        IsInMiddleOfDownload = True
        StartDownloadBtn.Enabled = False
    End Sub

    Private Sub PostDownload()
        IsInMiddleOfDownload = False
        StartDownloadBtn.Enabled = True
    End Sub

    ''' <summary>
    ''' Progress budget when the bar starts at 0: +5 if the directory is created, +5 for
    ''' downloading, 40 split across the files, +5 for backup, +10 for extraction, and 50 split
    ''' across the zips. Sums past 100 are clamped.
    ''' </summary>
    Private Sub Download()
        Try
            Logger.Log("Downloading Files")
            'If the installation directory doesnt exists, create it
            If Not Directory.Exists(Program.InstallDirectory) Then
                UpdateDownloadProgress(5, "Creating Installation Directory...")
                AddDownloadInfo("Creating Installation Directory: " & Program.InstallDirectory)
                Directory.CreateDirectory(Program.InstallDirectory)
            End If

            UpdateDownloadProgress(5, "Downloading Files...")
            ' This is integer division, so with 3 files each adds 13 and the total is 39. An empty
            ' file list makes this division throw, which the catch below reports as "Download
            ' Failed".
            Dim PercentageForDownload As Integer = 40 \ Program.FilesToDownload.Count
            For Each fileFullName In Program.FilesToDownload
                ' For "App.Core.zip" the parts are App, Core and zip. Take keeps the first two,
                ' giving the name "App.Core" and the extension "zip". A name with no dot has one
                ' part and is rejected.
                Dim fileNameParts = fileFullName.Split("."c)
                If fileNameParts.Length < 2 Then
                    Throw New Exception("Invalid: File Name (DL1)")
                End If

                Dim SplitFileName = fileNameParts.ToList().Take(Math.Max(fileNameParts.Length - 1, 1))
                Dim FileName As String = solvodexExtensions.ToJoin(SplitFileName.ToList(), ".")
                Dim FileExtension As String = fileNameParts.Reverse().First()

                ' The file is saved in the install directory under its original name, which later
                ' steps rebuild with Path.Combine.
                DownloadFile(GetDownloadUrl(FileName, FileExtension), Path.Combine(Program.InstallDirectory, FileName & "." & FileExtension))
                UpdateDownloadProgress(PercentageForDownload)

                'Wait a short time before continuing. This  gives the user time to read any info added to the download info box
                Thread.Sleep(100)
            Next

            ' Backup runs only when Utilities agrees and the directory holds at least one file
            ' besides version.txt. It comes after the downloads but before extraction, so the
            ' files inside the downloaded zips can be read for backup before they are overwritten.
            If Utilities.ShouldBackupExistingFiles(Program.Name, Program.InstallDirectory) AndAlso _
               Directory.EnumerateFiles(Program.InstallDirectory).Where(Function(x) Path.GetFileName(x) <> "version.txt").Count > 0 Then
                UpdateDownloadProgress(5, "Backing Up Existing Files...")
                AddDownloadInfo("Backing up existing files")

                Dim ExistingDLLs As IEnumerable(Of String) = New List(Of String)
                For Each FullFileName In Program.FilesToDownload
                    If FullFileName.EndsWith(".zip") Then
                        'If the file we are downloading is a zip file then lets look at them files INSIDE the zip file
                        ExistingDLLs = GetFileNamesInZip(Path.Combine(Program.InstallDirectory, FullFileName))
                        Utilities.BackupExistingFiles(Program.InstallDirectory, ExistingDLLs)
                        Thread.Sleep(10)
                    End If
                Next
                Thread.Sleep(100)
                AddDownloadInfo("Backup Succeeded")
            End If

            Thread.Sleep(250)
            UpdateDownloadProgress(10, "Extracting Files...")
            ' Each zip gets an equal integer share of 50, so 2 zips give 25 each. With no .zip
            ' file in the list the divisor is 0 and this throws.
            PercentageForDownload = 50 \ (From x In Program.FilesToDownload Where x.EndsWith(".zip")).ToArray().Length
            For Each fullFilePath In Program.FilesToDownload
                If fullFilePath.EndsWith(".zip") Then
                    AddDownloadInfo(Convert.ToString("Extracting ") & fullFilePath)
                    ExtractZipFile(Path.Combine(Program.InstallDirectory, fullFilePath), PercentageForDownload)
                    Thread.Sleep(10)
                End If
                Thread.Sleep(100)
            Next

            ' This runs only after every file is fetched and extracted, so a failed run never
            ' records the directory.
            Utilities.SaveLastDownloadLocationFromRegistry(Program.Name, Program.InstallDirectory)
        Catch ex As Exception
            ' Minimum - 1 falls below the minimum, which makes UpdateDownloadProgress reset the
            ' bar to its minimum.
            UpdateDownloadProgress(DownloadProgressBar.Minimum - 1, "Download Failed")
            AddDownloadInfo("Download Failed: " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
            ' Whatever Logger.LogException returns is thrown, so Start's catch handles it.
            Throw Logger.LogException(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Gets the names of all files in a zip file
    ''' </summary>
    ''' <param name="ZipLocation">The location at which the zip file is located at.</param>
    ''' <returns>An enumerable list of file names as strings</returns>
    ''' <exception cref="Exception">When the zip file could not be located</exception>
    Private Function GetFileNamesInZip(ZipLocation As String) As IEnumerable(Of String)
        Dim FileList As New List(Of String)
        If Not File.Exists(ZipLocation) Then
            Throw New Exception(Convert.ToString("Could not find zip file at (") & ZipLocation & ")")
        End If

        Using x As ZipFile = ZipFile.Read(ZipLocation)
            If x IsNot Nothing Then
                ' Entry names are lowercased, so the backup step matches them without regard to
                ' case.
                FileList.AddRange(From f As ZipEntry In x Select f.FileName.ToLower())
            End If
        End Using
        Return FileList
    End Function

    ''' <summary>
    ''' Extracts the specified zip file
    ''' </summary>
    ''' <param name="ZipLocation">The location at which the zip file is located at.</param>
    ''' <param name="TotalPercentageForFile">The amount of total progress which extracting this file should occupy. The total amount that can be used is 95-DownloadProgressBar.Value(gets custom to each file)</param>
    ''' <exception cref="Exception">When the zip file could not be located</exception>
    Private Sub ExtractZipFile(ZipLocation As String, TotalPercentageForFile As Integer)
        If Not File.Exists(ZipLocation) Then
            Throw New Exception(Convert.ToString("Could not find file to extract (") & ZipLocation & ")")
        End If

        Using x As ZipFile = ZipFile.Read(ZipLocation)
            ' This value is computed but not used by the loop below.
            Dim PercentageLeft As Integer = 100 - DownloadProgressBar.Value
            ' The integer division runs before the conversion: a share of 50 over 8 entries gives
            ' 6 per entry, so 2 points of the share are never added.
            Dim PercentagePerFile As Decimal = CDec(TotalPercentageForFile \ x.Count)
            For intCounter As Integer = 0 To x.Count - 1
                AddDownloadInfo("Extracting: " & x(intCounter).FileName)
                UpdateDownloadProgress(Convert.ToInt32(PercentagePerFile))
                ' Entries go to the zip's own folder, which is the install directory, and existing
                ' files are overwritten without a prompt.
                x(intCounter).Extract(Directory.GetParent(ZipLocation).ToString(), ExtractExistingFileAction.OverwriteSilently)
            Next
        End Using

        ' The archive is removed only after every entry has been extracted. An exception inside
        ' the loop leaves it on disk.
        File.Delete(ZipLocation)
        ' Good to clean this up
    End Sub

    Private Sub AddDownloadInfo(ByVal Message As String)
        DownloadInfoTxtBox.AppendText(Message & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' The value passed in is a step added to the bar, not a position. The sum is clamped to
    ''' Maximum, and any value below Minimum resets the bar. DoEvents lets the form repaint while
    ''' this work holds the UI thread.
    ''' </summary>
    Private Sub UpdateDownloadProgress(ByVal progress As Integer, Optional ByVal Message As String = Nothing)
        If Message IsNot Nothing Then DownloadProgressLbl.Text = Message
        If (progress < DownloadProgressBar.Minimum) Then
            DownloadProgressBar.Value = DownloadProgressBar.Minimum
        Else
            progress = (progress + DownloadProgressBar.Value)
            DownloadProgressBar.Value = Math.Min(DownloadProgressBar.Maximum, progress) ' Make sure we do not go over the max
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' This is public, unlike the other helpers. On failure it writes a line to the info box and
    ''' rethrows, so Download's catch marks the whole run as failed.
    ''' </summary>
    Public Sub DownloadFile(ByVal DownloadFromUrl As String, ByVal SaveToFilePath As String)
        Try
            xCore.xWeb.DownloadFile(DownloadFromUrl, SaveToFilePath, 120000, "", False)
            ' WebClient download of the same file.
            Dim webClient As New WebClient()
            webClient.DownloadFile(DownloadFromUrl, SaveToFilePath)
            AddDownloadInfo(SaveToFilePath & Convert.ToString(" Downloaded Successfully"))
        Catch ex As Exception
            AddDownloadInfo(SaveToFilePath & Convert.ToString(" Download Failed"))
            Throw ex
        End Try
    End Sub

    Private Function GetDownloadUrl(ByVal FileName As String, ByVal FileExtension As String) As String
        ' The template uses slots {0} and {1} both as folder names and in the file name. Slot {4}
        ' is the release-type suffix, which is empty when there is no release type.
        Const BaseFileNameUri = "{0}/{1}/{0}_{1}_{2}_{3}{4}.{5}"
        ' The object array is ordered to match slots {0} to {5}: file name, version number, OS,
        ' .NET version, suffix and extension.
        Dim OurUri = xCore.solvodexCore.F(BaseFileNameUri, New Object() {FileName, DownloadSelectionPanel.SelectedVersion.VersionNumber, _
                                 DownloadSelectionPanel.SelectedVersion.OsVersion, _
                                 DownloadSelectionPanel.SelectedVersion.DotNetVersion, _
                                 If(DownloadSelectionPanel.SelectedVersion.ReleaseType <> "", "-" & DownloadSelectionPanel.SelectedVersion.ReleaseType, ""), _
                                 FileExtension})

        ' Path.Combine may join with a backslash, so every backslash is turned into "/" to keep a
        ' valid URL.
        Return Path.Combine(BaseDownloadUrl, OurUri).Replace("\", "/")
    End Function
#End Region

#Region "PE Stuff"
    Private Sub PERoutine()
        Try
            Logger.Log("Enter")
            RegisterDLL()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' The "anycpu" OS version runs both the 64-bit and the 32-bit RegAsm, while "x64" and "x86"
    ''' run one each. Success is judged by whether every captured output contains the expected
    ''' phrase, compared in lowercase.
    ''' </summary>
    Private Sub RegisterDLL()
        Try
            Logger.Log("Enter")
            Dim Unregistered As New List(Of String)()
            ' A step of 0 leaves the bar where it is and only changes the label.
            UpdateDownloadProgress(0, "Unregistering...")

            If DownloadSelectionPanel.SelectedVersion.OsVersion.In(New String() {"x64", "anycpu"}) Then
                Unregistered.Add(Process_Start("C:\Windows\Microsoft.NET\Framework64\v4.0.30319\RegAsm", "/nologo /u               ""PaymentAppCOM.dll""", Program.InstallDirectory, 30000, False))
            End If
            If DownloadSelectionPanel.SelectedVersion.OsVersion.In(New String() {"x86", "anycpu"}) Then
                Unregistered.Add(Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm", "/nologo /u               ""PaymentAppCOM.dll""", Program.InstallDirectory, 30000, False))
            End If

            Thread.Sleep(250)
            ' All is true on an empty list, so an OS version that matches neither array counts as
            ' success.
            If Unregistered.All(Function(r) r.ToLower().Contains("types un-registered successfully")) Then
                AddDownloadInfo("Types unregistered successfully")
            Else
                AddDownloadInfo("Error: Unable to unregister")
                ' An unregister failure can be overridden by the user, but a register failure
                ' below always aborts.
                If MessageBox.Show("Unable to unregister" & vbNewLine & "Continue?", "Updater", _
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.No Then
                    Throw New Exception("Unable to unregister")
                End If
            End If

            UpdateDownloadProgress(0, "Registering...")
            Dim Registered As New List(Of String)()
            If DownloadSelectionPanel.SelectedVersion.OsVersion.In(New String() {"x64", "anycpu"}) Then
                Registered.Add(Process_Start("C:\Windows\Microsoft.NET\Framework64\v4.0.30319\RegAsm", "/nologo /Codebase /tlb   ""PaymentAppCOM.dll""", Program.InstallDirectory, 30000, False))
            End If
            If DownloadSelectionPanel.SelectedVersion.OsVersion.In(New String() {"x86", "anycpu"}) Then
                Registered.Add(Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm", "/nologo /Codebase /tlb   ""PaymentAppCOM.dll""", Program.InstallDirectory, 30000, False))
            End If

            Thread.Sleep(250)

            If Registered.All(Function(r) r.ToLower().Contains("types registered successfully")) Then
                AddDownloadInfo("Types registered in: " & Program.InstallDirectory)
                UpdateDownloadProgress(0, "Types registered successfully")
            Else
                MessageBox.Show("Unable to register.", "Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
                AddDownloadInfo("Error: Unable to register.")
                UpdateDownloadProgress(0, "Error: Unable to register.")
                Throw New Exception("Unable to register.")
            End If

            Thread.Sleep(250)
        Catch ex As Exception
            ' The exception is logged and rethrown, so PERoutine and then Start see it, and Start
            ' offers Retry.
            Logger.LogException(ex, "")
            AddDownloadInfo("Error: Unable to register")
            UpdateDownloadProgress(0, " ")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Each base name is the text before its first dot, so "App.Core.zip" gives "App". The loop
    ''' stops at the first name for which CloseIfRunning returns True, and Start runs either way.
    ''' </summary>
    Private Sub StartDownloadBtn_Click(sender As Object, e As EventArgs) Handles StartDownloadBtn.Click
        DownloadProgressBar.Value = DownloadProgressBar.Minimum
        For Each ff As String In Program.FilesToDownload
            If CloseIfRunning(ff.Split("."c)(0)) Then
                Exit For ' End the loop
            End If
        Next

        Start()
    End Sub

    Private Sub Button_EnabledChanged(Sender As Object, E As EventArgs) Handles StartDownloadBtn.EnabledChanged
        Dim btn = DirectCast(Sender, Button)
        ' The enabled and disabled states each get their own background colour, so the paused
        ' state is visible.
        btn.BackColor = If(btn.Enabled, Color.FromArgb(229, 22, 70), Color.FromArgb(201, 207, 213))
    End Sub
#End Region

End Class
