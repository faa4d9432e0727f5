Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Threading
Imports xCore.Web
Imports Xunit

' xWeb (download/upload/post, alternate IP) and xWeb2 + TimeoutHandler, against an HttpListener on 127.0.0.1.
Public Class CoreWebTests
    Implements IDisposable

    Private ReadOnly Port As Integer = FreePort()
    Private ReadOnly Url As String = "http://127.0.0.1:" & Port & "/"
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Closing As New ManualResetEvent(False)

    Public Sub New()
        Listener.Prefixes.Add(Url)
        Listener.Prefixes.Add("http://localhost:" & Port & "/")
        Listener.Start()
        Listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Closing.Set()
        Listener.Close()
    End Sub

    ''' <summary>/slow answers late, /fail with 500, /missing with 404, /gateway with a query string; other paths echo the request.</summary>
    Private Sub Answer(Result As IAsyncResult)
        Try
            Dim C = Listener.EndGetContext(Result)
            Listener.BeginGetContext(AddressOf Answer, Nothing)
            Dim Body = New StreamReader(C.Request.InputStream).ReadToEnd
            Dim Text = $"{C.Request.HttpMethod} {C.Request.RawUrl} host={C.Request.Headers("Host")} type={C.Request.ContentType} ua={C.Request.UserAgent} x={C.Request.Headers("X-Test")} body={Body}"
            Select Case C.Request.Url.AbsolutePath
                Case "/slow" : Closing.WaitOne(3000)
                Case "/fail" : C.Response.StatusCode = 500 : Text = "bad " & Body
                Case "/missing" : C.Response.StatusCode = 404 : Text = "no such"
                Case "/gateway" : Text = "xResult=A&xEcho=" & Uri.EscapeDataString(Body)
            End Select
            C.Response.OutputStream.Write(Text.GetBytes, 0, Text.GetBytes.Length)
            C.Response.Close()
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub Downloads_GetTheAnswer()
        Assert.Equal($"GET /a?q=1 host=127.0.0.1:{Port} type= ua=xcore x= body=", xWeb.DownloadString(Url & "a?q=1", "xcore"))
        Assert.StartsWith("GET /b ", xWeb.DownloadData(Url & "b").GetString)
        Dim FileName = Path.GetTempFileName
        xWeb.DownloadFile(Url & "c", FileName)
        Assert.StartsWith("GET /c ", File.ReadAllText(FileName))
        File.Delete(FileName)
        Assert.Equal(WebExceptionStatus.ProtocolError, Assert.Throws(Of WebException)(Function() xWeb.DownloadString(Url & "missing")).Status)
    End Sub

    <Fact>
    Public Sub AlternateIP_SendsToTheIPWithTheNameAsHost()
        Assert.StartsWith("GET /d host=localhost ", xWeb.DownloadString("http://localhost:" & Port & "/d", AlternateIP:="127.0.0.1", UseAlternateIP:=True))
        Assert.Throws(Of ArgumentException)(Function() xWeb.Post("a", Url, client:=New xWeb.xWebClient(1000), alternateIp:="127.0.0.1", useAlternateIp:=True))
        ' A name that does not resolve falls back to the alternate IP: the listener there answers 400 for a host it does not serve.
        Dim Unresolved = "http://no-such-name.invalid:" & Port & "/e"
        Assert.Equal(400, HttpStatusCode(Assert.Throws(Of WebException)(Function() xWeb.DownloadString(Unresolved, AlternateIP:="127.0.0.1"))))
        Assert.Equal(400, HttpStatusCode(Assert.Throws(Of WebException)(Function() xWeb.DownloadData(Unresolved, AlternateIP:="127.0.0.1"))))
    End Sub

    <Fact>
    Public Sub Uploads_PostTheBody_AndWebExReturnsTheErrorAnswer()
        Assert.Equal($"POST /u host=127.0.0.1:{Port} type=text/plain ua= x= body=a=1", xWeb.UploadString(Url & "u", "a=1", "text/plain"))
        Assert.Equal("bad a=2", xWeb.UploadString(Url & "fail", "a=2", "text/plain", WebEx:=True))
        Assert.Throws(Of WebException)(Function() xWeb.UploadString(Url & "fail", "a=3", "text/plain"))
        Dim Values As New NameValueCollection From {{"a", "1"}, {"b", "x y"}}
        Assert.EndsWith("body=a=1&b=x+y", xWeb.UploadValues(Url & "v", Values).GetString)
        Assert.StartsWith("PUT /v ", xWeb.UploadValues(Url & "v", "PUT", Values).GetString)
    End Sub

    <Fact>
    Public Sub Post_SendsTheDictionaryWithoutEmptyValues_AndReadsTheAnswer()
        Dim Reply = xWeb.Post(New solvodexDictionary("xKey=k1&xAmount=0&xCommand=cc:sale"), Url & "gateway")
        Assert.Equal("A", Reply("xResult"))
        Assert.Equal("xKey=k1&xCommand=cc%3Asale", Reply("xEcho"), ignoreCase:=True)
        Assert.StartsWith("POST /p ", xWeb.Post("raw", Url & "p"))
    End Sub

    <Fact>
    Public Sub Web2_SendsAndHandlesTheAnswer()
        Dim Response = xWeb2.WebConnect(Url & "j", EnumHttpMethod.POST, "{""a"":1}", Headers:=New Dictionary(Of String, String) From {{"X-Test", "7"}}).Result
        Assert.Equal($"POST /j host=127.0.0.1:{Port} type=application/json; charset=utf-8 ua= x=7 body={{""a"":1}}", xWeb2.HandleResponse(Response))
        Assert.StartsWith("GET /k ", xWeb2.HandleResponseAsync(xWeb2.WebConnect(Url & "k", EnumHttpMethod.GET).Result).Result)
        Dim Missing = Assert.Throws(Of xCore.HttpException)(Function() xWeb2.HandleResponse(xWeb2.WebConnect(Url & "missing", EnumHttpMethod.GET).Result))
        Assert.Equal("NotFound no such", Missing.StatusCode.ToString & " " & Missing.Message)
    End Sub

    <Fact>
    Public Sub TimeoutHandler_EndsASlowRequestWithATimeout()
        Dim Watch = Stopwatch.StartNew
        Dim Ex = Assert.Throws(Of AggregateException)(Sub() xWeb2.WebConnect(Url & "slow", EnumHttpMethod.GET, ReqTimeout:=TimeSpan.FromMilliseconds(300)).Wait())
        Assert.IsType(Of TimeoutException)(Ex.InnerException)
        Assert.True(Watch.ElapsedMilliseconds < 2500)
    End Sub

End Class
