' Final installer step: Setup fills the header with the program name and the version chosen on the
' download selection panel. The back button stays disabled. When CleanUp runs with the run
' checkbox ticked, it starts the installed program by file name, runs a supplied action, or both.
Imports xCore

Public Class InstallationCompletedPanel

  Inherits StepPanels.StepPanel

  ''' <summary>
  ''' Setup swaps in both placeholders, and {VERSION} gains a leading space, so the text reads "Name
  ''' 2.1 has been…".
  ''' </summary>
  Const HeaderLabelText As String = "{PROGRAM}{VERSION} has been successfully installed."

  Dim DownloadSelectionPanel As DownloadSelectionPanel

  Private RunProgramFileName As String = ""
  Private RunProgramAction As Action

  Public Sub New(ByVal DownloadSelectionPanel As DownloadSelectionPanel)
    Me.New(DownloadSelectionPanel, False)
  End Sub

  Public Sub New(ByVal DownloadSelectionPanel As DownloadSelectionPanel, ByVal ShowRunProgram As Boolean, Optional ByVal RunProgramFileName As String = "")

    ' This call is required by the designer.
    Me.InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.    
    Me.DownloadSelectionPanel = DownloadSelectionPanel

    Me.RunProgramChkBox.Visible = ShowRunProgram
    Me.RunProgramChkBox.Text = String.Format("Run {0}", Program.FriendlyName)

    Me.RunProgramFileName = RunProgramFileName

    Me.AllowBack = False
  End Sub

  Public Sub New(ByVal DownloadSelectionPanel As DownloadSelectionPanel, ByVal ShowRunProgram As Boolean, ByVal RunProgramAction As Action)
    ' Chains with an empty file name, so CleanUp invokes only the action.
    Me.New(DownloadSelectionPanel, ShowRunProgram)
    Me.RunProgramAction = RunProgramAction
  End Sub


  Public Overrides Sub CleanUp()
    If Me.RunProgramChkBox.Checked Then
      Try
        ' File and action are independent, so both may run, but an exception from Process.Start
        ' skips the action.
        If Not RunProgramFileName.IsNullOrWhiteSpace() Then
          Logger.Log("Running " & RunProgramFileName)
          ' The path is resolved inside the install directory, and the updater passes its own
          ' name, hyphen-prefixed, as the argument.
          Process.Start(IO.Path.Combine(Program.InstallDirectory, Me.RunProgramFileName), "-" & Program.Name)
        End If

        If Me.RunProgramAction IsNot Nothing Then
          Logger.Log("Running RunProgramAction")
          Me.RunProgramAction.Invoke()
        End If
      Catch ex As Exception
        Logger.LogException_LogOnly(ex)
        MsgBox(String.Format("Could not run {0}", Program.FriendlyName))
      End Try
    End If
  End Sub

  Public Overrides Function Setup() As Boolean
    ' For version "2.1" with release type "Beta", the {VERSION} placeholder becomes " 2.1 (beta)";
    ' a "Stable" or empty type adds no suffix.
    HeaderLabel.Text = HeaderLabelText.Replace("{PROGRAM}", Program.FriendlyName).Replace("{VERSION}", " " & DownloadSelectionPanel.SelectedVersion.VersionNumber &
                                              If(DownloadSelectionPanel.SelectedVersion.FriendlyReleaseType.In("Stable", ""), "", String.Format(" ({0})", DownloadSelectionPanel.SelectedVersion.FriendlyReleaseType.ToLower())))

    Return True
  End Function

  Public Overrides Function DisableNextButton() As Boolean
    Return False
  End Function

  Public Overrides Function DisableBackButton() As Boolean
    Return True
  End Function

End Class
