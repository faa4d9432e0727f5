Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports Microsoft.Win32
Imports Xunit

' Program self-update against the versions API and CDN of stubs/webhost (data/versions.txt, dl/updater.exe).
' The machine is a .NET 4.8 one: Mono's registry gets the NDP\v4\Full Release value that Windows would hold.
Public Class UpdateTests

    Private Const NDP As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\" ' the path as the code names it (Mono keeps one cache per path)

    Public Sub New()
        Registry.LocalMachine.CreateSubKey(NDP).SetValue("Release", 528040)
    End Sub

    <Fact>
    Public Sub LatestStableVersionAndUpdateAvailable()
        ' paymentform: newest x86 net48 without a release word (the beta 2.26.2108.0301 and the x64 build do not count).
        Assert.Equal("2.26.2107.0101", GetApplicationLatestStableVersion("PaymentForm"))
        ' The running program (the test runner, 2.9.x) is older.
        Assert.True(UpdateAvailable("paymentform"))
    End Sub

    <Fact>
    Public Sub UnknownProgram_NoVersionNoUpdate()
        Assert.Equal("", GetApplicationLatestStableVersion("noprogram"))
        Assert.False(UpdateAvailable("noprogram"))
    End Sub

    <Fact>
    Public Sub LatestDotNetVersion_ByRelease()
        Try
            Registry.LocalMachine.CreateSubKey(NDP).SetValue("Release", 461808)
            Assert.Equal("net45", xIO_F.GetLatestDotNetVersion())
            Registry.LocalMachine.CreateSubKey(NDP).DeleteValue("Release")
            Assert.Equal("net40", xIO_F.GetLatestDotNetVersion())
        Finally
            Registry.LocalMachine.CreateSubKey(NDP).SetValue("Release", 528040)
        End Try
        Assert.Equal("net48", xIO_F.GetLatestDotNetVersion())
    End Sub

    <Fact>
    Public Sub ProgramUpdate_DownloadsAndStartsUpdater()
        ' ProgramUpdate ends the process, so a small program named "Payment Form" calls it in a process of its own
        ' (exit code 3 = ProgramUpdate came back instead of ending the program).
        Dim Dir = Path.Combine(Path.GetTempPath, "xcf_update_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Dim Updater = Path.Combine(Dir, "Updater", "updater.exe")
        Try
            Dim Host As New ProcessStartInfo("mono", """" & MakeHost(Dir, "Payment Form") & """") With {.UseShellExecute = False}
            Host.EnvironmentVariables("MONO_PATH") = AppDomain.CurrentDomain.BaseDirectory
            Using P = Process.Start(Host)
                Assert.True(P.WaitForExit(120000))
                Assert.Equal(0, P.ExitCode)
            End Using
            Using WC As New Net.WebClient
                Assert.Equal(WC.DownloadData(xGateway.Url(xGateway.eHost.CDN, "dl/updater.exe")), File.ReadAllBytes(Updater))
            End Using
            Dim Started = WaitForProcess(Updater)
            Assert.True(Started IsNot Nothing, "updater.exe was not started")
            Assert.Contains("paymentform", Started.Item2)
            Try : Process.GetProcessById(Started.Item1).Kill() : Catch ex As Exception : End Try ' it may have ended already
        Finally
            Try : Directory.Delete(Dir, True) : Catch : End Try
        End Try
    End Sub

    ''' <summary>The process (id, command line) running the given exe, waited for up to 20 s.</summary>
    Private Shared Function WaitForProcess(Exe As String) As Tuple(Of Integer, String)
        For Try_ = 1 To 100
            For Each D In Directory.GetDirectories("/proc")
                Dim Id As Integer
                If Not Integer.TryParse(Path.GetFileName(D), Id) Then Continue For
                Dim CmdLine As String = ""
                Try : CmdLine = File.ReadAllText(Path.Combine(D, "cmdline")).Replace(vbNullChar, " ") : Catch : End Try
                If CmdLine.Contains(Exe) Then Return Tuple.Create(Id, CmdLine)
            Next
            Threading.Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    ''' <summary>Writes host.exe (product name as given) whose Main calls solvodexCoreF.ProgramUpdate and returns 3.</summary>
    Private Shared Function MakeHost(Dir As String, Product As String) As String
        Dim AB = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("host"), AssemblyBuilderAccess.Save, Dir)
        AB.SetCustomAttribute(New CustomAttributeBuilder(GetType(AssemblyProductAttribute).GetConstructor({GetType(String)}), {Product}))
        Dim TB = AB.DefineDynamicModule("host", "host.exe").DefineType("Host", TypeAttributes.Public)
        Dim Main = TB.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, GetType(Integer), Type.EmptyTypes)
        Dim IL = Main.GetILGenerator
        IL.Emit(OpCodes.Call, GetType(solvodexCoreF).GetMethod("ProgramUpdate"))
        IL.Emit(OpCodes.Ldc_I4_3)
        IL.Emit(OpCodes.Ret)
        TB.CreateType()
        AB.SetEntryPoint(Main, PEFileKinds.ConsoleApplication)
        AB.Save("host.exe")
        Return Path.Combine(Dir, "host.exe")
    End Function

End Class
