' Builds a GenericHttpRequest snapshot either from an ASP.NET HttpRequest or from a URL string.
' The ToGeneric extension copies the headers, path, URL, method, user agent and forwarded address.
' If reading the query string or the forwarded port fails, ToGeneric stores a fallback value and
' records the exception in Errors instead of throwing.
Imports System.Web
Imports xCore.Web


Public Module modGenericHttpRequest

    <Runtime.CompilerServices.Extension>
    Public Function ToGeneric(Request As HttpRequest) As GenericHttpRequest
        Dim oGReq = New GenericHttpRequest()
        oGReq.Headers = Request.Headers.ToDictionary(False, False)
        Try
            oGReq.QueryString = Request.GetQueryString()
        Catch ex As Exception
            oGReq.QueryString = ""
            oGReq.Errors.Add("QueryString", ex)
        End Try

        oGReq.Path = Request.Path
        oGReq.Url = Request.Url
        oGReq.HttpMethod = Request.HttpMethod
        ' The RequestType setter also overwrites HttpMethod, so this value replaces the one copied
        ' on the line above.
        oGReq.RequestType = Request.RequestType
        oGReq.UserAgent = Request.UserAgent
        oGReq.UserHostAddress_Forwarded = solvodexExtensions.UserHostAddress_Forwarded(Request.ServerVariables("HTTP_X_FORWARDED_FOR"), Request.UserHostAddress)
        Try
            oGReq.UrlPort_Forwarded = Request.UrlPort_Forwarded
        Catch ex As Exception
            ' A value of -1 makes the UrlPort_Forwarded getter fall back to Url.Port.
            oGReq.UrlPort_Forwarded = -1
            oGReq.Errors.Add("UrlPort_Forwarded", ex)
        End Try

        ' Only the stream reference is kept here; GetInputStream reads it later.
        oGReq.InputStream = Request.InputStream

        Return oGReq
    End Function
End Module
Public Class GenericHttpRequest

    Public Sub New()
    End Sub

    Public Sub New(Url As String, QueryString As String)
        Me.Url = New Uri(Url)
        Me.QueryString = QueryString
        ' Uri.Port supplies the scheme's default when the string has no port, e.g. 443 for https.
        _UrlPortForwarded = Me.Url.Port
        Me.Path = Me.Url.AbsolutePath
        RequestType = "GET"
    End Sub

    Public Property Errors As New Dictionary(Of String, Exception)

    Public Property UserAgent As String

    Public Property Url As Uri

    Public Property Headers As solvodexDictionary

    Public Property QueryString As String

    Public Property UserHostAddress_Forwarded As String

    Private _UrlPortForwarded As Integer
    Public Property UrlPort_Forwarded As Integer
        Get
            ' A stored port of zero or less defers to the URL's own port, so Url must be set
            ' before this is read.
            If _UrlPortForwarded <= 0 Then
                Return Url.Port
            End If
            Return _UrlPortForwarded
        End Get
        Set(value As Integer)
            _UrlPortForwarded = value
        End Set
    End Property

    Public Property HttpMethod As String

    Private _RequestType As String

    Public Property RequestType As String
        Get
            Return _RequestType
        End Get
        Set(value As String)
            HttpMethod = value
            _RequestType = value
        End Set
    End Property

    Public Property ContentType As String

    Public Property AcceptTypes As String()

    Public Property Path As String
    Public Property InputStream As IO.Stream

    Public Function GetInputStream() As String
        Try
            ' Reads from the stream's current position to its end and does not dispose the reader.
            ' A later call on a stream already at its end gets an empty string.
            Return (New IO.StreamReader(InputStream)).ReadToEnd().Trim()
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

End Class
