Imports System.IO
Imports System.Net.Mail
Imports Xunit

' xEmail.SendEmail and ExecuteWithRetryAndBackup's e-mail, against stubs/smtp (sink on 127.0.0.1:2525, nothing on 2526).
Public Class EmailTests

    Private Shared Sub Settings(ByVal PrimaryPort As String, ByVal Failover As solvodexEmail.Email_Provider)
        solvodexEmail.solvodexEmailSettings("127.0.0.1", PrimaryPort, "", "", "tests@company.example", "xCore Tests", "", "", "", Failover)
    End Sub

    ''' <summary>The mail the sink got whose text holds Marker (soft line breaks and folded headers undone).</summary>
    Friend Shared Function Received(ByVal Marker As String) As String
        Dim Folder = Path.Combine(StubsFolder(), "smtp", "run", "mail")
        For Each FileName In Directory.GetFiles(Folder, "*.eml")
            Dim Text = File.ReadAllText(FileName).Replace("=" & vbCrLf, "").Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " ")
            If Text.Contains(Marker) Then Return Text
        Next
        Return Nothing
    End Function

    Friend Shared Function StubsFolder() As String
        Dim Folder = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Folder, "stubs"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(Folder, "stubs")
    End Function

    <Fact>
    Public Sub SendEmail_FailsOverWhenPrimaryRefuses()
        Settings("2526", New solvodexEmail.Email_Provider("127.0.0.1", "2525", "", ""))
        Dim Subject = "xCore failover " & Guid.NewGuid.ToString("N").Substring(0, 8)

        xEmail.xEmail.SendEmail("ops@company.example", Subject, "<b>Body</b>", "", "", "", "", "", True, "", "", "", "", "", 0, Nothing, "", MailPriority.High)

        Dim Mail = Received(Subject)
        Assert.NotNull(Mail)
        Assert.Contains("X-Envelope-To: ops@company.example", Mail)
        Assert.Contains("tests@company.example", Mail)
        Assert.Contains("<b>Body</b>", Mail)
    End Sub

    <Fact>
    Public Sub SendEmail_PrimaryUnreachableWithoutFailover_Throws()
        Settings("2526", Nothing)
        Dim Subject = "xCore no failover " & Guid.NewGuid.ToString("N").Substring(0, 8)

        Assert.ThrowsAny(Of SmtpException)(Sub() xEmail.xEmail.SendEmail("ops@company.example", Subject, "x", "", "", "", "", "", False, "", "", "", "", "", 0, Nothing, "", MailPriority.Normal))
        Assert.Null(Received(Subject))
    End Sub

    <Fact>
    Public Sub ExecuteWithRetryAndBackup_MailsTheRetry()
        Settings("2525", Nothing)
        Dim Marker = Guid.NewGuid.ToString("N")
        Dim Calls = 0

        solvodexExtensions.ExecuteWithRetryAndBackup(Sub()
                                                         Calls += 1
                                                         If Calls = 1 Then Throw New Exception("busy")
                                                     End Sub, Sub() Throw New Exception("no backup expected"), 3, 10, False, New solvodexDictionary("Job", Marker))

        Assert.Equal(2, Calls)
        Dim Mail = Received(Marker)
        Assert.NotNull(Mail)
        Assert.Contains("Retry Attempt #2", Mail)
    End Sub

    <Fact>
    Public Sub ExecuteWithRetryAndBackup_AccessDenied_MailsTheBackup()
        Settings("2525", Nothing)
        Dim Marker = Guid.NewGuid.ToString("N")
        Dim Backups = 0

        solvodexExtensions.ExecuteWithRetryAndBackup(Sub() Throw New Exception("Access denied"), Sub() Backups += 1, 3, 10, False, New solvodexDictionary("Job", Marker))

        Assert.Equal(1, Backups)
        Assert.Contains("Backup Attempt #1", Received(Marker))
    End Sub

End Class
