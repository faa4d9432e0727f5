Option Compare Text

Namespace xCore
Public Module solvodexEmail

    Public Structure Email_Provider
        Dim Host As String 'Fully Qualified Domain name of the host
        Dim Port As String 'Almost always 25

        'Optional
        Dim UserName As String 'Is optional because sometimes scripts can authenticate
        Dim Password As String 'ibid

        Public Sub New(setHost As String, setPort As String, setUserName As String, setPassword As String)
            Host = setHost
            Port = solvodexCore.Nz(setPort, "25")
            UserName = setUserName
            Password = setPassword
        End Sub
    End Structure

    Public Email_Errors_To As String 'this email address gets error messages
    Public Email_Errors_SubjectPrefix As String 'text to be added before subject (server name, generator type, etc)
    Public Email_LongSQLQueries_To As String 'this email address gets errors about long SQL queries
    Public Email_Global_BCC_To As String 'this email address gets blind copies of all system email
    Public Email_DefaultFromAddress As String
    Public Email_DefaultFromName As String
    Public Email_SettingsSet As Boolean

    Public Sub solvodexEmailSettings(Host As String, Port As String, UserName As String, Password As String, DefaultFromAddress As String, DefaultFromName As String, Errors_To As String, LongSQLQueries_To As String, Global_BCC_To As String, Optional FailoverProvider As Email_Provider = Nothing)

        modLogger.Logger.Log("Setting SMTP Host: " & solvodexCore.Nz(Host, ""))
        xEmail.xEmail.Email_Provider_Primary.Host = Host
        xEmail.xEmail.Email_Provider_Primary.Port = solvodexCore.Nz(Port, "25")
        xEmail.xEmail.Email_Provider_Primary.UserName = UserName
        xEmail.xEmail.Email_Provider_Primary.Password = Password
        xEmail.xEmail.Email_Provider_Failover = FailoverProvider

        Email_DefaultFromAddress = DefaultFromAddress
        Email_DefaultFromName = DefaultFromName

        Email_Errors_To = Errors_To
        Email_LongSQLQueries_To = LongSQLQueries_To
        Email_Global_BCC_To = Global_BCC_To
        Email_SettingsSet = xEmail.xEmail.Email_Provider_Primary.Host <> ""
    End Sub

    Public Function GetExceptionFooter(ex As Exception, HTML As Boolean) As String
        Dim ExceptionText As String = ""
        If ex IsNot Nothing Then
            Try
                Dim s As StackFrame = solvodexCore.GetCurrentStackFrame(ex)
                If s IsNot Nothing Then
                    ExceptionText &= solvodexCore.F("{CR}Generated At: {0} line {1}", s.GetFileName(), solvodexCore.Nz(s.GetFileLineNumber(), ""))
                End If
            Catch
            End Try
        End If
        If HTML Then
            ExceptionText = ExceptionText.Replace(vbCrLf, "<br>")
        End If
        Return ExceptionText
    End Function

End Module
End Namespace
