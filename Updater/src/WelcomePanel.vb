''' <summary>
''' Shows a wizard step whose two labels are built from message templates filled with
''' Program.FriendlyName at construction; Setup always returns True and neither navigation button is
''' reported as disabled.
''' </summary>
Public Class WelcomePanel : Inherits StepPanels.StepPanel

  Const WelcomeMessage As String = "Welcome to the Belvilix {PROGRAM} Installer."
  Const InstallingMessage As String = "This will install {PROGRAM} on your computer."

  Sub New()
    InitializeComponent()

    ' String.Replace swaps every {PROGRAM} token, so a template that names the program twice gets
    ' both filled.
    WelcomeLbl.Text = WelcomeMessage.Replace("{PROGRAM}", Program.FriendlyName)
    InstallingLbl.Text = InstallingMessage.Replace("{PROGRAM}", Program.FriendlyName)
  End Sub

  Public Overrides Sub CleanUp()

  End Sub

  Public Overrides Function Setup() As Boolean
    Return True
  End Function

  Public Overrides Sub Skip()
    Throw New NotImplementedException()
  End Sub

  Public Overrides Function DisableBackButton() As Boolean
    Return False
  End Function

  Public Overrides Function DisableNextButton() As Boolean
    Return False
  End Function
End Class
