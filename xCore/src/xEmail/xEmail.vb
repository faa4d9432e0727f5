Option Compare Text

Imports System.Net
Imports System.Net.Mail

Namespace xCore.xEmail
Public Module xEmail

    'Set by solvodexEmail.solvodexEmailSettings
    Public Email_Provider_Primary As solvodexEmail.Email_Provider
    Public Email_Provider_Failover As solvodexEmail.Email_Provider

    ''' <summary>Sends an e-mail over SMTP through the primary provider; if that fails and a failover host is set, through the failover provider.</summary>
    ''' <param name="ToAddress">One or more addresses (comma or semicolon separated); likewise CCAddress, BCCAddress, ReplyToAddress.</param>
    ''' <param name="FromAddress">Empty: Email_DefaultFromAddress (and Email_DefaultFromName).</param>
    ''' <param name="AttachmentFileNames">Files to attach (comma or semicolon separated).</param>
    ''' <param name="AttachmentText">Text attached as a file named AttachmentTextFileName.</param>
    ''' <param name="PlainTextBody">Plain text alternative of an HTML body.</param>
    ''' <param name="Timeout">Milliseconds; 0 keeps the SMTP client's default.</param>
    ''' <param name="Headers">Extra headers as a query string (name=value&amp;...).</param>
    Public Sub SendEmail(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal CCAddress As String, ByVal BCCAddress As String,
                         ByVal FromAddress As String, ByVal FromName As String, ByVal ReplyToAddress As String, ByVal IsBodyHtml As Boolean,
                         ByVal AttachmentFileNames As String, ByVal AttachmentText As String, ByVal AttachmentTextFileName As String,
                         ByVal SenderAddress As String, ByVal PlainTextBody As String, ByVal Timeout As Integer,
                         ByVal Attachments As IEnumerable(Of Attachment), ByVal Headers As String, ByVal Priority As MailPriority)
        Try
            Logger.Log("Enter")

            Using Message As New MailMessage()
                If FromAddress = "" Then
                    FromAddress = Email_DefaultFromAddress
                    If FromName = "" Then FromName = Email_DefaultFromName
                End If
                Message.From = New MailAddress(FromAddress, FromName)
                If SenderAddress <> "" Then Message.Sender = New MailAddress(SenderAddress)

                AddAddresses(Message.To, ToAddress)
                AddAddresses(Message.CC, CCAddress)
                AddAddresses(Message.Bcc, BCCAddress)
                AddAddresses(Message.Bcc, Email_Global_BCC_To)
                AddAddresses(Message.ReplyToList, ReplyToAddress)

                Message.Subject = Subject
                Message.Body = Body
                Message.IsBodyHtml = IsBodyHtml
                Message.Priority = Priority
                If PlainTextBody <> "" Then Message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(PlainTextBody, Nothing, "text/plain"))

                For Each FileName As String In Nz(AttachmentFileNames, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Message.Attachments.Add(New Attachment(FileName.Trim))
                Next
                If AttachmentText <> "" Then Message.Attachments.Add(Attachment.CreateAttachmentFromString(AttachmentText, If(AttachmentTextFileName <> "", AttachmentTextFileName, "attachment.txt")))
                If Attachments IsNot Nothing Then
                    For Each Item As Attachment In Attachments
                        Message.Attachments.Add(Item)
                    Next
                End If
                If Headers <> "" Then
                    For Each Header In New solvodexDictionary(Headers)
                        Message.Headers.Add(Header.Key, Header.Value)
                    Next
                End If

                Try
                    Send(Message, Email_Provider_Primary, Timeout)
                Catch ex As Exception
                    If Email_Provider_Failover.Host = "" Then Throw
                    Logger.LogException_LogOnly(ex, "")
                    Logger.Log("Primary SMTP failed, sending through the failover: " & Email_Provider_Failover.Host)
                    Send(Message, Email_Provider_Failover, Timeout)
                End Try
            End Using

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Private Sub AddAddresses(ByVal Collection As MailAddressCollection, ByVal Addresses As String)
        If Addresses = "" Then Exit Sub
        Collection.Add(Addresses.Replace(";", ","))
    End Sub

    Private Sub Send(ByVal Message As MailMessage, ByVal Provider As solvodexEmail.Email_Provider, ByVal Timeout As Integer)
        Logger.Log(F("SMTP: {0}:{1}", Provider.Host, Provider.Port))
        Using Client As New SmtpClient(Provider.Host, NzInt(Provider.Port, 25))
            If Timeout > 0 Then Client.Timeout = Timeout
            If Provider.UserName <> "" Then Client.Credentials = New NetworkCredential(Provider.UserName, Provider.Password)
            Client.Send(Message)
        End Using
    End Sub

End Module
End Namespace
