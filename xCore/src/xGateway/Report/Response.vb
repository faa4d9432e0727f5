Namespace xCore.xGateway.Report
    Public Class Response
        Implements xCore.IymwDictionary

        Public Property AdditionalParameters As solvodexDictionary = New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType

        Public xResult As String
        Public xStatus As String
        Public xError As String
        ''' <summary>JSON rows, their names as in N.</summary>
        Public xReportData As String

        Public Sub New(ByVal Data As solvodexDictionary)
            Data.ToClass(Me)
        End Sub

        Public Function Approved() As Boolean
            Return xResult = "A"
        End Function

        Public Function FormattedResponse() As String
            Return F("{0}: {1}", xStatus, xError)
        End Function
    End Class
End Namespace
