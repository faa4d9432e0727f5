Imports System.Drawing
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

' Slack message and attachment; stubs/webhost records each webhook post in run/slack.jsonl.
Public Class SlackTests

    Private ReadOnly Hook As New xSlack.SlackHook("https://hooks.slack.com/services/T0TEST/B0TEST/xcoretests")

    Private Shared Function Posted(ByVal Subject As String) As JObject
        Dim Lines = File.ReadAllLines(Path.Combine(EmailTests.StubsFolder(), "webhost", "run", "slack.jsonl"))
        Return Lines.Select(Function(L) JObject.Parse(L)("payload")).OfType(Of JObject).LastOrDefault(Function(P) CStr(P("username")) = Subject)
    End Function

    <Fact>
    Public Sub Message_MaskedWithRefnumLink()
        Dim Subject = "xCore.Tests " & Guid.NewGuid.ToString("N")

        Assert.True(xSlack.TrySendMessage(Hook, Subject, "Card 4111111111111111 in " & xSlack.SlackRefnum(3100000103)))

        Dim Text = CStr(Posted(Subject)("text"))
        Assert.DoesNotContain("4111111111111111", Text)
        Assert.Contains("<https://portal.example/report/rptpwd/3100000103|3100000103>", Text)
    End Sub

    <Fact>
    Public Sub Attachment_ColorAndUsers()
        Dim Subject = "xCore.Tests " & Guid.NewGuid.ToString("N")

        Assert.True(xSlack.TrySendMessage(Hook, Subject, "Batch closed", Color.Red, {New xSlack.SlackUser("U024BE7LH"), New xSlack.SlackGroup("here")}))

        Dim Attachment = Posted(Subject)("attachments")(0)
        Assert.Equal("#FF0000", CStr(Attachment("color")))
        Assert.Equal("<@U024BE7LH> <!here> Batch closed", CStr(Attachment("text")))
    End Sub

    <Fact>
    Public Sub RefusedPost()
        Dim BadHook As New xSlack.SlackHook("https://hooks.slack.com/services/none")
        Assert.False(xSlack.TrySendMessage(BadHook, "xCore.Tests", "lost", Color.Red))
        Assert.False(xSlack.TrySendMessage(BadHook, "xCore.Tests", "lost"))
        Assert.False(xSlack.TrySendMessage(Nothing, "xCore.Tests", "lost", Color.Red))
    End Sub

End Class
