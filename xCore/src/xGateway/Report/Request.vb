Namespace xCore.xGateway.Report
    Public Class Request
        Inherits xGatewayBase
        Implements xCore.IymwDictionary

        Public Property AdditionalParameters As solvodexDictionary = New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType

        Public xCommandType As EnumCommandType
        Public xFields As String
        Public xBeginDate As String
        Public xEndDate As String

        Public Sub New(ByVal Settings As RequestSettings)
            xKey = Settings.xKey
            xVersion = Settings.xVersion
            xSoftwareName = Settings.xSoftwareName
            xSoftwareVersion = Settings.xSoftwareVersion
        End Sub

        Public Sub xBeginDate_Set(ByVal Value As Date)
            xBeginDate = Value.ToString(FormatDate24hr, Globalization.CultureInfo.InvariantCulture)
        End Sub

        Public Sub xEndDate_Set(ByVal Value As Date)
            xEndDate = Value.ToString(FormatDate24hr, Globalization.CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>Posts the report request (form fields) to the host's report URL; the answer is a query string. A failure comes back as an error response.</summary>
        Public Function Process(ByVal Host As eHost, ByVal Timeout As Integer) As Response
            Try
                Logger.Log("Enter")

                xCommand = xCommandType.ToString.Replace("_", ":")

                Dim Data As New solvodexDictionary(Me)
                Data.Add(AdditionalParameters)

                Return New Response(xWeb.Post(Data, UrlReport(Host), Timeout))
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "")
                Return New Response(ExceptionResponse(ex))
            Finally
                Logger.Log("Exit")
            End Try
        End Function
    End Class
End Namespace
