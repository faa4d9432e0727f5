Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' Runs updater.exe the way its users start it, inside the test process: the exe and its libraries are copied to the
''' folder the job needs (e.g. &lt;install&gt;/Updater) and a new AppDomain based there executes updater.exe's Main
''' with the arguments, so My.Application.Info.DirectoryPath is that folder. The current directory is the test's
''' root, where the code's "C:\..." paths land. A Driver performs the steps on the windows the program shows.
''' </summary>
Friend Module Harness

    Friend ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Friend ReadOnly Hooks As String = String.Format("SOFTWARE\{0}Microsoft\Retail Management System\Store Operations\Hooks", If(Environment.Is64BitOperatingSystem, "Wow6432Node\", ""))

    Private ReadOnly Roots As New List(Of String)

    ''' <summary>A fresh folder for one test; RemoveRoots deletes it after the test.</summary>
    Friend Function NewRoot() As String
        Dim Root = Path.Combine(Path.GetTempPath(), "updater-tests", Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Root)
        Roots.Add(Root)
        Return Root
    End Function

    Friend Sub RemoveRoots()
        For Each Root In Roots
            Try
                WaitFor(Function() ProcessesUnder(Root).Count = 0, 10)
                Directory.Delete(Root, True)
            Catch ex As IOException
            End Try
        Next
        Roots.Clear()
    End Sub

    ''' <summary>Copies updater.exe and its libraries into ExeDir, runs it with Args from Root; returns what the steps saw.</summary>
    Friend Function Run(Root As String, ExeDir As String, Args As String(), ParamArray Steps As String()) As List(Of String)
        Directory.CreateDirectory(ExeDir)
        For Each F In Directory.GetFiles(Bin)
            If {".dll", ".exe", ".config"}.Contains(Path.GetExtension(F)) Then File.Copy(F, Path.Combine(ExeDir, Path.GetFileName(F)), True)
        Next
        Dim OldDirectory = Environment.CurrentDirectory
        Environment.CurrentDirectory = Root
        Dim Domain = AppDomain.CreateDomain("updater", Nothing, New AppDomainSetup With {.ApplicationBase = ExeDir, .ConfigurationFile = Path.Combine(ExeDir, "updater.exe.config")})
        Try
            Domain.SetData("args", Args)
            Domain.SetData("steps", Steps)
            Domain.DoCallBack(AddressOf InDomain)
            Return New List(Of String)(CType(Domain.GetData("seen"), String()))
        Finally
            ' Not unloaded: under Mono, unloading a domain whose timers still run can deadlock the test process.
            Environment.CurrentDirectory = OldDirectory
        End Try
    End Function

    Private Sub InDomain()
        Dim D As New Driver(CType(AppDomain.CurrentDomain.GetData("steps"), String()))
        Try
            AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updater.exe"), CType(AppDomain.CurrentDomain.GetData("args"), String()))
        Catch ex As Exception
            D.Seen.Add("EXCEPTION: " & ex.ToString)
        Finally
            D.Finish()
            AppDomain.CurrentDomain.SetData("seen", D.Seen.ToArray)
        End Try
    End Sub

    ''' <summary>Starts updater.exe (from the test output) as its own process with a display, as a user does.</summary>
    Friend Function StartProcess(Exe As String, Args As String, WorkDir As String, Optional Env As Dictionary(Of String, String) = Nothing) As Process
        Dim PSI As New ProcessStartInfo("mono", $"""{Exe}"" {Args}") With {.WorkingDirectory = WorkDir, .UseShellExecute = False}
        PSI.EnvironmentVariables("MONO_PATH") = Bin
        If Env IsNot Nothing Then
            For Each KV In Env
                PSI.EnvironmentVariables(KV.Key) = KV.Value
            Next
        End If
        Return Process.Start(PSI)
    End Function

    ''' <summary>Runs xdotool (drives the windows of a separate process on the test's display), at most 30 s.</summary>
    Friend Function XDo(Args As String) As String
        Using P = Process.Start(New ProcessStartInfo("timeout", "30 xdotool " & Args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim Output = P.StandardOutput.ReadToEnd
            P.WaitForExit()
            Return Output.Trim
        End Using
    End Function

    ''' <summary>Waits for a window of that title (a pattern), focuses it, types the text and presses the keys.</summary>
    Friend Sub TypeInto(Title As String, Text As String, ParamArray Keys As String())
        ' A search can end empty at once when a window closes while it runs: search again until 30 s are up.
        Dim Window = "", Deadline = Date.Now.AddSeconds(30)
        Do
            Window = XDo($"search --sync --onlyvisible --name ""^{Title}$""").Split(ChrW(10)).Last
        Loop While Window = "" AndAlso Date.Now < Deadline
        If Window = "" Then Throw New Exception("No window: " & Title)
        Threading.Thread.Sleep(500)
        XDo($"windowfocus --sync {Window}")
        If Text <> "" Then XDo($"key --window {Window} ctrl+a") : XDo($"type --delay 20 ""{Text}""")
        For Each K In Keys
            XDo($"key {K}")
            Threading.Thread.Sleep(300)
        Next
    End Sub

    ''' <summary>Ids of the processes whose command line names the test's folder (those its program started).</summary>
    Friend Function ProcessesUnder(Root As String) As List(Of Integer)
        Dim Ids As New List(Of Integer)
        For Each ProcDir In Directory.GetDirectories("/proc")
            Dim Id As Integer
            If Not Integer.TryParse(Path.GetFileName(ProcDir), Id) OrElse Id = Process.GetCurrentProcess.Id Then Continue For
            Try
                If File.ReadAllText(Path.Combine(ProcDir, "cmdline")).Contains(Root) Then Ids.Add(Id)
            Catch ex As IOException
            End Try
        Next
        Return Ids
    End Function

    Friend Sub EndProcessesUnder(Root As String)
        For Each Id In ProcessesUnder(Root)
            Try
                Process.GetProcessById(Id).Kill()
            Catch ex As Exception
            End Try
        Next
    End Sub

    Friend Sub Shell(WorkDir As String, Script As String)
        File.WriteAllText(Path.Combine(WorkDir, "script.sh"), Script)
        Using P = Process.Start(New ProcessStartInfo("sh", "script.sh") With {.WorkingDirectory = WorkDir, .UseShellExecute = False})
            P.WaitForExit()
        End Using
    End Sub

    ''' <summary>RegAsm is Windows-only: puts one that refuses where Process_Start (Mono reads "\" as "/") finds "C:\Windows\...\RegAsm" from Dir.</summary>
    Friend Sub RefusingRegAsm(Dir As String)
        For Each Framework In {"Framework", "Framework64"}
            Dim Folder = Path.Combine(Dir, "C:", "Windows", "Microsoft.NET", Framework, "v4.0.30319")
            Directory.CreateDirectory(Folder)
            File.WriteAllText(Path.Combine(Folder, "RegAsm"), "#!/bin/sh" & vbLf & "echo RegAsm : error RA0000 : refused" & vbLf)
        Next
        Shell(Dir, "chmod +x C:/Windows/Microsoft.NET/*/*/RegAsm")
    End Sub

    Friend Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 30) As Boolean
        Dim Until = Date.Now.AddSeconds(Seconds)
        Do Until Condition() OrElse Date.Now > Until
            Threading.Thread.Sleep(200)
        Loop
        Return Condition()
    End Function

    Friend Function Log(ExeDir As String) As String
        Return String.Join(vbLf, Directory.GetFiles(Path.Combine(ExeDir, "logs")).Select(Function(F) File.ReadAllText(F)))
    End Function

    ''' <summary>
    ''' Gets ("get"), sets ("set") or deletes ("delete") a registry value or key ("HKLM\..." / "HKCR\...") in a new
    ''' AppDomain: Mono keeps a key as an AppDomain first read it, so the program's domain and this one would differ.
    ''' </summary>
    Friend Function Reg(Command As String, Key As String, Optional Name As String = "", Optional Value As String = Nothing) As String
        Dim Domain = AppDomain.CreateDomain("registry", Nothing, New AppDomainSetup With {.ApplicationBase = Bin})
        Try
            Domain.SetData("reg", {Command, Key, Name, Value})
            Domain.DoCallBack(AddressOf RegInDomain)
            Return CStr(Domain.GetData("result"))
        Finally
            AppDomain.Unload(Domain)
        End Try
    End Function

    Private Sub RegInDomain()
        Dim A = CType(AppDomain.CurrentDomain.GetData("reg"), String())
        Dim Hive = If(A(1).StartsWith("HKCR\"), Registry.ClassesRoot, Registry.LocalMachine), KeyPath = A(1).Substring(5)
        Select Case A(0)
            Case "get"
                Using K = Hive.OpenSubKey(KeyPath)
                    AppDomain.CurrentDomain.SetData("result", If(K Is Nothing, Nothing, CStr(K.GetValue(A(2)))))
                End Using
            Case "set"
                Using K = Hive.CreateSubKey(KeyPath)
                    K.SetValue(A(2), A(3))
                    K.Flush()
                End Using
            Case "delete"
                Hive.DeleteSubKeyTree(KeyPath, False)
        End Select
    End Sub

    Friend Sub SetLastDownloadLocation(Program As String, Location As String)
        Reg("delete", "HKLM\SOFTWARE\Belvilix\" & Program)
        If Location IsNot Nothing Then Reg("set", "HKLM\SOFTWARE\Belvilix\" & Program, "LastDownloadLocation", Location)
    End Sub

    ''' <summary>The RMS hooks key as stubs/registry/setup.sh seeds it (empty, Count 0).</summary>
    Friend Sub ResetHooks()
        Reg("delete", "HKLM\" & Hooks)
        Reg("set", "HKLM\" & Hooks, "Count", "0")
    End Sub

End Module

''' <summary>
''' Performs a test's steps on the windows of the program, from a WinForms timer on the program's thread (it ticks
''' inside every ShowDialog / MsgBox / InputBox loop). Actions are posted (BeginInvoke) so the dialogs they open get
''' ticks too; a wizard step waits until the previous one has returned. Steps:
'''   "Panel.Control"          click the control once the wizard shows that step and it is visible and enabled
'''   "Panel.Control=Text"     button: wait until it reads Text, then click; check box: on/off; drop-down: select Text
'''   "Panel.Control?"         record "Control: Enabled Visible Text" (after the step has shown for a moment)
'''   "msg:Button"             record "msg: text" of the message box and press Button
'''   "input:Text"             type into the input box and press OK ("input:" presses Cancel)
''' A message box no step expects is recorded as "UNEXPECTED msg: ..." and dismissed; after 90 s all windows are closed.
''' </summary>
Friend Class Driver
    Friend ReadOnly Seen As New List(Of String)
    Private ReadOnly Steps As Queue(Of String)
    Private WithEvents Tick As New Timer With {.Interval = 50}
    Private ReadOnly Started As Date = Date.Now
    Private LastStep As Object, StepSince As Date
    Private Pending As Boolean
    Private ReadOnly Answered As New HashSet(Of Form)

    Friend Sub New(Steps As String())
        Me.Steps = New Queue(Of String)(Steps)
        Tick.Start()
    End Sub

    Friend Sub Finish()
        Tick.Stop()
        If Steps.Count > 0 Then Seen.Add("NOT DONE: " & String.Join(" | ", Steps))
    End Sub

    Private Shared Function Find(Parent As Control, Name As String) As Control
        For Each C As Control In Parent.Controls
            If C.Name = Name Then Return C
            Dim Inner = Find(C, Name)
            If Inner IsNot Nothing Then Return Inner
        Next
        Return Nothing
    End Function

    Private Shared Function Buttons(F As Form) As Button()
        Return CType(F.GetType.GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F), Button()).Where(Function(B) B IsNot Nothing).ToArray
    End Function

    ''' <summary>Posts a wizard action; the next wizard step waits until it has returned.</summary>
    Private Sub Post(F As Form, A As Action)
        Pending = True
        F.BeginInvoke(Sub()
                          Try
                              A()
                          Finally
                              Pending = False
                          End Try
                      End Sub)
    End Sub

    Private Sub Tick_Tick(sender As Object, e As EventArgs) Handles Tick.Tick
        Dim Shown = Application.OpenForms.Cast(Of Form).Where(Function(F) F.Visible AndAlso Not Answered.Contains(F)).ToList
        Dim Box = Shown.LastOrDefault(Function(F) F.GetType.Name = "MessageBoxForm")
        Dim Input = Shown.LastOrDefault(Function(F) F.GetType Is GetType(Form) AndAlso F.Controls.OfType(Of TextBox).Any)
        Dim Wizard = Shown.OfType(Of frmInstaller).FirstOrDefault
        Dim S As String = If(Steps.Count > 0, Steps.Peek, "")
        Dim TimedOut = (Date.Now - Started).TotalSeconds > 90

        If Box IsNot Nothing Then
            Dim Text = CStr(Box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box))
            Dim Answer As Button
            If S.StartsWith("msg:") AndAlso Not TimedOut Then
                Answer = Buttons(Box).FirstOrDefault(Function(B) B.Text.Replace("&", "") = S.Substring(4))
                Seen.Add("msg: " & Text)
                Steps.Dequeue()
            Else
                Seen.Add(If(TimedOut, "TIMEOUT ", "UNEXPECTED ") & "msg: " & Text)
                Answer = If(TimedOut, Buttons(Box).First, Buttons(Box).Last)
            End If
            Answered.Add(Box)
            Box.BeginInvoke(Sub() Answer.PerformClick())
        ElseIf Input IsNot Nothing Then
            If S.StartsWith("input:") AndAlso Not TimedOut Then
                Steps.Dequeue()
                Input.Controls.OfType(Of TextBox).First.Text = S.Substring(6)
                Dim Press = Input.Controls.OfType(Of Button).First(Function(B) B.Text.Replace("&", "") = If(S = "input:", "Cancel", "OK"))
                Answered.Add(Input)
                Input.BeginInvoke(Sub() Press.PerformClick())
            ElseIf TimedOut OrElse Steps.Count = 0 Then
                Seen.Add("UNEXPECTED input: " & Input.Text)
                Dim Cancel = Input.Controls.OfType(Of Button).First(Function(B) B.Text.Replace("&", "") = "Cancel")
                Answered.Add(Input)
                Input.BeginInvoke(Sub() Cancel.PerformClick())
            End If
        ElseIf Wizard IsNot Nothing AndAlso Not Pending Then
            If TimedOut Then
                Seen.Add("TIMEOUT at " & S)
                Post(Wizard, Sub() Wizard.Close())
                Exit Sub
            End If
            If Wizard.CurrentStep IsNot LastStep Then LastStep = Wizard.CurrentStep : StepSince = Date.Now
            If S = "" OrElse S.StartsWith("msg:") OrElse S.StartsWith("input:") OrElse (Date.Now - StepSince).TotalMilliseconds < 400 Then Exit Sub
            Dim Dot = S.IndexOf("."c)
            If Wizard.CurrentStep Is Nothing OrElse Wizard.CurrentStep.GetType.Name <> S.Substring(0, Dot) Then Exit Sub
            Dim Target = S.Substring(Dot + 1)
            Dim Value As String = Nothing
            If Target.EndsWith("?") Then
                Dim C = Find(Wizard, Target.TrimEnd("?"c))
                Seen.Add($"{C.Name}: Enabled={C.Enabled} Visible={C.Visible} Text={C.Text}")
                Steps.Dequeue()
                Exit Sub
            End If
            If Target.Contains("=") Then Value = Target.Substring(Target.IndexOf("="c) + 1) : Target = Target.Substring(0, Target.IndexOf("="c))
            Dim Ctl = Find(Wizard, Target)
            If Ctl Is Nothing OrElse Not Ctl.Visible OrElse Not Ctl.Enabled Then Exit Sub
            If TypeOf Ctl Is CheckBox Then
                Steps.Dequeue()
                CType(Ctl, CheckBox).Checked = (Value = "on")
            ElseIf TypeOf Ctl Is ComboBox Then
                Steps.Dequeue()
                CType(Ctl, ComboBox).SelectedItem = Value
            ElseIf Value Is Nothing OrElse Ctl.Text = Value Then
                Steps.Dequeue()
                Post(Wizard, Sub() CType(Ctl, Button).PerformClick())
            End If
        End If
    End Sub
End Class
