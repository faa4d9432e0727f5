Option Compare Text

Imports Ionic.Zip
Imports System.IO
Imports xCore

Module Utilities
    Private Const BelvilixRegistryRootSubkey As String = "SOFTWARE\Belvilix"
    Private Const LastDownloadLocationKey As String = "LastDownloadLocation"
    Private Const LastDownloadTimeKey As String = "LastDownloadTime"

    Friend Function GetTaskbarDirectory() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Internet Explorer\Quick Launch\User Pinned\TaskBar")
    End Function

    Friend Sub CreateShortcut(ByVal TargetName As String, _
                              ByVal ShortCutPath As String, _
                              ByVal ShortCutName As String, _
                              Optional ByVal Hotkey As String = "")
        Try
            Dim Shell As IWshRuntimeLibrary.IWshShell_Class
            Dim ShortCut As IWshRuntimeLibrary.IWshShortcut

            Shell = New IWshRuntimeLibrary.IWshShell_Class
            ShortCut = Shell.CreateShortcut(Path.Combine(ShortCutPath, ShortCutName & ".lnk"))
            ShortCut.TargetPath = TargetName
            ShortCut.WindowStyle = 1
            ShortCut.Hotkey = Hotkey
            ShortCut.Save()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Friend Function DotNet45OrNewerInstalled() As Boolean
        Using NDP45KeyHK As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            Return (NDP45KeyHK IsNot Nothing AndAlso NDP45KeyHK.GetValue("Release") IsNot Nothing AndAlso CInt(NDP45KeyHK.GetValue("Release")) >= 378389)
        End Using
    End Function

    Friend Function DotNet48OrNewerInstalled() As Boolean
        Using NDP48KeyHK As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            Return (NDP48KeyHK IsNot Nothing AndAlso NDP48KeyHK.GetValue("Release") IsNot Nothing AndAlso CInt(NDP48KeyHK.GetValue("Release")) >= 528040)
        End Using
    End Function

    Friend Function CLR4Installed() As Boolean
        Try
            Logger.Log("Enter")

            Using NDPKeyHK As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\")
                For Each S_VersionKey In NDPKeyHK.GetSubKeyNames

                    If S_VersionKey.StartsWith("v") Then

                        Using NDPVerKeyHK As Microsoft.Win32.RegistryKey = NDPKeyHK.OpenSubKey(S_VersionKey)
                        Dim S_NDPVersion As String = ""

                        ' Look for v4 CLR version
                        For Each S_Profile In NDPVerKeyHK.GetSubKeyNames
                            Using NDPProfileKeyHK As Microsoft.Win32.RegistryKey = NDPVerKeyHK.OpenSubKey(S_Profile)
                                S_NDPVersion = Nz(NDPProfileKeyHK.GetValue("Version", ""), "")
                            End Using

                            If S_NDPVersion.StartsWith("4") Then
                                Return True
                            End If
                        Next
                        End Using

                    End If
                Next
                Return False
            End Using

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Reads the last download location from the registry for a specific program.
    ''' </summary>
    ''' <param name="ProgramName">The program name whose last download location key should be read.</param>
    ''' <returns>The program's last download location.</returns>
    Public Function ReadLastDownloadLocationFromRegistry(ByVal ProgramName As String) As String
        Using RegKey_Belvilix = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(String.Format("{0}\{1}", BelvilixRegistryRootSubkey, ProgramName), False)
            If (RegKey_Belvilix Is Nothing) Then
                ' The Belvilix key doesn't exist, so there is no need to load from it.
                Return Nothing
            End If
            Dim LastDownloadLocationRegistryValueExists As Boolean = (System.Array.IndexOf(RegKey_Belvilix.GetValueNames(), LastDownloadLocationKey) > -1)
            Dim LastDownloadLocation As String = Nothing
            If LastDownloadLocationRegistryValueExists Then
                LastDownloadLocation = RegKey_Belvilix.GetValue(LastDownloadLocationKey).ToString()
            End If
            Return LastDownloadLocation
        End Using
    End Function

    ''' <summary>
    ''' Saves the download location to the registry for a specific program.
    ''' </summary>
    ''' <param name="ProgramName">The program name whose last download location key should be written.</param>
    ''' <param name="DownloadLocation">The location that the program's files have been downloaded to.</param>
    Public Sub SaveLastDownloadLocationFromRegistry(ByVal ProgramName As String, ByVal DownloadLocation As String)
        Dim RegKey_Belvilix = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(String.Format("{0}\{1}", BelvilixRegistryRootSubkey, ProgramName), True)
        If (RegKey_Belvilix Is Nothing) Then
            RegKey_Belvilix = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(String.Format("{0}\{1}", BelvilixRegistryRootSubkey, ProgramName))
        End If
        RegKey_Belvilix.SetValue(LastDownloadLocationKey, DownloadLocation)
        RegKey_Belvilix.SetValue(LastDownloadTimeKey, Date.Now.ToISO8601(True, True, 0))
        RegKey_Belvilix.Close()
    End Sub

    ''' <summary>
    ''' Decides if the existing files of a given program should be backed up before downloading and extracting new files.
    ''' </summary>
    ''' <param name="ProgramName">The program name whose last download location key should be read.</param>
    ''' <param name="DownloadLocation">The location the new files have been downloaded to.</param>
    ''' <returns>True if the previous files should be backed up before downloading new files.</returns>
    Public Function ShouldBackupExistingFiles(ByVal ProgramName As String, ByVal DownloadLocation As String) As Boolean
        Dim PreviousDownloadLocation As String = ReadLastDownloadLocationFromRegistry(ProgramName)
        Return Not PreviousDownloadLocation.IsNullOrWhiteSpace() AndAlso PreviousDownloadLocation = DownloadLocation
    End Function

    Public Sub BackupExistingFiles(ByVal ParentDir As String)
        BackupExistingFiles(ParentDir, Nothing)
    End Sub

    ''' <summary>
    ''' Backs up the current version of the files being updated to a subdirectory within the install location.
    ''' </summary>
    ''' <param name="ParentDir">The location that the existing files reside in.</param>
    ''' <param name="FilesToBackup">A collection of files within the directory to backup.</param>
    ''' <remarks>If FilesToBackup is Nothing, then all the files in ParentDir will be considered for backup.</remarks>
    Public Sub BackupExistingFiles(ByVal ParentDir As String, ByVal FilesToBackup As IEnumerable(Of String))
        Try
            Logger.Log("Enter")

            ParentDir = ParentDir.Replace("\", "/")
            Dim BackupZipPath = String.Join("/", New String() {ParentDir, "backups", Date.Now.ToString("yyyy_MM_dd_HH_mm_ss")})

            ' Create the backup directory if it doesn't exist.
            IO.Directory.CreateDirectory(IO.Path.Combine(ParentDir, "backups"))

            Dim InstallDirWithSlash As String = modUpdater.Program.InstallDirectory.Replace("\", "/") & "/"
            Dim ZipStream As New MemoryStream()

            ' Create the zip file for our backups.
            Using z As ZipFile = New ZipFile()

                ' Add the files to our backup.
                For Each File As String In Directory.GetFiles(ParentDir, "*.*", System.IO.SearchOption.AllDirectories)
                    File = File.Replace("\", "/")
                    If ShouldBackupFile(File.Replace(InstallDirWithSlash, ""), FilesToBackup) Then
                        Dim DirectoryName = IO.Path.GetDirectoryName(File.Replace(InstallDirWithSlash, ""))
                        z.AddFile(File, DirectoryName)
                    End If
                Next

                z.Save(ZipStream)
            End Using
            File.WriteAllBytes(BackupZipPath & ".zip", ZipStream.ToArray())
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Evaluates if a path contains a directory
    ''' </summary>
    ''' <param name="Path">The path to evaluate.</param>
    ''' <returns>True if the path contains a directory.</returns>
    Private Function PathContainsDirectory(ByVal Path As String) As Boolean
        Return Path.Contains("/") OrElse Path.Contains("\")
    End Function

    ''' <summary>
    ''' Decides if a file should be backed up before deleting it and extracting the new files.
    ''' </summary>
    ''' <param name="FileName">The name of the file.</param>
    ''' <param name="FilesToBackup">A collection of files to backup.</param>
    ''' <returns>True if the file should be backed up.</returns>
    ''' <remarks>If FilesToBackup is Nothing, then any file will attempt to be backed up.</remarks>
    Private Function ShouldBackupFile(ByVal FileName As String, ByVal FilesToBackup As IEnumerable(Of String)) As Boolean
        FileName = FileName.ToLower()

        If FileName.Contains("backups") OrElse FileName.Contains("update") OrElse FileName.Contains("version.txt") Then
            Return False
        End If

        Return FilesToBackup Is Nothing OrElse FilesToBackup.Where(Function(x) FileName = x.ToLower()).Count() > 0

    End Function

    Public Function ZipFiles(ByVal Dir As String) As Byte()
        Try
            Logger.Log("Enter")

            Dim ZipStream As New MemoryStream()

            ' Create the zip file for our results.
            Using z As ZipFile = New ZipFile()
                For Each File As String In Directory.GetFiles(Dir, "*.*", System.IO.SearchOption.AllDirectories)
                    Dim DirectoryName = IO.Path.GetDirectoryName(File.Replace(Dir, ""))
                    z.AddFile(File, DirectoryName)
                Next

                z.Save(ZipStream)
            End Using

            Return ZipStream.ToArray()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Sub Unregister(ByVal commandLine As System.Collections.ObjectModel.ReadOnlyCollection(Of String))
        Try
            Logger.Log("Enter")

            Dim SourceDirectory As String = Application.StartupPath
            If (commandLine.Count > 2) Then
                SourceDirectory = commandLine(2)
            End If
            Select Case commandLine.Skip(1).FirstOrDefault()
                Case "paymentappcom"
                    UnregisterPE(SourceDirectory)
                Case "dalsafenrms"
                    UnregisterRMS(SourceDirectory)
                Case Else
                    Throw New Exception($"Invalid argument {commandLine.Skip(1).FirstOrDefault()}")
            End Select
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Friend Sub UnregisterPE(ByVal AppDirectory As String)
        Try
            Logger.Log("Enter")

            Logger.Log("Startup directory: " & AppDirectory)

            Logger.Log("Un-registering DLLs 32 bit...")
            Dim RegAsm32Path As String = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm"
            Dim Results32Bit As String = xIO.Process_Start(RegAsm32Path, _
                        "/nologo /u " & _
                       "              ""PaymentAppCOM.dll""", _
                       AppDirectory, 30000, False)
            Logger.Log(Results32Bit)

            Logger.Log("Un-registering DLLs 64 bit...")
            Dim RegAsm64Path As String = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\RegAsm"
            Dim Results64Bit As String = xIO.Process_Start(RegAsm64Path, _
                        "/nologo /u " & _
                       "              ""PaymentAppCOM.dll""", _
                       AppDirectory, 30000, False)
            Logger.Log(Results64Bit)

            Logger.Log("Remove PaymentAppCom from Type Library")
            RemoveTLBFromReg("{1CCFE037-6C0E-4E33-92DA-4BC3BE772957}")
            Logger.Log("PaymentAppCom removed")

            Logger.Log("Remove Transaction Request from Type Library")
            RemoveComDllFromReg("{AF7BE22D-7B60-4FFD-8A38-254B90469153}")
            Logger.Log("Transaction Request removed")

            Logger.Log("Remove Transaction Response from Type Library")
            RemoveComDllFromReg("{566FBAC0-D999-4E24-BC5A-00A6F2D46365}")
            Logger.Log("Transaction Response removed")

            Logger.Log("Remove Device Functions from Type Library")
            RemoveComDllFromReg("{8A423120-E13D-4722-AA7D-731DC91EEC87}")
            Logger.Log("Device Functions removed")

            Dim ValidResults As Boolean = {Results32Bit, Results64Bit}.Any(Function(r) r.Contains("Types un-registered successfully"))

            If Not ValidResults Then
                Throw New Exception({Results32Bit, Results64Bit}.FirstOrDefault(Function(r) Not r.Contains("Types un-registered successfully")))
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Friend Sub UnregisterRMS(ByVal AppDirectory As String)
        Try
            Logger.Log("Enter")

            Logger.Log("Startup directory: " & AppDirectory)

            Logger.Log("Un-registering dll...")
            Dim DllResults As String = xIO.Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm", _
                        "/nologo /u /verbose " & _
                       "              ""DalsafenRMS.dll""", _
                       AppDirectory, 30000, False)
            Logger.Log(DllResults)

            Logger.Log("Un-registering exe...")
            Dim ExeResults As String = xIO.Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm", _
                        "/nologo /u " & _
                       "              ""DalsafenRMS.exe""", _
                       AppDirectory, 30000, False)
            Logger.Log(ExeResults)

            Dim ValidResults As Boolean = {DllResults, ExeResults}.Any(Function(r) r.Contains("Types un-registered successfully"))

            If Not ValidResults Then
                Throw New Exception({DllResults, ExeResults}.FirstOrDefault(Function(r) Not r.Contains("Types un-registered successfully")))
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Friend Sub RemoveTLBFromReg(ByVal Guid As String)
        Try
            Logger.Log("Enter")

            'Pointer for Type Library in classes root
            Dim RK_TypeLib_CR = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey( _
                F("TypeLib\{0}", Guid), True)

            If RK_TypeLib_CR IsNot Nothing Then
                RK_TypeLib_CR.Close()
                Dim RK_TypeLib_Base_CR = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("TypeLib", True)

                'Remove the whole type lib subkey, all versions included
                RK_TypeLib_Base_CR.DeleteSubKeyTree(Guid)
                RK_TypeLib_Base_CR.Close()
            End If

            If Environment.Is64BitOperatingSystem Then
                RK_TypeLib_CR = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey( _
                    F("Wow6432Node\TypeLib\{0}", Guid), True)
                If RK_TypeLib_CR IsNot Nothing Then
                    RK_TypeLib_CR.Close()
                    Dim RK_TypeLib_Base_CR = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Wow6432Node\TypeLib", True)
                    RK_TypeLib_Base_CR.DeleteSubKeyTree(Guid)
                    RK_TypeLib_Base_CR.Close()
                End If
            End If

            Dim RK_TypeLib = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
                F("SOFTWARE\Classes\TypeLib\{0}", Guid), True)

            If RK_TypeLib IsNot Nothing Then
                RK_TypeLib.Close()
                Dim RK_TypeLib_Base = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\TypeLib", True)

                RK_TypeLib_Base.DeleteSubKeyTree(Guid)
                RK_TypeLib_Base.Close()
            End If

            If Environment.Is64BitOperatingSystem Then
                RK_TypeLib = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
                    F("SOFTWARE\Classes\Wow6432Node\TypeLib\{0}", Guid), True)
                If RK_TypeLib IsNot Nothing Then
                    RK_TypeLib.Close()
                    Dim RK_TypeLib_Base = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\Wow6432Node\TypeLib", True)

                    RK_TypeLib_Base.DeleteSubKeyTree(Guid)
                    RK_TypeLib_Base.Close()
                End If
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    Friend Sub RemoveComDllFromReg(ByVal Guid As String)
        Try
            Logger.Log("Enter")
            Dim RK_CLSID = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
                F("SOFTWARE\Classes\CLSID\{0}", Guid), True)
            If RK_CLSID IsNot Nothing Then
                RK_CLSID.Close()
                Dim RK_CLSID_Base = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID", True)

                RK_CLSID_Base.DeleteSubKeyTree(Guid)
                RK_CLSID_Base.Close()
            End If

            If Environment.Is64BitOperatingSystem Then
                RK_CLSID = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
                    F("SOFTWARE\Wow6432Node\Classes\CLSID\{0}", Guid), True)
                If RK_CLSID IsNot Nothing Then
                    RK_CLSID.Close()
                    Dim RK_CLSID_Base = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Classes\CLSID", True)

                    RK_CLSID_Base.DeleteSubKeyTree(Guid)
                    RK_CLSID_Base.Close()
                End If

                Dim view As Microsoft.Win32.RegistryView = Microsoft.Win32.RegistryView.Registry64
                Dim keyLocalMachine64bit As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey( _
                   Microsoft.Win32.RegistryHive.LocalMachine, view)

                RK_CLSID = keyLocalMachine64bit.OpenSubKey( _
                    F("SOFTWARE\Classes\CLSID\{0}", Guid), True)
                If RK_CLSID IsNot Nothing Then
                    RK_CLSID.Close()
                    Dim RK_CLSID_Base = keyLocalMachine64bit.OpenSubKey("SOFTWARE\Classes\CLSID", True)

                    RK_CLSID_Base.DeleteSubKeyTree(Guid)
                    RK_CLSID_Base.Close()
                End If

                Dim keyClassesRoot64bit As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey( _
                    Microsoft.Win32.RegistryHive.ClassesRoot, view)

                RK_CLSID = keyClassesRoot64bit.OpenSubKey( _
                    F("Wow6432Node\CLSID\{0}", Guid), True)
                If RK_CLSID IsNot Nothing Then
                    RK_CLSID.Close()
                    Dim RK_CLSID_Base = keyClassesRoot64bit.OpenSubKey("Wow6432Node\CLSID", True)

                    RK_CLSID_Base.DeleteSubKeyTree(Guid)
                    RK_CLSID_Base.Close()
                End If

            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Sub Download(ByVal BaseURL As String, ByVal FileName As String, ByVal UpdateLocation As String, ByVal IsStableRelease As Boolean)
        Try
            Logger.Log("Enter")

            Dim ReleaseType As String = If(IsStableRelease, "stable", "beta")

            Dim ProcessorArchitecture = ""
            If Environment.Is64BitProcess Then
                ProcessorArchitecture = "x64"
            Else
                ProcessorArchitecture = "x86"
            End If

            ' Create the required directory if it doesn't exist.
            If Not IO.Directory.Exists(IO.Directory.GetParent(UpdateLocation).ToString()) Then
                IO.Directory.CreateDirectory(IO.Directory.GetParent(UpdateLocation).ToString())
            End If

            ' Download the file
            xWeb.DownloadFile(BaseURL & ReleaseType & "/" & ProcessorArchitecture & "/" & Forms.xIO_F.GetLatestDotNetVersion() & "/" & FileName.ToLower(), UpdateLocation, 120000, "", False)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Sub ExtractZipFile(ByVal InstallLocation As String)
        Try
            Logger.Log("Enter")

            'Make sure the file we are extracting is there, otherwise die
            If Not File.Exists(InstallLocation) Then Throw New Exception(Convert.ToString("Could not find file to extract (") & InstallLocation & ")")

            'Extract all the files from the zip file
            Using zip As ZipFile = ZipFile.Read(InstallLocation)
                For i As Integer = 0 To zip.Count - 1
                    Logger.Log("Extracting -> " & zip.Item(i).ToString)
                    zip.Item(i).Extract(Directory.GetParent(InstallLocation).ToString, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

            'All the files are extracted. Delete the zip file
            File.Delete(InstallLocation)

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

End Module
