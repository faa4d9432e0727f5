Option Compare Text

Imports System.Drawing
Imports xCore.xWeb
Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices
#Region " Slack "

Namespace xCore
Public Module xSlack

#Region " TrySendMessage "

    ''' <summary> Attempts to send a slack message. Returns true if successful. </summary>
    ''' <param name="Hook">       SlackHook to send the message to. </param>
    ''' <param name="Subject_Username"></param>
    ''' <param name="Text">       The message text to send. </param>
    ''' <param name="BorderColor">The color of the left border. </param>
    ''' <param name="AlertUsers"> Users to mention in the message. </param>
    Public Function TrySendMessage(ByVal Hook As SlackHook, ByVal Subject_Username As String, ByVal Text As String, ByVal BorderColor As Color, Optional ByVal AlertUsers() As SlackEntity = Nothing) As Boolean

        Try

            If Hook Is Nothing Then Logger.Log("SlackHook not set.") : Return False

            If BorderColor = Nothing Then
                SendMessage(Hook, Subject_Username, Text, AlertUsers)
            Else
                SendAttachment(Hook, Subject_Username, Text, AlertUsers, BorderColor)
            End If

            Return True

        Catch ex As Exception
            Logger.Log(String.Format("Slack Subject: {0}  Message: {1}", Subject_Username, Text))
            Call Logger.LogException_LogOnly(ex, "")
            Return False
        End Try

    End Function

    ''' <summary> Attempts to send a slack message. Returns true if successful. </summary>
    ''' <param name="Hook">       SlackHook to send the message to. </param>
    ''' <param name="Text">       The message text to send. </param>
    ''' <param name="AlertUsers"> Users to mention in the message. </param>
    Public Function TrySendMessage(ByVal Hook As SlackHook, ByVal Subject_Username As String, ByVal Text As String, Optional ByVal AlertUsers() As SlackEntity = Nothing) As Boolean

        Try

            If Hook Is Nothing Then Logger.Log("SlackHook not set.") : Return False
            SendMessage(Hook, Subject_Username, Text, AlertUsers)
            Return True

        Catch ex As Exception
            Logger.Log(String.Format("Slack Subject: {0}  Message: {1}", Subject_Username, Text))
            Call Logger.LogException_LogOnly(ex, "")
            Return False
        End Try

    End Function

#End Region

#Region " SendMessage "

    ''' <summary> Sends a slack message. </summary>
    ''' <param name="Hook">       SlackHook to send the message to. </param>
    ''' <param name="Subject_Username"></param>
    ''' <param name="Text">       The message text to send. </param>
    ''' <param name="AlertUsers"> Users to mention in the message. </param>
    Public Sub SendMessage(ByVal Hook As SlackHook, ByVal Subject_Username As String, ByVal Text As String, Optional ByVal AlertUsers() As SlackEntity = Nothing)

        Try
            SendHook(Hook, New SlackPayload() With {
                           .username = Subject_Username,
                           .text = CombineUsersText(AlertUsers, ResolveMarkup(Text))})

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try

    End Sub

#End Region

#Region " TrySendAttachment "

    ''' <summary> Attempts to send a Slack message.
    ''' Returns true if successful. </summary>
    ''' <param name="Hook">       SlackHook to send the message to. </param>
    ''' <param name="Subject_Username"></param>
    ''' <param name="Text">       The message text to send. </param>
    ''' <param name="AlertUsers"> Users to mention in the message. </param>
    ''' <param name="borderColor">The color of the left border. </param>
    ''' <remarks></remarks>
    Public Sub TrySendAttachment(ByVal Hook As SlackHook, ByVal Subject_Username As String, ByVal Text As String, ByVal AlertUsers() As SlackEntity, ByVal BorderColor As Color)

        Try

            Logger.Log("Enter")
            If Hook Is Nothing Then Logger.Log("SlackHook not set.") : Exit Sub
            SendAttachment(Hook, Subject_Username, Text, AlertUsers, BorderColor)

        Catch ex As Exception
            Call Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try

    End Sub

#End Region

#Region " SendAttachment "

    ''' <summary> Sends a Slack attachment message. </summary>
    ''' <param name="Hook">       SlackHook to send the message to. </param>
    ''' <param name="Subject_Username"></param>
    ''' <param name="Text">       The message text to send. </param>
    ''' <param name="AlertUsers"> Users to mention in the message. </param>
    ''' <param name="borderColor">The color of the left border. </param>
    ''' <remarks></remarks>
    Public Sub SendAttachment(ByVal Hook As SlackHook, ByVal Subject_Username As String, ByVal Text As String, ByVal AlertUsers() As SlackEntity, ByVal BorderColor As Color)

        Try
            SendHook(Hook, New SlackPayload() With {
                                                        .username = Subject_Username,
                                                        .attachments = {New SlackAttachment() With {
                                                            .text = CombineUsersText(AlertUsers, ResolveMarkup(Text)),
                                                            .color = BorderColor.ToHexHTML}}
                                                        })
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try

    End Sub

#End Region

#Region " SendHook "

    ''' <summary> Sends the SlackPayload to the SlackHook. </summary>
    ''' <param name="Hook">   The SlackHook object to send stuff to. Provides the URL. </param>
    ''' <param name="Payload"></param>
    Private Sub SendHook(ByVal Hook As SlackHook, ByVal Payload As SlackPayload)

        Try
            Logger.Log("Enter")

            'Scrub Sensative Data Before Sending Over The Wire.
            Payload.text = MaskSensitiveData(Payload.text, False)
            Dim payloadAttachments = If(Payload.attachments, New SlackAttachment() {}) 'if is null then create empty array
            For Each attachment In payloadAttachments
                attachment.text = MaskSensitiveData(attachment.text, False)
            Next

            UploadString(Hook.URL, Payload.ToJSON.Replace("\\n", "\n"), "application/json", 60000, False, "", False)

        Catch ex As Exception

            Throw Logger.LogException_LogOnly(ex, "")

        Finally

            Logger.Log("Exit")

        End Try

    End Sub

#End Region

#Region " CombineUsersText "

    ''' <summary> Combines the tags for the SlackEntities and the text. </summary>
    ''' <param name="AlertUsers"> </param>
    ''' <param name="Text">       </param>
    Private Function CombineUsersText(ByVal AlertUsers() As SlackEntity, ByVal Text As String) As String
        Return ToJoin({
                      If(AlertUsers Is Nothing, Nothing, AlertUsers.ToList.ConvertAll(Function(x) x.Tag).ToJoin(" ")),
                      Text}, " ")
    End Function

#End Region

#Region " SlackRefnum "

    ''' <summary> Returns text formatted to show as a Slack hyperlink. </summary>
    ''' <param name="Refnum"> </param>
    Public Function SlackRefnum(ByVal Refnum As Long) As String
        Return $"<refnum>{Refnum}</refnum>"
    End Function

#End Region

#Region " ResolveMarkup "

#Region " ResolveMarkup "

    ''' <summary> Resolves Slack markup tags. </summary>
    ''' <param name="Text"> Message to resolve. </param>
    Private Function ResolveMarkup(ByVal Text As String) As String
        Return ResolveMarkup(Text, "refnum", "<https://portal.example/report/rptpwd/{0}|{0}>")
    End Function

#End Region

#Region " ResolveMarkup "

    ''' <summary> Resolves Slack markup Text. </summary>
    ''' <param name="Text">    Message to resolve. </param>
    ''' <param name="Tag">     </param>
    ''' <param name="Format">A Format string with {0} as the Tag Text. </param>
    Private Function ResolveMarkup(ByVal Text As String, ByVal Tag As String, ByVal Format As String) As String

        Try

            Dim TagStart As String = $"<{Tag}>"
            Dim TagEnd As String = $"</{Tag}>"
            Dim Between As String

            Do
                Between = Text.BetweenString(TagStart, TagEnd)
                If Between = "" Then Exit Do
                Text = Text.Replace(TagStart & Between & TagEnd, F(Format, Between))
            Loop

            Return Text

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try

    End Function

#End Region

#End Region

#Region " Classes "

#Region " SlackHook "

    Public Class SlackHook

        ''' <summary> Webhook URL. </summary>
        Public ReadOnly URL As String

        Public Sub New(ByVal URL As String)
            Me.URL = URL
        End Sub

    End Class

#End Region

#Region " SlackEntities "

    Public MustInherit Class SlackEntity

        ''' <summary> Slack true user id or usergroup name. </summary>
        Public ReadOnly EntityID As String

        ''' <summary> Slack markup format for groups and users. </summary>
        Public MustOverride ReadOnly Property Tag As String

        Public Sub New(ByVal EntityID As String)
            Me.EntityID = EntityID
        End Sub

    End Class

    ''' <summary> Slack user. </summary>
    Public Class SlackUser : Inherits SlackEntity

        Sub New(ByVal ID As String)
            MyBase.New(ID)
        End Sub

        Public Overrides ReadOnly Property Tag As String
            Get
                Return $"<@{EntityID}>"
            End Get
        End Property

    End Class

    ''' <summary> Slack user group. </summary>
    Public Class SlackGroup : Inherits SlackEntity

        Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub

        Public Overrides ReadOnly Property Tag As String
            Get
                Return $"<!{EntityID}>"
            End Get
        End Property

    End Class

#End Region

#Region " SlackPayload "

    Public Class SlackPayload

        ''' <summary>This is optional; messages will default to the channel selected in the generated Incoming WebHooks URL. If you choose to specify a channel, you can use a channel's name, or its ID. Private channels are not currently supported, however if you're building a custom integration, you can use a private channel's ID as an endpoint.</summary>
        Property channel As String

        ''' <summary>This is the name of your Slack bot Subject.</summary>
        Public Property username As String

        ''' <summary>Fallback text.</summary>
        ''' <remarks>Readable using the \n escape sequence.</remarks>
        Property text As String

        ''' <summary>Attachments.</summary>
        ''' <remarks></remarks>
        ''' <seealso cref="SlackAttachment">JSON Convention</seealso>
        Property attachments() As SlackAttachment()

    End Class

#End Region

#Region " SlackAttachment "

    Public Class SlackAttachment

        ''' <summary>Required Fallback text to display.</summary>
        ''' <remarks>Readable using the \n escape sequence</remarks>
        Public Property fallback As String

        ''' <summary>Optional color name, or hex code to use as the left border color (e.g. green, #439FE0, good, warning, danger)</summary>
        Public Property color As String

        ''' <summary>Optional text that appears above the attachment block</summary>
        Public Property pretext As String

        ''' <summary>Optional author's name.</summary>
        Public Property author_name As String

        ''' <summary>Optional a valid URL that hyperlinks the author_name text.</summary>
        ''' <remarks>Will only work if author_name is present.</remarks>
        Public Property author_link As String

        ''' <summary>Optional a valid URL that displays a small 16x16px image to the left of the author_name text.</summary>
        ''' <remarks>Will only work if author_name is present.</remarks>
        Public Property author_icon As String

        ''' <summary>Optional text that appears in the attachment block as the header, making it stand out more than surrounding text.</summary>
        ''' <remarks>No Formatting.</remarks>
        Public Property title As String

        ''' <summary>Optional	a valid URL. Causes the text in title to be hyperlinked.</summary>
        ''' <remarks>Slack strips query string parameters, so slack-specific tracking must be measured asynchronously.</remarks>
        Public Property title_link As String

        ''' <summary>Optional text that appears as the body of the attachment.</summary>
        ''' <remarks>Readable using the \n escape sequence. Supports the use of Slack markup.</remarks>
        Public Property text As String

        ''' <summary>Optional	an array of markup fields. This will enable optional parsing of Slack markup in certain fields.</summary>
        ''' <remarks>use 'text'.</remarks>
        Public Property mrkdwn_in As String

        ''' <summary>Optional a valid URL to an image file that will be displayed inside a message attachment.</summary>
        Public Property image_url As String

        ''' <summary>Optional	a valid URL to an image file that will be displayed as a thumbnail on the right side of a message attachment.</summary>
        Public Property thumb_url As String

        ''' <summary>Optional text that appears in the footer of the message attachment.</summary>
        ''' <remarks>Supports the use of lowercase Slack markup.</remarks>
        Public Property footer As String

        ''' <summary>Optional	a valid URL to an image file that will be displayed beside the footer text.</summary>
        Public Property footer_icon As String

        ''' <summary>Optional	a valid unix timestamp.</summary>
        ''' <remarks>This is used in conjunction with the footer text to use your own date instead of the time when the message is posted to Slack. Your date will be formatted according to each user's locale settings.</remarks>
        Public Property ts As Integer

    End Class

#End Region

#End Region

End Module
End Namespace

#End Region
