Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Text
Imports System.Net.Sockets
Imports System.Diagnostics
Imports System.Diagnostics.CodeAnalysis
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Reflection
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Concurrent

Namespace xCore
Public Module xIO

    'ACII Codes
    Public Const _SOH As Byte = 1
    Public Const SOH As Char = Chr(_SOH) '= Start of Heading
    Public Const _STX As Byte = 2
    Public Const STX As Char = Chr(_STX) '= Start of Text
    Public Const _ETX As Byte = 3
    Public Const ETX As Char = Chr(_ETX) '= End of Text
    Public Const _EOT As Byte = 4
    Public Const EOT As Char = Chr(_EOT) '= End of Transmission
    Public Const _ENQ As Byte = 5
    Public Const ENQ As Char = Chr(_ENQ) '= Enquire
    Public Const _ACK As Byte = 6
    Public Const ACK As Char = Chr(_ACK) '= Accknowledge
    Public Const _BS As Byte = 6
    Public Const BS As Char = Chr(_BS) '= Backspace
    Public Const _SO As Byte = 14
    Public Const SO As Char = Chr(_SO) '= Shift Out
    Public Const _SI As Byte = 15
    Public Const SI As Char = Chr(_SI) '= Shift In
    Public Const DLE As Char = Chr(16) '= Data Link Escape
    Public Const _HB As Byte = 17
    Public Const HB As Char = Chr(_HB)
    Public Const _NAK As Byte = 21
    Public Const NAK As Char = Chr(_NAK) '= NegativeAcknowledge
    Public Const CAN As Char = Chr(24) 'ASCII code 18 is cancel
    Public Const _ETB As Byte = 23
    Public Const ETB As Char = Chr(_ETB) '= End of Transmission Block
    Public Const _SUB As Byte = 26
    Public Const [SUB] As Char = Chr(_SUB) '= Substitute
    Public Const _ESC As Byte = 27
    Public Const ESC As Char = Chr(_ESC) '= Escape
    Public Const _FS As Byte = 28
    Public Const FS As Char = Chr(_FS) '= Field Separator
    Public Const GS As Char = Chr(29) '= Group Separator
    Public Const RS As Char = Chr(30) '= Record Separator
    Public Const _US As Byte = 31
    Public Const US As Char = Chr(_US)
    Public Const MSS As Char = Chr(33) 'ASCII code 33 is max segment size
    Public Const Packet_Type_Delimiter As Char = "."c

    Public Function Process_Start(ByVal FileName As String, ByVal Arguments As String, Optional ByVal WorkingDirectory As String = "", Optional ByVal WaitForExit As Integer = 30000, Optional ByVal IgnoreOutput As Boolean = False) As String
        Try
            Logger.Log("Enter")
            Logger.Log("FileName: " & FileName)
            Logger.Log("Arguments: " & Arguments)
            Logger.Log("WorkingDirectory: " & WorkingDirectory)
            Logger.Log("Current Directory: " & Directory.GetCurrentDirectory())
            Dim FullPath As String = ""
            If Path.IsPathRooted(FileName) Then
                FullPath = FileName.Replace("\", "\\")
            Else
                FullPath = Path.Combine(WorkingDirectory, FileName).Replace("\", "\\")
            End If
            Logger.Log("Full Path: " & FullPath)
            Dim MyOutput As New Output
            Using MyProcess As New Process
                With MyProcess.StartInfo
                    .FileName = FullPath
                    .Arguments = Arguments
                    .WorkingDirectory = WorkingDirectory
                    .UseShellExecute = False
                    .CreateNoWindow = True
                    .RedirectStandardOutput = True
                    .RedirectStandardError = True
                    .ErrorDialog = False
                End With
                AddHandler MyProcess.OutputDataReceived, AddressOf MyOutput.StandardOutputHandler
                AddHandler MyProcess.ErrorDataReceived, AddressOf MyOutput.ErrorHandler
                MyProcess.Start()
                If Not IgnoreOutput Then
                    MyProcess.BeginOutputReadLine()
                    MyProcess.BeginErrorReadLine()
                End If
                Logger.Log("WaitForExit: " & WaitForExit)
                If MyProcess.WaitForExit(WaitForExit) Then
                    Logger.Log("WaitForExit")
                    MyProcess.WaitForExit()
                End If
                MyProcess.Close()
                RemoveHandler MyProcess.OutputDataReceived, AddressOf MyOutput.StandardOutputHandler
                RemoveHandler MyProcess.ErrorDataReceived, AddressOf MyOutput.ErrorHandler
            End Using
            Logger.Log("MyOutput: " & MyOutput.Text.ToString())
            Return MyOutput.Text.ToString()
        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Public Function FileExists(ByVal FullFilePath As String) As Boolean
        Return File.Exists(FullFilePath)
    End Function
    Public Sub FileExists_ThrowException(ByVal File As String, Optional ByVal Message As String = "File not found: {0}")
        If Not System.IO.File.Exists(File) Then
            Throw New System.Exception(String.Format(Message, File))
        End If
    End Sub
    Public Sub DeleteFile(ByVal FileName As String)
        Try
            Logger.Log("Enter")
            FileExists_ThrowException(FileName, "File not found: {0}")
            File.Delete(FileName)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    Public Sub DeleteFiles(ByVal ParamArray FilePaths() As String)
        For Each FilePath As String In FilePaths
            DeleteFile(FilePath)
        Next
    End Sub
    Public Sub DeleteFiles(ByVal Path As String, ByVal SearchPattern As String, ByVal SearchOption As System.IO.SearchOption, ByVal DaysOld As Integer)
        Try
            Logger.Log("Enter")
            If Not Directory.Exists(Path) Then
                Throw New System.Exception("Directory not found: " & Path)
            End If
            Logger.Log("Path: " & Path)
            Dim Folder As New DirectoryInfo(Path)
            Dim Files As IEnumerable(Of FileInfo) = Folder.GetFiles(SearchPattern, SearchOption).ToList.Where(Function(x As FileInfo) x.LastWriteTime < NowLambda().AddDays(DaysOld * -1))
            For Each OldFile As FileInfo In Files
                Try
                    Logger.Log("File Name: " & OldFile.FullName)
                    OldFile.Delete()
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                End Try
            Next
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Private Class Output
        Public Text As New System.Text.StringBuilder

        Public Sub StandardOutputHandler(ByVal Sender As Object, ByVal e As DataReceivedEventArgs)
            'Collect the command output.
            Try
                Logger.Log("Enter")
                If Not String.IsNullOrEmpty(e.Data) Then
                    Text.AppendLine(e.Data)
                End If
            Catch ex As Exception
                Throw Logger.LogException(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Sub
        Public Sub ErrorHandler(ByVal Sender As Object, ByVal e As DataReceivedEventArgs)
            'Collect the ERROR command output.
            Try
                Logger.Log("Enter")
                If Not String.IsNullOrEmpty(e.Data) Then
                    Text.AppendLine(e.Data)
                End If
            Catch ex As Exception
                Throw Logger.LogException(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Sub
    End Class
    Private Class Subnet
        Public Port As Integer
        Public Queue As ConcurrentQueue(Of IPAddress) = New ConcurrentQueue(Of IPAddress)
        Public Open As ConcurrentBag(Of IPAddress) = New ConcurrentBag(Of IPAddress)
        Public Closed As ConcurrentBag(Of IPAddress) = New ConcurrentBag(Of IPAddress)
        Public Sub Check()
            While True
                Try
                    Dim IP As IPAddress = Nothing
                    If Queue.TryDequeue(IP) = False Then Exit While
                    If PortOpen(IP, Port) = True Then
                        Open.Add(IP)
                    Else
                        Closed.Add(IP)
                    End If
                Catch ex As Exception
                    If Logger.CustomMsgBox IsNot Nothing Then
                        Logger.CustomMsgBox.Invoke(ex.Message)
                    Else
                        Logger.Log(String.Format("Unable to display MessageBox: {0}", ex.Message))
                        System.Console.WriteLine(ex.Message)
                    End If
                End Try
            End While
        End Sub
    End Class
    Public Class MonitorPort
        Public MyPort As Integer
        Public MyAllowMultipleConnections As Boolean
        Public MyProcessHTTP As Action(Of NetworkStream)
        Public MyProcessHTTPS As Action(Of NetworkStream)
        Public Sub New(ByVal Port As Integer, ByVal AllowMultipleConnections As Boolean, ByVal ProcessHTTP As Action(Of NetworkStream), ByVal ProcessHTTPS As Action(Of NetworkStream))
            MyPort = Port
            MyAllowMultipleConnections = AllowMultipleConnections
            MyProcessHTTP = ProcessHTTP
            MyProcessHTTPS = ProcessHTTPS

            Logger.BackgroundThread(AddressOf HTTP, Nothing)
        End Sub
        Public Sub HTTP()
            Try
                xCore.Logger.Log("Enter")
                If Integer.TryParse(Nz(Me.MyPort, ""), Me.MyPort) = False Then
                    Throw New System.Exception("Invalid Port")
                End If
                Dim listener As New TcpListener(IPAddress.Any, MyPort)
                While True
                    Try
                        xCore.Logger.Log("Start: " & MyPort)
                        listener.Start()
                        xCore.Logger.Log("Accept: " & MyPort)
                        Dim client As TcpClient = listener.AcceptTcpClient()
                        If MyAllowMultipleConnections Then
                            xCore.Logger.Log("Background: " & MyPort)
                            xCore.Logger.BackgroundThread(AddressOf Process, client, Nothing)
                        Else
                            xCore.Logger.Log("Inline: " & MyPort)
                            Process(client)
                        End If
                        xCore.Logger.Log("Stop: " & MyPort)
                        listener.Stop()
                    Catch ex As Exception
                        xCore.Logger.Log("Error: " & MyPort)
                        xCore.Logger.LogException(ex, "")
                    End Try
                End While
            Catch ex As Exception
                xCore.Logger.Log("Error: " & MyPort)
                Throw xCore.Logger.LogException_LogOnly(ex, "")
            Finally
                xCore.Logger.Log("Exit")
            End Try
        End Sub
        Public Sub Process(ByVal Client As Object)
            Try
                xCore.Logger.Log("Enter")
                Dim client_ As TcpClient = DirectCast(Client, TcpClient)
                Dim stream As NetworkStream = client_.GetStream()
                Try
                    Try
                        If MyProcessHTTPS Is Nothing Then
                            xCore.Logger.Log("HTTP: " & MyPort)
                            MyProcessHTTP(stream)
                        Else
                            xCore.Logger.Log("HTTPS: " & MyPort)
                            MyProcessHTTPS(stream)
                        End If
                    Catch ex As IOException
                        If ex.Message = "The handshake failed due to an unexpected packet format." Then
                            xCore.Logger.Log("HTTP: " & MyPort)
                            MyProcessHTTP(stream)
                        Else
                            Throw
                        End If
                    Catch ex As Exception
                        Throw Logger.LogException_LogOnly(ex, "")
                    End Try
                Catch ex As Exception
                    xCore.Logger.LogException_LogOnly(ex, "")
                End Try
                client_.Close()
            Catch ex As Exception
                Throw xCore.Logger.LogException_LogOnly(ex, "")
            Finally
                xCore.Logger.Log("Exit")
            End Try
        End Sub
    End Class

    Public Function PortOpen_TCPClient(ByVal Hostname As String, ByVal Port As Integer) As Boolean
        Try
            Logger.Log("Enter")
            Using objTCPClient As New System.Net.Sockets.TcpClient
                Dim asyncResult As IAsyncResult
                asyncResult = objTCPClient.BeginConnect(Hostname, Port, Nothing, Nothing)
                PortOpen_TCPClient = asyncResult.AsyncWaitHandle.WaitOne(250, True) And objTCPClient.Connected
                If PortOpen_TCPClient Then
                    objTCPClient.EndConnect(asyncResult)
                End If
                objTCPClient.Close()
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Public Function PortOpen(ByVal IP As System.Net.IPAddress, ByVal Port As Integer) As Boolean
        Try
            Dim Socket_ As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
            Dim asyncResult As IAsyncResult = Socket_.BeginConnect(IP, Port, Nothing, Nothing)
            Dim success As Boolean = asyncResult.AsyncWaitHandle.WaitOne(250, True)
            If success AndAlso Socket_.Connected Then
                PortOpen = True
            Else
                PortOpen = False
            End If
            Socket_.Close()
            Socket_ = Nothing
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function
    Public Function GetSubnetIPs() As List(Of System.Net.IPAddress)
        Try
            Logger.Log("Enter")
            Dim addresses As New List(Of System.Net.IPAddress)
            For Each netinf As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                Dim properties As System.Net.NetworkInformation.IPInterfaceProperties = netinf.GetIPProperties()
                For Each info As System.Net.NetworkInformation.UnicastIPAddressInformation In properties.UnicastAddresses
                    If Nz(info.IPv4Mask, "") = "255.255.255.0" Then
                        addresses.Add(info.Address)
                    End If
                Next
            Next
            'generate the whole subnet
            Dim ret As New List(Of IPAddress)
            For Each baseaddress As IPAddress In addresses
                Dim bytes As Byte() = baseaddress.GetAddressBytes()
                For ip As Byte = 0 To 254
                    bytes(bytes.Length - 1) = ip
                    ret.Add(New IPAddress(bytes))
                Next
            Next
            Return ret
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Public Function GetSubnetIPs(ByVal Port As Integer) As List(Of System.Net.IPAddress)
        Try
            Logger.Log("Enter")
            'Add all subnet IP's
            Dim Subnet As New Subnet With {.Port = Port}
            For Each IP As IPAddress In GetSubnetIPs()
                Subnet.Queue.Enqueue(IP)
            Next

            'Start background tasks
            Dim Stopwatch As New Diagnostics.Stopwatch
            Stopwatch.Start()
            Dim Tasks As New List(Of System.Threading.Tasks.Task)
            For i As Integer = 0 To 35
                Dim t As New System.Threading.Tasks.Task(AddressOf Subnet.Check)
                t.Start()
                Tasks.Add(t)
            Next

            'Wait for all tasks to complete
            While Tasks.TrueForAll(Function(x) x.IsCompleted) = False
                Threading.Thread.Sleep(300)
            End While
            Stopwatch.Stop()

            'Return open IP's
            Return Subnet.Open.ToList
        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Class Exception_TOR
        Inherits System.Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal InnerException As Exception)
            MyBase.New(InnerException.Message, InnerException)
        End Sub
    End Class
    Public Function TCP(ByVal Data() As Byte, ByVal Hostname As String, ByVal Port As Integer, ByVal Timeout As Integer, ByVal AuthenticateAsClient As String, ByVal SimulateTOR As Boolean) As Byte()
        Try
            Logger.Log("Enter")
            Using objTCPClient As New System.Net.Sockets.TcpClient
                Dim asyncResult As IAsyncResult
                asyncResult = objTCPClient.BeginConnect(Hostname, Port, Nothing, Nothing)
                If Not asyncResult.AsyncWaitHandle.WaitOne(Timeout, True) OrElse Not objTCPClient.Connected Then
                    Logger.Log("Hostname: " & Hostname)
                    Logger.Log("Port: " & Port)
                    objTCPClient.Close()
                    Throw New System.Exception("TCP Connection Timeout")
                End If
                Dim objSslStream As New SslStream(objTCPClient.GetStream(), False, AddressOf ValidateServerCertificate, Nothing)
                objSslStream.AuthenticateAsClient(AuthenticateAsClient)

                Try
                    If SimulateTOR = True Then Throw New Exception_TOR("SimulateTOR")
                    objSslStream.Write(Data)

                    Dim response As Byte() = New Byte(objTCPClient.ReceiveBufferSize - 1) {}
                    Dim numberOfBytesReceived As Integer = objSslStream.Read(response, 0, response.Length)
                    objTCPClient.EndConnect(asyncResult)
                    objTCPClient.Close()

                    'Copy data of interest
                    Dim MyByteArray(numberOfBytesReceived - 1) As Byte
                    Array.Copy(response, MyByteArray, numberOfBytesReceived)

                    Dim DataLength As Integer = MyByteArray.Length
                    Return MyByteArray

                Catch ex As Exception_TOR
                    Throw Logger.LogException_LogOnly(ex, "")
                Catch ex As Exception
                    Throw Logger.LogException_LogOnly(New Exception_TOR(ex), "")
                End Try
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Private Function ValidateServerCertificate(
          ByVal sender As Object,
          ByVal certificate As X509Certificate,
          ByVal chain As X509Chain,
          ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Function DownloadFileStream(ByVal RequestUri As String, ByVal Credentials As System.Net.NetworkCredential, Optional ByVal FtpPassive As Boolean = True) As String
        Try
            Logger.Log("Enter")
            Dim request As System.Net.FtpWebRequest = DirectCast(System.Net.WebRequest.Create(RequestUri), System.Net.FtpWebRequest)
            request.Credentials = Credentials
            request.UsePassive = FtpPassive
            Using sr As New StreamReader(request.GetResponse().GetResponseStream)
                Return sr.ReadToEnd
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Public Function xNLIST(ByVal Uri As String, ByVal Credentials As System.Net.NetworkCredential, Optional ByVal ext As String = "") As List(Of String)
        Try
            Logger.Log("Enter")
            Dim nl As New List(Of String)
            Dim request As System.Net.FtpWebRequest = DirectCast(System.Net.WebRequest.Create(Uri), System.Net.FtpWebRequest)
            request.Credentials = Credentials
            request.Method = "NLST"
            Dim stream As Stream = request.GetResponse().GetResponseStream()
            Using sr As StreamReader = New StreamReader(stream)
                Dim line As String = sr.ReadLine()
                While Not line.IsNullOrWhiteSpace
                    If ext.IsNullOrEmpty OrElse line.EndsWith("." & ext) Then nl.Add(line)
                    line = sr.ReadLine()
                End While
            End Using
            Return nl
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function Test_FS_EqualsSign_EmptyString() As Boolean
        Return FS = ""
    End Function
    Public Function Test_FS_IsNullOrEmpty() As Boolean
        Return FS.ToString.IsNullOrEmpty
    End Function
    Public Function Test_FS_Equals_EmptyString() As Boolean
        Return FS.Equals("")
    End Function

End Module
End Namespace
