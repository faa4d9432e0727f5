Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

' xIO: Process_Start, files, PortOpen, MonitorPort and a TLS request on 127.0.0.1, FTP against vsftpd (Debian package),
' GetSubnetIPs inside a network namespace the test makes itself.
Public Class CoreIOTests

    ''' <summary>Answers one TLS connection on 127.0.0.1 with "ok:" and what it read; stubs/start.sh made the certificates.</summary>
    Private Shared Function TlsServer(Name As String, ByRef Port As Integer) As Task
        Dim Folder = Path.Combine(StubsFolder, "webhost", "run"), Pfx = Path.GetTempFileName
        Assert.True(Run("openssl", $"pkcs12 -export -in {Folder}/{Name}.crt -inkey {Folder}/{Name}.key -passout pass:x -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out {Pfx}") = 0, "run stubs/start.sh first")
        Dim Cert As New X509Certificate2(Pfx, "x")
        File.Delete(Pfx)
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Port = CType(L.LocalEndpoint, IPEndPoint).Port
        Return Task.Run(Sub()
            Try
                Using Client = L.AcceptTcpClient, Tls As New SslStream(Client.GetStream)
                    Tls.AuthenticateAsServer(Cert)
                    Dim Buffer(99) As Byte, Answer = "ok:".GetBytes.Concat(Buffer.Take(Tls.Read(Buffer, 0, 100))).ToArray
                    Tls.Write(Answer, 0, Answer.Length)
                End Using
            Finally
                L.Stop()
            End Try
        End Sub)
    End Function

    ''' <summary>MonitorPort stops listening while it takes a connection: a client that comes then is refused or reset and tries again.</summary>
    Private Shared Function Ask(Port As Integer, Ping As String) As String
        Dim Answer As String = Nothing
        WaitFor(Function()
            Try
                Using Client As New TcpClient("127.0.0.1", Port) With {.ReceiveTimeout = 3000}
                    Client.GetStream.Write((Ping & vbLf).GetBytes, 0, Ping.Length + 1)
                    Answer = New StreamReader(Client.GetStream).ReadLine
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
            End Try
            Return Answer IsNot Nothing
        End Function)
        Return Answer
    End Function

    <Fact>
    Public Sub ProcessStart_ReturnsOutputAndErrors_OrStopsWaiting()
        Dim Folder = TempFolder()
        File.WriteAllText(Path.Combine(Folder, "hi.sh"), "#!/bin/sh" & vbLf & "echo ""in $PWD $1""" & vbLf & "echo oops >&2" & vbLf)
        Run("chmod", "+x " & Path.Combine(Folder, "hi.sh"))
        Dim Output = xIO.Process_Start("hi.sh", "x11", Folder)
        Assert.Contains("in " & Folder & " x11" & vbLf, Output)
        Assert.Contains("oops" & vbLf, Output)
        Assert.Equal("", xIO.Process_Start("/bin/sleep", "2", "", 100))
        Assert.ThrowsAny(Of ComponentModel.Win32Exception)(Function() xIO.Process_Start("missing.sh", "", Folder))
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub Files_ExistDeleteAndDeleteOldOnes()
        Dim Folder = TempFolder()
        Dim OldLog = Path.Combine(Folder, "old.log"), NewLog = Path.Combine(Folder, "new.log")
        File.WriteAllText(OldLog, "")
        File.WriteAllText(NewLog, "")
        File.SetLastWriteTime(OldLog, Date.Now.AddDays(-10))
        xIO.DeleteFiles(Folder, "*.log", SearchOption.TopDirectoryOnly, 5)
        Assert.Equal({False, True}, {xIO.FileExists(OldLog), xIO.FileExists(NewLog)})
        xIO.DeleteFiles(NewLog, OldLog)
        Assert.False(File.Exists(NewLog))
        Assert.Equal("gone: " & OldLog, Assert.Throws(Of Exception)(Sub() xIO.FileExists_ThrowException(OldLog, "gone: {0}")).Message)
        Directory.Delete(Folder)
        Assert.StartsWith("Directory not found: ", Assert.Throws(Of Exception)(Sub() xIO.DeleteFiles(Folder, "*", SearchOption.AllDirectories, 1)).Message)
    End Sub

    <Fact>
    Public Sub PortOpen_SeesAListeningPort()
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Dim Port = CType(L.LocalEndpoint, IPEndPoint).Port
        Assert.True(xIO.PortOpen(IPAddress.Loopback, Port) AndAlso xIO.PortOpen_TCPClient("127.0.0.1", Port))
        L.Stop()
        Assert.False(xIO.PortOpen(IPAddress.Loopback, Port) OrElse xIO.PortOpen_TCPClient("127.0.0.1", Port))
    End Sub

    ''' <summary>In a child process without AppDomains: MonitorPort's thread never ends, and left in a native Accept it stalls Mono's AppDomain unload.</summary>
    <Fact>
    Public Sub MonitorPort_HandsEachConnectionToTheHandler()
        If Not IsChild() Then
            RunChild(GetType(CoreIOTests), NameOf(MonitorPort_HandsEachConnectionToTheHandler))
            Return
        End If
        ' Its endless BackgroundWorker must not join xunit's SynchronizationContext, which waits for every operation to end.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        For Each Multiple In {False, True}
            Dim Port = FreePort()
            Dim Monitor As New xIO.MonitorPort(Port, Multiple, Sub(Stream)
                Dim Answer = ("pong " & New StreamReader(Stream).ReadLine & vbLf).GetBytes
                Stream.Write(Answer, 0, Answer.Length)
            End Sub, Nothing)
            Assert.Equal({"pong a", "pong b"}, {Ask(Port, "a"), Ask(Port, "b")})
        Next
    End Sub

    <Fact>
    Public Sub Tcp_SendsOverTlsToATrustedServer()
        Dim Port As Integer
        TlsServer("server", Port)
        Assert.Equal("ok:hello", xIO.TCP("hello".GetBytes, "localhost", Port, 3000, "localhost", False).GetString)
        TlsServer("server", Port)
        Assert.Equal("SimulateTOR", Assert.Throws(Of xIO.Exception_TOR)(Function() xIO.TCP("x".GetBytes, "127.0.0.1", Port, 3000, "localhost", True)).Message)
        TlsServer("localemv", Port) ' self-signed, not trusted
        Assert.ThrowsAny(Of System.Security.Authentication.AuthenticationException)(Function() xIO.TCP("x".GetBytes, "127.0.0.1", Port, 3000, "localhost", False))
        Assert.Equal("TCP Connection Timeout", Assert.Throws(Of Exception)(Function() xIO.TCP("x".GetBytes, "127.0.0.1", FreePort, 1000, "localhost", False)).Message)
    End Sub

    <Fact>
    Public Sub Ftp_DownloadsAndListsFromVsftpd()
        Dim Root = TempFolder(), Work = TempFolder(), Port = FreePort()
        Directory.CreateDirectory(Path.Combine(Work, "empty"))
        File.WriteAllText(Path.Combine(Root, "a.txt"), "file a")
        File.WriteAllText(Path.Combine(Root, "b.csv"), "file b")
        File.WriteAllText(Path.Combine(Work, "vsftpd.conf"), $"listen=YES{vbLf}listen_address=127.0.0.1{vbLf}listen_port={Port}{vbLf}anon_root={Root}{vbLf}secure_chroot_dir={Work}/empty{vbLf}seccomp_sandbox=NO{vbLf}")
        Dim Vsftpd = Process.Start(New ProcessStartInfo("/usr/sbin/vsftpd", Path.Combine(Work, "vsftpd.conf")) With {.UseShellExecute = False})
        Try
            Assert.True(WaitFor(Function() xIO.PortOpen(IPAddress.Loopback, Port)), "vsftpd did not start")
            Dim Anonymous As New NetworkCredential("anonymous", "test@company.example"), Url = $"ftp://127.0.0.1:{Port}/"
            Assert.Equal("file a", xIO.DownloadFileStream(Url & "a.txt", Anonymous))
            Assert.Equal({"a.txt", "b.csv"}, xIO.xNLIST(Url, Anonymous).OrderBy(Function(n) n))
            Assert.Equal({"b.csv"}, xIO.xNLIST(Url, Anonymous, "csv"))
            Assert.Equal(FtpStatusCode.ActionNotTakenFileUnavailable, CType(Assert.Throws(Of WebException)(Function() xIO.DownloadFileStream(Url & "none.txt", Anonymous)).Response, FtpWebResponse).StatusCode)
        Finally
            Vsftpd.Kill()
            Vsftpd.WaitForExit()
            Directory.Delete(Root, True)
            Directory.Delete(Work, True)
        End Try
    End Sub

    ''' <summary>Runs again inside a network namespace holding only lo and a made-up 10.123.45.0/24: no packet can leave it.</summary>
    <Fact>
    Public Sub GetSubnetIPs_FindsTheOpenPortOfItsOwnNamespace()
        If Not IsChild() Then
            Dim Ns = "xcore" & Guid.NewGuid.ToString("N").Substring(0, 8), Output = ""
            Assert.True(Run("ip", "netns add " & Ns, Output) = 0, Output)
            Try
                Dim Exec = Function(Command As String) Run("ip", $"netns exec {Ns} ip {Command}")
                Exec("link set lo up")
                ' The kernel may lack the dummy type: a bridge without ports serves the same.
                If Exec("link add xc0 type dummy") <> 0 Then Assert.Equal(0, Exec("link add xc0 type bridge"))
                Assert.Equal(0, Exec("addr add 10.123.45.1/24 dev xc0") + Exec("link set xc0 up"))
                ' The other addresses fail at once rather than wait for ARP: Mono holds a pool thread for each pending connect.
                Assert.Equal(0, Exec("route replace unreachable 10.123.45.0/24"))
                RunChild(GetType(CoreIOTests), NameOf(GetSubnetIPs_FindsTheOpenPortOfItsOwnNamespace), Ns)
            Finally
                Run("ip", "netns del " & Ns)
            End Try
            Return
        End If
        Assert.Equal({"lo", "xc0"}, NetworkInformation.NetworkInterface.GetAllNetworkInterfaces.Select(Function(n) n.Name).OrderBy(Function(n) n))
        Dim L As New TcpListener(IPAddress.Parse("10.123.45.1"), 0)
        L.Start()
        Dim Subnet = xIO.GetSubnetIPs()
        Assert.Equal(255, Subnet.Count)
        Assert.All(Subnet, Sub(IP) Assert.StartsWith("10.123.45.", IP.ToString))
        Assert.Equal({"10.123.45.1"}, xIO.GetSubnetIPs(CType(L.LocalEndpoint, IPEndPoint).Port).Select(Function(IP) IP.ToString))
    End Sub

End Class
