Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' What the Core* tests share.
Friend Module CoreSupport

    Function WaitFor(Condition As Func(Of Boolean), Optional Milliseconds As Integer = 10000) As Boolean
        Dim Watch = Stopwatch.StartNew
        Do Until Condition()
            If Watch.ElapsedMilliseconds > Milliseconds Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    Function FreePort() As Integer
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        FreePort = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
    End Function

    Function TempFolder() As String
        TempFolder = Path.Combine(Path.GetTempPath, "xcore-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(TempFolder)
    End Function

    ''' <summary>Runs a program to its end; its output (and errors) go to Output.</summary>
    Function Run(FileName As String, Arguments As String, Optional ByRef Output As String = "") As Integer
        Using P = Process.Start(New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim Err = P.StandardError.ReadToEndAsync
            Output = P.StandardOutput.ReadToEnd & Err.Result
            P.WaitForExit()
            Return P.ExitCode
        End Using
    End Function

    Function IsChild() As Boolean
        Return Environment.GetEnvironmentVariable("XCORE_CHILD") = "1"
    End Function

    ''' <summary>Runs one test again in a child xunit process without AppDomains (inside network namespace Netns if given), with XCORE_CHILD=1.</summary>
    Sub RunChild(TestClass As Type, Method As String, Optional Netns As String = "")
        Dim Runner = Environment.GetCommandLineArgs.First(Function(a) a.EndsWith("xunit.console.exe"))
        Dim Command = $"XCORE_CHILD=1 mono {Runner} {TestClass.Assembly.Location} -noshadow -noappdomain -parallel none -method {TestClass.FullName}.{Method}"
        Dim Output = ""
        Dim Code = If(Netns = "", Run("env", Command, Output), Run("ip", $"netns exec {Netns} env {Command}", Output))
        Assert.True(Code = 0 AndAlso Output.Contains("Total: 1, Errors: 0, Failed: 0"), Output)
    End Sub

    Function StubsFolder() As String
        Dim Folder = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Folder, "stubs"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        Loop
        Return Path.Combine(Folder, "stubs")
    End Function

End Module
