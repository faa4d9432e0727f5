' Builds the ordered arrays of wizard step panels for each installer flavour. Every flavour starts
' with the same welcome, download-selection and downloading steps, then appends an
' InstallationCompletedPanel. A single DownloadSelectionPanel instance is shared: the downloading
' step gets it when it is constructed, and each completion step gets the same instance back out of
' the list, so both read the one selection.
Imports System.IO
Imports xCore

Public Module InstallerUtilities
    Public Function GetPaymentFormSteps() As StepPanels.StepPanel()
        Dim steps As List(Of StepPanels.StepPanel) = GetBasicStartingSteps.ToList
        ' FirstOrDefault cannot come back empty here, because GetBasicStartingSteps always adds
        ' exactly one DownloadSelectionPanel; every builder below repeats this lookup.
        Dim downloadSelectionPanel = steps.Where(Function(p) TypeOf p Is DownloadSelectionPanel).Cast(Of DownloadSelectionPanel).FirstOrDefault
        steps.Add(New InstallationCompletedPanel(downloadSelectionPanel, True, "paymentform.exe"))

        Return steps.ToArray
    End Function

    Public Function GetDalsafenRMSSteps() As StepPanels.StepPanel()
        Dim steps As List(Of StepPanels.StepPanel) = GetBasicStartingSteps.ToList
        Dim downloadSelectionPanel = steps.Where(Function(p) TypeOf p Is DownloadSelectionPanel).Cast(Of DownloadSelectionPanel).FirstOrDefault
        ' The RMS flavour is the only one with a step between downloading and completion.
        steps.Add(New SetupRMSPanel)
        steps.Add(New InstallationCompletedPanel(downloadSelectionPanel, True, "dalsafenrms.exe"))

        Return steps.ToArray
    End Function

    Public Function GetPCChargeSteps() As StepPanels.StepPanel()
        Dim steps As List(Of StepPanels.StepPanel) = GetBasicStartingSteps.ToList
        Dim downloadSelectionPanel = steps.Where(Function(p) TypeOf p Is DownloadSelectionPanel).Cast(Of DownloadSelectionPanel).FirstOrDefault
        steps.Add(New InstallationCompletedPanel(downloadSelectionPanel, True, "PaymentEngineExt.exe"))

        Return steps.ToArray
    End Function

    Public Function GetBasicSteps() As StepPanels.StepPanel()
        Dim steps As List(Of StepPanels.StepPanel) = GetBasicStartingSteps.ToList
        Dim downloadSelectionPanel = steps.Where(Function(p) TypeOf p Is DownloadSelectionPanel).Cast(Of DownloadSelectionPanel).FirstOrDefault
        steps.Add(New InstallationCompletedPanel(downloadSelectionPanel))

        Return steps.ToArray
    End Function

    Private Function GetBasicStartingSteps() As StepPanels.StepPanel()
        Dim steps As New List(Of StepPanels.StepPanel) From {
            New WelcomePanel
        }
        ' It is held in a variable so that the same instance goes into the list and into
        ' DownloadingPanel.
        Dim downloadSelectionPanel As New DownloadSelectionPanel
        steps.Add(downloadSelectionPanel)
        steps.Add(New DownloadingPanel(downloadSelectionPanel))
        Return steps.ToArray
    End Function

    Public Function GetPaymentEngineRMHSteps() As StepPanels.StepPanel()
        Dim steps As List(Of StepPanels.StepPanel) = GetBasicStartingSteps.ToList
        Dim downloadSelectionPanel = steps.Where(Function(p) TypeOf p Is DownloadSelectionPanel).Cast(Of DownloadSelectionPanel).FirstOrDefault
        ' This flavour passes a routine instead of an executable name.
        steps.Add(New InstallationCompletedPanel(downloadSelectionPanel, True,
                                                 Sub()
                                                     Try
                                                         ' The path is built when the routine runs, so
                                                         ' Program.InstallDirectory is read at that point.
                                                         ' The 32-bit PowerShell under SysWOW64 runs the
                                                         ' script hidden, bypassing execution policy. Single
                                                         ' quotes are doubled because the path sits inside a
                                                         ' single-quoted PowerShell string.
                                                         Dim powershellScriptPath As String = Path.Combine(Program.InstallDirectory, "PaymentEngineRMH.ps1")

                                                         '/// Execute PowerShell.
                                                         Process.Start("C:\Windows\SysWOW64\WindowsPowerShell\v1.0\powershell.exe", "-NoProfile -ExecutionPolicy Bypass -WindowStyle Hidden -Command ""& '" & powershellScriptPath.Replace("'", "''") & "'""")
                                                     Catch ex As Exception
                                                         ' Errors are logged through LogException_MsgBox and
                                                         ' not rethrown, so they stay inside the routine.
                                                         Logger.LogException_MsgBox(ex, "")
                                                     End Try
                                                 End Sub))

        Return steps.ToArray
    End Function

End Module
