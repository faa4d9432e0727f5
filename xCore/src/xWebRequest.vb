Imports System.Runtime.CompilerServices
Imports System.Web

Namespace xCore.Web
    ''' <summary>What an incoming request carries, as seen behind a load balancer.</summary>
    Public Module HttpRequestExtensions

        ''' <summary>The raw query string, without the leading "?".</summary>
        <Extension()>
        Public Function GetQueryString(Request As HttpRequest) As String
            Return Request.Url.Query.TrimStart("?"c)
        End Function

        ''' <summary>The port the client called: X-Forwarded-Port when a load balancer set it, else the request's own.</summary>
        <Extension()>
        Public Function UrlPort_Forwarded(Request As HttpRequest) As Integer
            Dim ForwardedPort As String = Request.Headers("X-Forwarded-Port")
            If ForwardedPort = "" Then Return Request.Url.Port
            Return CInt(ForwardedPort.Split(","c)(0).Trim)
        End Function

    End Module
End Namespace
