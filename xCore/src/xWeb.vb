' Wraps WebClient downloads, uploads and form or string posts with per-thread cached clients,
' entry and exit logging, and a fallback from a failed DNS lookup to an alternate IP. Each public
' call builds a lambda that gets a client from MyWebClient, aims it at the address from
' DetermineUrl with the Host header from DetermineHost, and runs the transfer. If the first
' attempt fails with a name-resolution WebException, an alternate IP was given and it was not
' already in use, the lambda runs once more with the alternate flag set. xWebClient applies the
' timeout, keep-alive, protocol version and content length to each request and records the status
' code of the last response. Building an xWebClient also calls TryConfigureTls12 and clears the
' process-wide default proxy, so both global settings change on first use. Under Option Compare
' Text, string tests in this file ignore case, and a Nothing string compares equal to "".
Option Compare Text

Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Threading
Imports System.Collections.Specialized
Imports System.Collections.Concurrent

Namespace xCore
Public Module xWeb

    ''' <summary>
    ''' Returns a client cached per thread and per header combination, so concurrent threads never
    ''' share one WebClient instance. A given thread reuses its client for every call with the same
    ''' settings.
    ''' </summary>
    Private ReadOnly Property MyWebClient(Timeout As Integer, ContentType As String, UserAgent As String, CacheControl As String, Host As String) As xWebClient
        Get
            ' Static, so the dictionary lives for the whole process and is shared by all callers
            ' of this property.
            Static MyClients As New ConcurrentDictionary(Of String, xWebClient)

            ' The key is built from the thread id, timeout and the four header values, each
            ' wrapped in brackets. For example, thread 7 with timeout 60000 contributes the parts
            ' "[7]" and "[60000]", and empty headers contribute "[]". Because every header value
            ' is part of the key, a cached client is only ever reused with the same headers it was
            ' given before.
            Dim cKey As String = (New String() {Thread.CurrentThread.ManagedThreadId.ToString, Timeout.ToString, ContentType, UserAgent, CacheControl, Host}).ToList.ConvertAll(Function(qParam) String.Format("[{0}]", qParam)).ToJoin_


            Dim xRet As xWebClient = Nothing

            ' A key can only be added by its own thread, since the thread id is part of it, so no
            ' other thread can race to add the same entry.
            If MyClients.TryGetValue(cKey, xRet) = False Then

                Logger.Log("MyClients.Count: " & MyClients.Count)
                Logger.Log("Adding New Client: " & cKey)
                xRet = New xWebClient(Timeout)
                ' The update function simply returns the new client, so whichever path runs, the
                ' stored value is the client created here.
                MyClients.AddOrUpdate(cKey, xRet, Function(Key, OldValue) xRet)

            End If


            ' Empty header arguments leave that header untouched. On a new client the header stays
            ' unset, and on a cached client it keeps the value it already had.
            If ContentType <> "" Then
                xRet.Headers(HttpRequestHeader.ContentType) = ContentType
            End If

            If UserAgent <> "" Then
                xRet.Headers(HttpRequestHeader.UserAgent) = UserAgent
            End If

            If CacheControl <> "" Then
                xRet.Headers(HttpRequestHeader.CacheControl) = CacheControl
            End If

            If Host <> "" Then
                ' Set only when an alternate IP is in use. The URL then carries the IP while this
                ' header carries the original host name.
                xRet.Headers(HttpRequestHeader.Host) = Host
            End If

            ' Reads back the stored instance rather than returning xRet directly.
            Return MyClients(cKey)

        End Get
    End Property

    ''' <summary>
    ''' Same header setup as MyWebClient, but it builds a fresh, uncached client on every access.
    ''' </summary>
    Private ReadOnly Property MyWebClientAsync(Timeout As Integer, ContentType As String, UserAgent As String, CacheControl As String, Host As String) As xWebClient
        Get
            Dim xRet As xWebClient = New xWebClient(Timeout)
            If ContentType <> "" Then
                xRet.Headers(HttpRequestHeader.ContentType) = ContentType
            End If

            If UserAgent <> "" Then
                xRet.Headers(HttpRequestHeader.UserAgent) = UserAgent
            End If

            If CacheControl <> "" Then
                xRet.Headers(HttpRequestHeader.CacheControl) = CacheControl
            End If

            If Host <> "" Then
                xRet.Headers(HttpRequestHeader.Host) = Host
            End If

            Return xRet
        End Get
    End Property


    ''' <summary>
    ''' A WebClient that applies per-instance request settings in GetWebRequest and captures the
    ''' status code in GetWebResponse.
    ''' </summary>
    Public Class xWebClient
        Inherits WebClient

        ''' <summary>
        ''' False makes each request use HTTP/1.0. True switches it to HTTP/1.1 (see GetWebRequest).
        ''' </summary>
        Public KeepAlive As Boolean = False
        ''' <summary>
        ''' Zero means no explicit Content-Length is set on the request.
        ''' </summary>
        Public ContentLength As Long
        ''' <summary>
        ''' Request timeout in milliseconds, applied to every request this client makes.
        ''' </summary>
        Dim MyTimeout As Integer

        ''' <summary>
        ''' Holds the status of the most recent successful response. It is read by callers after a
        ''' transfer.
        ''' </summary>
        Public StatusCode As HttpStatusCode

        Public Sub New(ByVal Timeout As Integer)
            MyTimeout = Timeout

            ' Runs on every construction, so each new client reapplies the process-wide security
            ' protocol choice.
            TryConfigureTls12()

            'HACK: DO NOT PROXY BECAUSE OF A COMPUTER PROXY SET UP
            WebRequest.DefaultWebProxy = Nothing


        End Sub

        ''' <summary>
        ''' Called by WebClient for each transfer. It logs the outgoing headers and then overrides
        ''' the timeout, keep-alive, protocol version and redirect settings.
        ''' </summary>
        Protected Overrides Function GetWebRequest(ByVal Address As Uri) As WebRequest
            Dim webReq As HttpWebRequest = DirectCast(MyBase.GetWebRequest(Address), HttpWebRequest)

            'Can't just use KeepAlive property.  Need to set ProtocolVersion

            For i As Integer = 0 To webReq.Headers.Count - 1
                Logger.Log("[Header {0}] {1}: {2}".F(i, webReq.Headers.Keys(i), webReq.Headers(i)))
            Next

            ' A zero value leaves the length for WebClient to work out from the body.
            If ContentLength <> 0 Then webReq.ContentLength = ContentLength

            webReq.Timeout = MyTimeout
            webReq.KeepAlive = KeepAlive
            '1.0 Keep Alive does not work.  blows up the server.  until fixed do not support keep alive
            If KeepAlive = True Then
                ' Keep-alive is only honoured together with HTTP/1.1, so the protocol version
                ' follows the KeepAlive flag.
                webReq.ProtocolVersion = HttpVersion.Version11
            Else
                webReq.ProtocolVersion = HttpVersion.Version10
            End If

            webReq.AllowAutoRedirect = True

            Logger.Log("Timeout: {0}, KA: {1}, PV: {2}".F(webReq.Timeout, webReq.KeepAlive, webReq.ProtocolVersion))

            Return webReq


        End Function
        ''' <summary>
        ''' Stores the response status before returning. A failed call rethrows the exception
        ''' unchanged, and StatusCode is then not updated.
        ''' </summary>
        Protected Overrides Function GetWebResponse(ByVal Request As WebRequest) As WebResponse
            Try

                Dim xRet As HttpWebResponse = DirectCast(MyBase.GetWebResponse(Request), HttpWebResponse)
                StatusCode = xRet.StatusCode
                Return xRet

            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class

    ''' <summary>
    ''' The shape of the lambdas used by the Post overloads. They receive an optional caller client
    ''' and a flag that chooses the alternate IP, and return either bytes or a string.
    ''' </summary>
    Delegate Function ExecutePostDelegate(ByRef client As xWebClient, useAlternateIp As Boolean) As Object

#Region "Original xWeb Commands"

    ''' <summary>
    ''' Downloads text from Address. If the host name cannot be resolved and AlternateIP is set, it
    ''' retries once against that IP, sending the original host as the Host header.
    ''' </summary>
    Public Function DownloadString(Address As String, Optional UserAgent As String = "", Optional Timeout As Integer = 60000, Optional CacheControl As String = "", Optional Library As String = "", Optional AlternateIP As String = "", Optional UseAlternateIP As Boolean = False) As String
        Try


            Logger.Log("Enter")

            ' The lambda rebuilds the URL, the Host header and the cached client for each attempt.
            ' This lets the retry run the same transfer against the IP instead of the name.
            Dim f =
                Function(UseAlternate As Boolean) MyWebClient(Timeout, "", UserAgent, CacheControl, DetermineHost(Address, AlternateIP, UseAlternate)).DownloadString(DetermineUrl(Address, AlternateIP, UseAlternate))

            Try
                Return f.Invoke(UseAlternateIP)
            Catch ex As WebException
                ' Only a name-resolution failure on a first attempt that used the host name leads
                ' to a retry. An empty AlternateIP, an attempt already made on the IP, or any
                ' other error is rethrown.
                If AlternateIP = "" Then
                    Throw
                ElseIf UseAlternateIP = True Then
                    Throw
                Else
                    If Not IsNameResolutionFailure(ex) Then Throw
                    Logger.Log("DNS Error: " & ex.Message)
                    Logger.Log("DNS Fallback to IP: " & AlternateIP)
                    ' A failure of this second attempt goes to the outer handler, which logs it
                    ' and rethrows.
                    Return f.Invoke(True)
                End If
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & Address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Byte-array counterpart of DownloadString, with the same fallback rules. This inner catch
    ''' takes any exception, but IsNameResolutionFailure still limits retries to WebExceptions with
    ''' a DNS status.
    ''' </summary>
    Public Function DownloadData(Address As String, Optional UserAgent As String = "", Optional Timeout As Integer = 60000, Optional CacheControl As String = "", Optional Library As String = "", Optional AlternateIP As String = "", Optional UseAlternateIP As Boolean = False) As Byte()
        Try

            Logger.Log("Enter")
            Dim f =
                Function(UseAlternate As Boolean) MyWebClient(Timeout, "", UserAgent, CacheControl, DetermineHost(Address, AlternateIP, UseAlternate)).DownloadData(DetermineUrl(Address, AlternateIP, UseAlternate))

            Try
                Return f.Invoke(UseAlternateIP)
            Catch ex As Exception
                If AlternateIP = "" Then
                    Throw
                ElseIf UseAlternateIP = True Then
                    Throw
                Else
                    If Not IsNameResolutionFailure(ex) Then Throw
                    Logger.Log("DNS Error: " & ex.Message)
                    Logger.Log("DNS Fallback to IP: " & AlternateIP)
                    Return f.Invoke(True)
                End If
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & Address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Saves the response to FileName, with a longer default timeout of 120 seconds. No user agent
    ''' or cache header is sent.
    ''' </summary>
    Public Sub DownloadFile(Address As String, FileName As String, Optional Timeout As Integer = 120000, Optional AlternateIP As String = "", Optional UseAlternateIP As Boolean = False)
        Try
            Logger.Log("Enter")
            Dim f =
                Sub(UseAlternate As Boolean) MyWebClient(Timeout, "", "", "", DetermineHost(Address, AlternateIP, UseAlternate)).DownloadFile(DetermineUrl(Address, AlternateIP, UseAlternate), FileName)
            Try
                f.Invoke(UseAlternateIP)
            Catch ex As Exception
                If AlternateIP = "" Then
                    Throw
                ElseIf UseAlternateIP = True Then
                    Throw
                Else
                    If Not IsNameResolutionFailure(ex) Then Throw
                    Logger.Log("DNS Error: " & ex.Message)
                    Logger.Log("DNS Fallback to IP: " & AlternateIP)
                    f.Invoke(True)
                End If
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & Address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Posts Data as a string with the given content type and returns the response body. When WebEx
    ''' is True, an HTTP error that carries a response returns that error body instead of throwing.
    ''' </summary>
    Public Function UploadString(Address As String, Data As String, ContentType As String, Optional Timeout As Integer = 60000, Optional WebEx As Boolean = False, Optional AlternateIP As String = "", Optional UseAlternateIP As Boolean = False) As String
        Try
            Logger.Log("Enter")
            Dim f = Function(UseAlternate As Boolean) MyWebClient(Timeout, ContentType, "", "", DetermineHost(Address, AlternateIP, UseAlternate)).UploadString(DetermineUrl(Address, AlternateIP, UseAlternate), "POST", Data)
            Try
                Return f.Invoke(UseAlternateIP)
            Catch ex As Exception
                If AlternateIP = "" Then
                    Throw
                ElseIf UseAlternateIP = True Then
                    Throw
                Else
                    If Not IsNameResolutionFailure(ex) Then Throw
                    Logger.Log("DNS Error: " & ex.Message)
                    Logger.Log("DNS Fallback to IP: " & AlternateIP)
                    Return f.Invoke(True)
                End If
            End Try

        Catch ex As WebException When WebEx <> False AndAlso ex.Response IsNot Nothing
            ' This filtered catch is listed before the general one, so it gets the first chance at
            ' a WebException from either attempt. Exceptions it does not match fall through to
            ' logging and rethrow.
            Return GetResponseString(ex)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & Address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    'if property WebEx is true then thrown exception is non-formatting and must be handled at caller level.
    Private Function GetResponseString(ByVal WebEx As WebException) As String
        ' Reads the whole body of the error response as text. Both the stream and the reader are
        ' disposed before the value is returned.
        Try
            Logger.Log("Enter")

            Using Stream As Stream = WebEx.Response.GetResponseStream
                Using SReader As New StreamReader(Stream)
                    Return SReader.ReadToEnd()
                End Using
            End Using

        Catch ex As Exception
            'suppress non-formated exception and just bubble up web exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Posts a form collection with WebClient's default method and returns the raw response bytes.
    ''' The DNS fallback works as in DownloadString.
    ''' </summary>
    Public Function UploadValues(Address As String, Data As NameValueCollection, Optional Timeout As Integer = 60000, Optional AlternateIP As String = "", Optional UseAlternateIP As Boolean = False) As Byte()
        Try
            Logger.Log("Enter")
            Dim f = Function(UseAlternate As Boolean) MyWebClient(Timeout, "", "", "", DetermineHost(Address, AlternateIP, UseAlternate)).UploadValues(DetermineUrl(Address, AlternateIP, UseAlternate), Data)
            Try
                Return f.Invoke(UseAlternateIP)
            Catch ex As Exception
                If AlternateIP = "" Then
                    Throw
                ElseIf UseAlternateIP = True Then
                    Throw
                Else
                    If Not IsNameResolutionFailure(ex) Then Throw
                    Logger.Log("DNS Error: " & ex.Message)
                    Logger.Log("DNS Fallback to IP: " & AlternateIP)
                    Return f.Invoke(True)
                End If
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & Address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#Disable Warning BC42292 ' Skipped redundant check as Option Infer is On. Click to learn more or disable warning BC42292.

    ''' <summary>
    ''' Same as the overload above, but the caller chooses the HTTP method.
    ''' </summary>
    Public Function UploadValues(address As String, method As String, data As System.Collections.Specialized.NameValueCollection, Optional timeout As Integer = 60000, Optional alternateIP As String = "", Optional useAlternateIP As Boolean = False) As Byte()
        Try
            Logger.Log("Enter")
            Dim f = Function(useAlternate As Boolean) MyWebClient(timeout, "", "", "", DetermineHost(address, alternateIP, useAlternate)).UploadValues(DetermineUrl(address, alternateIP, useAlternate), method, data)
            Try
                Return f.Invoke(useAlternateIP)
            Catch ex As Exception
                If alternateIP = "" Then
                    Throw
                ElseIf useAlternateIP = True Then
                    Throw
                Else
                    If Not IsNameResolutionFailure(ex) Then Throw
                    Logger.Log("DNS Error: " & ex.Message)
                    Logger.Log("DNS Fallback to IP: " & alternateIP)
                    Return f.Invoke(True)
                End If
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#Enable Warning BC42292 ' Skipped redundant check as Option Infer is On. Click to learn more or disable warning BC42292.

#End Region

    ''' <summary>
    ''' Posts a solvodexDictionary as form fields and parses the response bytes back into a
    ''' solvodexDictionary. A caller-supplied client is used as-is; otherwise a cached one is taken.
    ''' </summary>
    Public Function Post(data As solvodexDictionary, address As String, Optional timeout As Integer = 45000, Optional client As xWebClient = Nothing, Optional removeEmptyZeroFalseValues As Boolean = True, Optional alternateIp As String = "", Optional useAlternateIp As Boolean = False) As solvodexDictionary

        Try
            Logger.Log("Enter")

            ' A supplied client skips MyWebClient, so it would never receive the Host header that
            ' the alternate-IP path depends on.
            If useAlternateIp AndAlso (client IsNot Nothing) Then Throw New ArgumentException("cannot use Alternate IP with provided web client")

            ' Works on a copy, optionally without empty, zero or false values, so the caller's
            ' dictionary is left unchanged. The Using block disposes the copy afterwards.
            Using dataCopy As solvodexDictionary = data.ToCopy(removeEmptyZeroFalseValues)
                Dim param As NameValueCollection = dataCopy.ToNameValueCollection

                ' If() picks the supplied client when there is one, and otherwise a cached client
                ' built with the alternate-aware Host header.
                Dim executePost As ExecutePostDelegate =
                    Function(ByRef localClient As xWebClient, useAlternate As Boolean) If(localClient, MyWebClient(timeout, "", "", "", DetermineHost(address, alternateIp, useAlternate))).UploadValues(DetermineUrl(address, alternateIp, useAlternate), "POST", param)

                Dim postResult As Byte() = CType(Post(address, client, executePost, alternateIp, useAlternateIp), Byte())

                ' The form collection is wiped once the post has returned, before the response is
                ' parsed.
                param.Wipe()

                Try
                    Return New solvodexDictionary(postResult)
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                    ' If the response cannot be parsed, the raw bytes are logged as text to help
                    ' find the cause.
                    Logger.Log("Bytes: " & postResult.GetString())
                    Throw
                End Try
            End Using

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' String-body version of Post, returning the response text. The client parameter is ByRef so
    ''' it can be passed straight into the delegate.
    ''' </summary>
    Public Function Post(data As String, address As String, Optional timeout As Integer = 45000, Optional ByRef client As xWebClient = Nothing, Optional alternateIp As String = "", Optional useAlternateIp As Boolean = False) As String

        Try
            Logger.Log("Enter")

            If useAlternateIp AndAlso (client IsNot Nothing) Then Throw New ArgumentException("Cannot use Alternate IP with provided web client")

            Dim executePost As ExecutePostDelegate =
                Function(ByRef localClient As xWebClient, useAlternate As Boolean) If(localClient, MyWebClient(timeout, "", "", "", DetermineHost(address, alternateIp, useAlternate))).UploadString(DetermineUrl(address, alternateIp, useAlternate), "POST", data)

            Return CType(Post(address, client, executePost, alternateIp, useAlternateIp), [String])
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Shared retry core for both Post overloads. It runs the delegate, and on a name-resolution
    ''' failure with an alternate IP not yet in use, runs it once more with the flag set.
    ''' </summary>
    Private Function Post(address As String, client As xWebClient, funcExecute As ExecutePostDelegate, Optional alternateIp As String = "", Optional useAlternateIp As Boolean = False) As Object

        Try
            Logger.Log("Enter")

            ' Repeats the public overloads' guard so this core keeps the same rule for any caller.
            If useAlternateIp AndAlso (client IsNot Nothing) Then Throw New ArgumentException("Cannot use Alternate IP with provided web client")


            Try
                Return funcExecute(client, useAlternateIp)

            Catch ex As Exception
                If alternateIp = "" Then
                    Throw
                ElseIf useAlternateIp = True Then
                    Throw
                Else
                    If Not IsNameResolutionFailure(ex) Then Throw
                    Logger.Log("DNS Error: " & ex.Message)
                    Logger.Log("DNS Fallback to IP: " & alternateIp)
                    Return funcExecute(client, True)
                End If
            End Try

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Logger.Log("URL: " & address)
            Throw
        Finally
            Logger.Log("Exit")
        End Try

    End Function


#Region "Private DNS Helpers"

    ''' <summary>
    ''' Only a WebException whose status is NameResolutionFailure counts. Timeouts, HTTP errors and
    ''' other exceptions never trigger the IP fallback.
    ''' </summary>
    Private Function IsNameResolutionFailure(ex As Exception) As Boolean
        Return TypeOf ex Is WebException AndAlso DirectCast(ex, WebException).Status = WebExceptionStatus.NameResolutionFailure
    End Function

    ''' <summary>
    ''' Returns the URL unchanged unless an alternate IP is both given and selected. In that case
    ''' the host part of the URL is swapped for the IP, keeping the scheme, port and path.
    ''' </summary>
    Private Function DetermineUrl(url As String, alternateIP As String, useAlternateIP As Boolean) As String
        Try
            If alternateIP = "" Then Return url
            If useAlternateIP = False Then Return url
            ' New Uri throws on a malformed URL; the exception is logged and rethrown.
            Return url.xReplaceFirst(New Uri(url).Host, alternateIP)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns "" unless the alternate IP is in use, and MyWebClient then sets no Host header.
    ''' Otherwise it returns the original host name so the server still sees it.
    ''' </summary>
    Private Function DetermineHost(url As String, alternateIP As String, useAlternateIP As Boolean) As String
        Try
            If alternateIP = "" Then Return ""
            If useAlternateIP = False Then Return ""
            Return New Uri(url).Host
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Requests TLS 1.2 for the whole process and reports whether it stayed in effect.
    ''' </summary>
    Public Function TryConfigureTls12() As Boolean
        ' Static, so after one downgrade every later call requests plain TLS directly and returns
        ' False.
        Static goal As SecurityProtocolType = SecurityProtocolType.Tls12
        Try
            System.Net.ServicePointManager.SecurityProtocol = goal
            ' The version test folds major and minor into one number. Version 6.0 gives 6.0, which
            ' is at most 6, so the protocol drops to TLS. Version 6.1 gives 6.1 and 10.0 gives 10,
            ' so both keep TLS 1.2. Unix and macOS are never downgraded.
            If (System.Net.ServicePointManager.SecurityProtocol And SecurityProtocolType.Tls12) = SecurityProtocolType.Tls12 AndAlso Environment.OSVersion.Platform.NotIn(PlatformID.Unix, PlatformID.MacOSX) AndAlso (Environment.OSVersion.Version.Major + Environment.OSVersion.Version.Minor / 10) <= 6 Then
                goal = SecurityProtocolType.Tls
                System.Net.ServicePointManager.SecurityProtocol = goal
            End If
        Catch ex As Exception
            Throw
        End Try

        ' True only if the TLS 1.2 bit is still set after any downgrade.
        Return (System.Net.ServicePointManager.SecurityProtocol And SecurityProtocolType.Tls12) = SecurityProtocolType.Tls12

    End Function
End Module
End Namespace
