' Runs an installer wizard that shows one step panel at a time inside CurrentStepPanel and moves
' forward, back, past skipped steps or straight to the last step, following flags that each step
' exposes. Each step is handed the NavigateNext delegate, so it can advance the wizard itself. A
' background task polls the current step every 25 ms and pushes button text, enabled and visible
' changes to the UI thread through Invoke. Closing takes two passes: FormClosing clears
' MyFormActive and cancels until the polling task has ended, then the task's continuation calls
' Close again.
Option Compare Text

Imports xCore.Forms
Imports xCore.modLogger

Public Class frmInstaller

#Region "Variables"
    ''' <summary>
    ''' -1 means no step is displayed yet, so CurrentStep returns Nothing until the first
    ''' NavigateNext from Load moves the index to 0.
    ''' </summary>
    Private CurrentStepNumber As Integer = -1
    Private Steps() As StepPanels.StepPanel
    Private Program As ProgramInfo
    Public IsStableVersion As Boolean
    ''' <summary>
    ''' Loop condition for the polling task; FormClosing sets it False, which ends the task.
    ''' </summary>
    Private MyFormActive As Boolean
    ''' <summary>
    ''' Keeps ThreadOnClosing from closing the form again once the close has gone through.
    ''' </summary>
    Private MyFormClosed As Boolean = False
    ''' <summary>
    ''' Cleared when the start action fails, so the forced Close does not ask the user to confirm.
    ''' </summary>
    Private AskToCancel As Boolean = True
    Private ChangeListener As Task
#End Region
#Region "Properties"

    ''' <summary>
    ''' Looks the step up by index on every read; the setter does nothing, so only CurrentStepNumber
    ''' changes the step.
    ''' </summary>
    Public Property CurrentStep As StepPanels.StepPanel
        Get
            If CurrentStepNumber >= 0 Then
                Return Steps(CurrentStepNumber)
            Else
                Return Nothing
            End If
        End Get
        Private Set(value As StepPanels.StepPanel)

        End Set
    End Property
#End Region
#Region "Main"
    Public Sub New(Program As ProgramInfo, Steps() As StepPanels.StepPanel)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Program = Program
        Me.Steps = Steps
        ' Lets a step advance the wizard from its own code, through the same path as the Next
        ' button.
        For Each i As StepPanels.StepPanel In Steps
            i.NavigateNext = New StepPanels.StepPanel.NavigateNextDelegate(AddressOf NavigateNext)
        Next
    End Sub

    Private Sub InstallerForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = Program.FriendlyName & " Installer"
        MyFormActive = True
        BackBtn.Visible = False
        NavigateNext()

        ' Started after the first step is displayed, because the task reads CurrentStep at once
        ' and would get Nothing while the index is still -1.
        ListenForButtonChange()
    End Sub
#End Region
#Region "Functions"
    Public Sub NavigateNext()
        If CurrentStepNumber >= 0 Then
            ' The step is cleaned up and removed before the index moves, so CurrentStep still
            ' refers to the step being left.
            CurrentStep.CleanUp()
            CurrentStepPanel.Controls.Remove(CurrentStep)
            If CurrentStep.GoToLastStep Then
                NavigateToLastStep()
                Exit Sub
            End If
        End If

        ' On the first call CurrentStep is Nothing, so the If gives 0 and the index goes from -1
        ' to 0. Later, from step 2 with SkipNext 1, the index becomes 2 + 1 + 1 = 4.
        CurrentStepNumber += (1 + If(CurrentStep?.SkipNext, 0))
        DisplayCurrentStepPanel()
    End Sub

    Public Sub NavigateToLastStep()
        CurrentStepNumber = Steps.Count - 1
        DisplayCurrentStepPanel()
    End Sub

    Public Sub NavigateBack()
        CurrentStepPanel.Controls.Remove(CurrentStep)
        CurrentStepNumber -= 1
        DisplayCurrentStepPanel(-1)
    End Sub

    Private Sub DisplayCurrentStepPanel(Optional StepDirection As Integer = 1)
        ' A step whose Setup returns False is passed over in the direction of travel. Going back
        ' from step 3 when step 2 declines lands on step 1, unless the declining step asks to jump
        ' to the last step.
        Do While Not CurrentStep.Setup()
            If CurrentStep.GoToLastStep Then
                NavigateToLastStep()
                Exit Sub
            Else
                CurrentStepNumber += StepDirection
            End If
        Loop

        CurrentStepPanel.Controls.Add(CurrentStep)
        ' Next is hidden on the last step; the Cancel button, relabelled Finish by the poller,
        ' takes its place.
        NextBtn.Visible = Not IsLastStep()
    End Sub

    Private Function IsLastStep() As Boolean
        Return CurrentStepNumber = Steps.Length - 1
    End Function

    Private Function IsFirstStep() As Boolean
        Return CurrentStepNumber = 0
    End Function
#End Region
#Region "Buttons"
    Private Sub NextBtn_Click(sender As Object, e As EventArgs) Handles NextBtn.Click
        If CurrentStep.DisableNextButton() Then
            MessageBox.Show("Error: " & CurrentStep.DisableNextReason)
        Else
            NavigateNext()
        End If
    End Sub

    Private Sub BackBtn_Click(sender As Object, e As EventArgs) Handles BackBtn.Click
        If CurrentStep.DisableBackButton() Then
            MessageBox.Show("Error: " & CurrentStep.DisableBackReason)
        ElseIf Not CurrentStep.AllowBack Then
            MessageBox.Show("Error: Operation not allowed")
            BackBtn.Visible = False
        Else
            NavigateBack()
        End If
    End Sub

    Private Sub SkipBtn_Click(sender As Object, e As EventArgs) Handles SkipBtn.Click
        If CurrentStep.AllowSkip Then
            If MessageBox.Show("Are you sure you want to skip this step?", "Updater", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
            CurrentStep.Skip()
            CurrentStepPanel.Controls.Remove(CurrentStep)
            If CurrentStep.GoToLastStep Then
                NavigateToLastStep()
            Else
                ' Same jump as in NavigateNext, applied after the step has run its own Skip logic.
                CurrentStepNumber += (1 + CurrentStep.SkipNext)
                DisplayCurrentStepPanel()
            End If
        End If
    End Sub
#End Region

    Private Sub ListenForButtonChange()
        Try
            ChangeListener = New Task(
                Sub()
                    Dim IsLBufNextEnabled As Boolean = IsLastStep() AndAlso NextBtn.Enabled
                    Dim IsLNextEnabled As Boolean = Not CurrentStep.DisableNextButton()
                    Dim IsLBackEnabled As Boolean = Not CurrentStep.DisableBackButton()
                    Dim IsLBackVisible As Boolean = Not IsFirstStep() AndAlso CurrentStep.AllowBack
                    Dim IsLSkipVisible As Boolean = CurrentStep.AllowSkip

                    ' Each stored value is the inverse of the current one, so every comparison in
                    ' the first loop pass differs and all button states get pushed once.
                    Dim IsBufNextEnabled As Boolean = Not IsLBufNextEnabled
                    Dim IsNextEnabled As Boolean = Not IsLNextEnabled
                    Dim IsBackEnabled As Boolean = Not IsLBackEnabled
                    Dim IsBackVisible As Boolean = Not IsLBackVisible
                    Dim IsSkipVisible As Boolean = Not IsLSkipVisible

                    Dim MyButtonType As Type = GetType(Button)

                    Do While MyFormActive
                        'CancelFinishBtn.Text
                        IsLBufNextEnabled = IsLastStep() AndAlso Not CurrentStep.DisableNextButton()
                        If IsBufNextEnabled <> IsLBufNextEnabled Then
                            ' Shows Finish only on the last step while Next is not disabled;
                            ' FormClosing reads this text to decide between finishing and
                            ' cancelling.
                            SetPropertyVal(CancelFinishBtn, MyButtonType.GetProperty("Text"), If(IsLBufNextEnabled, "Finish", "Cancel"))
                            IsBufNextEnabled = IsLBufNextEnabled
                        End If

                        'NextBtn.Enabled
                        IsLNextEnabled = Not CurrentStep.DisableNextButton()
                        If IsNextEnabled <> IsLNextEnabled Then
                            SetPropertyVal(NextBtn, MyButtonType.GetProperty("Enabled"), IsLNextEnabled)
                            IsNextEnabled = IsLNextEnabled
                        End If

                        'BackBtn.Enabled
                        IsLBackEnabled = Not CurrentStep.DisableBackButton()
                        If IsBackEnabled <> IsLBackEnabled Then
                            SetPropertyVal(BackBtn, MyButtonType.GetProperty("Enabled"), IsLBackEnabled)
                            IsBackEnabled = IsLBackEnabled
                        End If

                        'BackBtn.Visible
                        IsLBackVisible = Not IsFirstStep() AndAlso CurrentStep.AllowBack
                        If IsBackVisible <> IsLBackVisible Then
                            SetPropertyVal(BackBtn, MyButtonType.GetProperty("Visible"), IsLBackVisible)
                            IsBackVisible = IsLBackVisible
                        End If

                        'SkipBtn.Visible
                        IsLSkipVisible = CurrentStep.AllowSkip
                        If IsSkipVisible <> IsLSkipVisible Then
                            SetPropertyVal(SkipBtn, MyButtonType.GetProperty("Visible"), IsLSkipVisible)
                            IsSkipVisible = IsLSkipVisible
                        End If

                        ' Polling interval; button states can lag a step change by up to about 25
                        ' ms.
                        Threading.Thread.Sleep(25)
                    Loop
                End Sub)

            ' Runs once the loop ends after FormClosing cleared MyFormActive, and retries the
            ' close that FormClosing cancelled.
            ChangeListener.ContinueWith(Sub() ThreadOnClosing())
            ChangeListener.Start()
        Catch ex As Exception
            ' The exception is logged and then rethrown to the Load handler.
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Sub

    Private Delegate Sub SetVal_Callback(ByVal MyButton As Button, ByVal PropertyName As Reflection.PropertyInfo, ByVal PropertyValue As Object)
    ''' <summary>
    ''' Called from the polling task, so it re-invokes itself on the UI thread and sets the given
    ''' property on the button by reflection.
    ''' </summary>
    Private Sub SetPropertyVal(ByVal MyButton As Button, ByVal PropertyName As Reflection.PropertyInfo, ByVal PropertyValue As Object)
        'If Setting the value within another Thread 
        If InvokeRequired Then
            Try
                Me.Invoke(New SetVal_Callback(AddressOf SetPropertyVal), MyButton, PropertyName, PropertyValue)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "")
            End Try
        Else 'If Setting the value within the Current Thread 
            PropertyName.SetValue(MyButton, PropertyValue, Nothing)
        End If
    End Sub

    Private Sub ThreadOnClosing()
        ' Acts only after a close was started and not yet finished, and marshals Close to the UI
        ' thread.
        If Not MyFormActive AndAlso Not MyFormClosed Then
            If InvokeRequired Then
                Try
                    Invoke(New Action(AddressOf ThreadOnClosing))
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                End Try
            Else
                Close()
            End If
        End If
    End Sub

    Private Sub frmInstaller_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If MyFormActive Then
            ' Option Compare Text already makes this comparison case-insensitive; ToLower does not
            ' change the result.
            If CancelFinishBtn.Text.ToLower = "finish" Then
                CurrentStep.CleanUp()
                If Program.OnFinishAction IsNot Nothing Then
                    Dim waitform As New frmWait("Closing", "Closing..." & Environment.NewLine & "Please Wait.", True, 0)
                    waitform.Show()
                    ' Lets the wait form paint before the finish action blocks the UI thread.
                    Application.DoEvents()
                    Try
                        Program.OnFinishAction.Invoke
                    Catch ex As Exception
                        Logger.LogException_MsgBox(ex, "")
                    End Try
                    waitform.Close()
                End If
            Else
                ' The user's No cancels the close and leaves MyFormActive True, so the poller
                ' keeps running.
                If AskToCancel AndAlso MessageBox.Show("Are you sure you want to exit the setup?", "Updater", MessageBoxButtons.YesNo) = DialogResult.No Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If
        ' From here on, later close attempts skip the finish and cancel handling because
        ' MyFormActive is False.
        MyFormActive = False

        If Not ChangeListener.IsCompleted Then
            ' The first pass is always cancelled while the task is still polling; the task's
            ' continuation calls Close again, and that pass goes through.
            e.Cancel = True
        Else
            MyFormClosed = True
            Threading.Thread.Sleep(10)
        End If
    End Sub

    Private Sub frmInstaller_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Runs after the form is visible; if it throws, the error is shown and the wizard
            ' closes without a confirmation prompt.
            If Program.OnStartAction IsNot Nothing Then Program.OnStartAction.Invoke
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, "")
            AskToCancel = False
            Close()
        End Try
    End Sub

    Private Sub Button_EnabledChanged(ByVal Sender As Object, ByVal E As EventArgs) Handles BackBtn.EnabledChanged, SkipBtn.EnabledChanged, NextBtn.EnabledChanged, CancelFinishBtn.EnabledChanged
        Dim MyButton As Button = Sender
        ' Shared handler for all four buttons, giving each one a colour that marks whether it is
        ' enabled.
        MyButton.BackColor = If(MyButton.Enabled, Color.FromArgb(229, 22, 70), Color.FromArgb(201, 207, 213))
    End Sub

    Private Sub frmInstaller_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            Logger.Log("Enter")
            ' Runs only after the close has actually gone through, with entry and exit logged
            ' whether or not cleanup throws.
            modCleanup.Cleanup()
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
End Class
