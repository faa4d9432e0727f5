' CheckInfo holds four string fields, each starting empty, that match the names of the Check
' validators.
Namespace xCore
    Public Module Checks
        Public Class CheckInfo
            Public Micr As String = ""
            Public Account As String = ""
            Public Routing As String = ""
            Public CheckNum As String = ""
        End Class
    End Module
End Namespace
